' A WPF panel that shows a paged list of user messages for one material and lets an authorized
' user post a new one. Init stores the material's identifiers, swaps in fresh connection and login
' handlers and loads page 1 through GetPage. GetPage runs on a thread-pool thread, queries the
' server with "GetComments" and rebuilds the list in ShowMessages, changing controls only through
' Dispatcher.Invoke. The slider picks a page and PageShowButton loads it, while a successful
' "SetComments" post jumps back to page 1. TypeText picks one of the five text rows and SizeScale
' resizes the fonts.
Imports System.Threading

Imports System.Collections.Concurrent

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ForumAmethyst
	''' <summary>
	''' Five rows, one per panel kind chosen by myTextType (0 to 4). Column 0 is the heading put
	''' into TopDescr, column 1 the text shown when the server reports no messages, and column 2 the
	''' prefix placed before the count; row 1 with 7 messages gives "Сообщений - 7:".
	''' </summary>
	Private meTextsArray As String(,) = {
		{
			"Оставить комментарий:",
			"Комментариев пока нет. Будьте первыми! :)",
			"Комментариев - "
		},
		{
			"Гостевая книга:",
			"Сообщений пока нет. Будьте первыми! :)",
			"Сообщений - "
		},
		{
			"Стол заказов:",
			"Заказов пока нет.Что вы желаете увидеть в проекте? :)",
			"Количество заказов - "
		},
		{
			"Предложения в развитии проекта:",
			"Предложений пока нет. У вас есть что предложить? ;)",
			"Количество сообщений - "
		},
		{
			"Помощь в решении проблем:",
			"Проблем пока ни у кого нет... и хорошо! :)",
			"Количество сообщений - "
		}
	}
	
	''' <summary>
	''' Row index into meTextsArray. Assigning it directly changes the count texts used by the next
	''' GetPage but leaves TopDescr as it was, whereas the TypeText setter updates both.
	''' </summary>
	Public myTextType As Byte = 0
	''' <summary>
	''' Identifiers stored by Init and sent unchanged with both the GetComments and SetComments
	''' queries as "Раздел", "Подраздел", "Код материала", "Код пользователя" and "Тип".
	''' </summary>
	Private meNumR As Byte
	Private meNumPR As Byte
	Private meMaterialID As Int32
	Private meUserID As Int32
	Private meType As String
	''' <summary>
	''' Total message count last reported by the server; it is only updated when that count is above
	''' zero.
	''' </summary>
	Private meCountMsg As Int32
	''' <summary>
	''' Messages per page, re-read from the in_comcount parameter on every GetPage, so a changed
	''' setting applies on the next page load.
	''' </summary>
	Private meMsgFromPage As Int32
	''' <summary>
	''' Page last requested; the slider handler compares against it to decide whether PageShowButton
	''' is offered.
	''' </summary>
	Private meNowPage As Int16 = 1
	''' <summary>
	''' Delegates are kept in fields so the very same instances can be removed later; RemoveHandler
	''' with a newly built lambda would not match the subscribed one.
	''' </summary>
	Private meDisposedHandler As ClientVisio.DisposedEventHandler
	Private meConnectHandler As ClientVisio.ConnectToServerEventHandler
	Private meLogOutHandler As UserAutorizationPanel.FSLogOutEventHandler
	Private meLogInHandler As UserAutorizationPanel.FSLogInEventHandler
	''' <summary>
	''' Held while ShowMessages rebuilds StackMsg, so two overlapping GetPage jobs do not interleave
	''' their inserted rows.
	''' </summary>
	Private ReadOnly mePageLock As New Object
	Public Sub New()

		' Этот вызов является обязательным.
		InitializeComponent()

		' Добавьте все инициализирующие действия после вызова InitializeComponent().
		AddHandler Me.SliderPage.ValueChanged, New RoutedPropertyChangedEventHandler(Of Double)(AddressOf mySliderPage_ValueChanged)
		' Loaded can fire again when the panel is re-added to the tree, and AttachHandlers removes
		' before adding, so subscriptions are not doubled. Before Init runs, all four fields are
		' Nothing and nothing gets subscribed.
		AddHandler Me.Loaded, New RoutedEventHandler(Sub(s, e) AttachHandlers())
		AddHandler Me.Unloaded, New RoutedEventHandler(Sub(s, e) DetachHandlers())
	End Sub
	
	''' <summary>
	''' Can be called from any thread, because each control change goes through Dispatcher.Invoke.
	''' Visibility follows the connection state, and the input controls follow whether a nick is
	''' set: a guest sees the grey hint and no input box or send button.
	''' </summary>
	Public Sub Init(ByVal NumR As Byte, ByVal NumPR As Byte, ByVal MaterialID As Int32, ByVal UserID As Int32, ByVal Type As String)

		If UserClient.ConnectStatus Then
			Me.Dispatcher.Invoke(New Action(Sub() Me.Visibility = Visibility.Visible))
		
			If Not String.IsNullOrEmpty(UserClient.myNick) Then
				Me.Dispatcher.Invoke(New Action(Sub() Me.User.Text = UserClient.myNick))
				Me.Dispatcher.Invoke(New Action(Sub() Me.UserDescr.Text = "Ваш ник:"))
				Me.Dispatcher.Invoke(New Action(Sub() Me.MessageDescr.Visibility = Visibility.Visible))
				Me.Dispatcher.Invoke(New Action(Sub() Me.myMessage.Visibility = Visibility.Visible))
				Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.Visibility = Visibility.Visible))
			Else
				Me.Dispatcher.Invoke(New Action(Sub() Me.User.Text = "Вы сейчас гость и не можете отправлять сообщения :) Авторизуйтесь и получите больше возможностей!"))
				Me.Dispatcher.Invoke(New Action(Sub() Me.User.Foreground = Brushes.LightGray))
				Me.Dispatcher.Invoke(New Action(Sub() Me.MessageDescr.Visibility = Visibility.Collapsed))
				Me.Dispatcher.Invoke(New Action(Sub() Me.myMessage.Visibility = Visibility.Collapsed))
				Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.Visibility = Visibility.Collapsed))
				Me.Dispatcher.Invoke(New Action(Sub() Me.UserDescr.Text = ""))
			End If
		Else
			Me.Dispatcher.Invoke(New Action(Sub() Me.Visibility = Visibility.Collapsed))
		End If
		
		' These values must be stored before GetPage(1) below, since its worker reads them when it
		' builds the query.
		Me.meNumR = NumR
		Me.meNumPR = NumPR
		Me.meMaterialID = MaterialID
		Me.meUserID = UserID
		Me.meType = Type

		' These handlers hold a reference to this panel; they are attached while the panel is
		' loaded and replaced by each call to Init.
		DetachHandlers()
		' On client dispose the panel hides, and on reconnect it shows again; both go through the
		' dispatcher, so they work whichever thread raises the events.
		Me.meDisposedHandler = New ClientVisio.DisposedEventHandler(Sub(a) Me.Dispatcher.Invoke(New Action(Sub() Me.Visibility = Visibility.Collapsed)))
		Me.meConnectHandler = New ClientVisio.ConnectToServerEventHandler(Sub() Me.Dispatcher.Invoke(New Action(Sub() Me.Visibility = Visibility.Visible)))
		
		' Logout puts the panel into the same guest state as Init's no-nick branch.
		Me.meLogOutHandler = New UserAutorizationPanel.FSLogOutEventHandler(Sub(a)
			Me.Dispatcher.Invoke(New Action(Sub() Me.User.Text = "Вы сейчас гость и не можете отправлять сообщения :) Авторизуйтесь и получите больше возможностей!"))
			Me.Dispatcher.Invoke(New Action(Sub() Me.User.Foreground = Brushes.LightGray))
			Me.Dispatcher.Invoke(New Action(Sub() Me.UserDescr.Text = ""))
			Me.Dispatcher.Invoke(New Action(Sub() Me.MessageDescr.Visibility = Visibility.Collapsed))
			Me.Dispatcher.Invoke(New Action(Sub() Me.myMessage.Visibility = Visibility.Collapsed))
			Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.Visibility = Visibility.Collapsed))
		End Sub)
		
		' Login reverses the guest state and shows the current nick in green.
		Me.meLogInHandler = New UserAutorizationPanel.FSLogInEventHandler(Sub(a)
			Me.Dispatcher.Invoke(New Action(Sub() Me.UserDescr.Text = "Ваш ник:"))
			Me.Dispatcher.Invoke(New Action(Sub() Me.User.Text = UserClient.myNick))
			Me.Dispatcher.Invoke(New Action(Sub() Me.User.Foreground = Brushes.Chartreuse))
			Me.Dispatcher.Invoke(New Action(Sub() Me.MessageDescr.Visibility = Visibility.Visible))
			Me.Dispatcher.Invoke(New Action(Sub() Me.myMessage.Visibility = Visibility.Visible))
			Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.Visibility = Visibility.Visible))
		End Sub)
		
		AttachHandlers()
		
		' Always starts at page 1 for the newly set material, whatever page was shown before.
		GetPage(1)
	End Sub
	
	''' <summary>
	''' Detaching first makes repeated calls harmless: each stored handler ends up subscribed at
	''' most once.
	''' </summary>
	Private Sub AttachHandlers()
		DetachHandlers()
		If Me.meDisposedHandler IsNot Nothing Then AddHandler UserClient.Disposed, Me.meDisposedHandler
		If Me.meConnectHandler IsNot Nothing Then AddHandler UserClient.ConnectToServer, Me.meConnectHandler
		If Me.meLogOutHandler IsNot Nothing Then AddHandler GlobalMainWindow.UPanel.FSLogOut, Me.meLogOutHandler
		If Me.meLogInHandler IsNot Nothing Then AddHandler GlobalMainWindow.UPanel.FSLogIn, Me.meLogInHandler
	End Sub
	
	Private Sub DetachHandlers()
		If Me.meDisposedHandler IsNot Nothing Then RemoveHandler UserClient.Disposed, Me.meDisposedHandler
		If Me.meConnectHandler IsNot Nothing Then RemoveHandler UserClient.ConnectToServer, Me.meConnectHandler
		If Me.meLogOutHandler IsNot Nothing Then RemoveHandler GlobalMainWindow.UPanel.FSLogOut, Me.meLogOutHandler
		If Me.meLogInHandler IsNot Nothing Then RemoveHandler GlobalMainWindow.UPanel.FSLogIn, Me.meLogInHandler
	End Sub
		
	''' <summary>
	''' Queues the whole load to the thread pool and returns at once, so the caller never waits on
	''' the network. The page number and its label are updated before the request, even if the
	''' request later fails or the client is offline.
	''' </summary>
	Private Sub GetPage(ByVal PageNumber As Int16)
		Dim AsyncJobD As New WaitCallback(
		                                 		Sub()
		                                 			Me.meNowPage = PageNumber
		                                 			Me.Dispatcher.Invoke(New Action(Sub() Me.PageNow.Text = "Текущая страница - " & Me.meNowPage))
		                                 			' The requested page is now current, so the button
		                                 			' for showing another page no longer applies.
		                                 			Me.Dispatcher.Invoke(New Action(Sub() Me.PageShowButton.Visibility = Visibility.Collapsed))
		                                 			
		                                 			Me.meMsgFromPage = Parameters("in_comcount").Value
		                                 			
		                                 			If UserClient.ConnectStatus Then
		                                 				
		                                 				Dim PageQuery As LoadUpdTCP = Nothing
		                                 				' The query object is constructed on the UI thread
		                                 				' through Invoke and is then filled and sent from
		                                 				' this worker thread.
		                                 				Me.Dispatcher.Invoke(New Action(Sub() PageQuery = New LoadUpdTCP))
		                                 				
		                                 				PageQuery.DataQuery.TryAdd("Раздел", Me.meNumR.ToString)
		                                 				PageQuery.DataQuery.TryAdd("Подраздел", Me.meNumPR.ToString)
		                                 				PageQuery.DataQuery.TryAdd("Код материала", Me.meMaterialID.ToString)
		                                 				PageQuery.DataQuery.TryAdd("Код пользователя", Me.meUserID.ToString)
		                                 				PageQuery.DataQuery.TryAdd("Тип", Me.meType)
		                                 				PageQuery.DataQuery.TryAdd("Страница", PageNumber.ToString)
		                                 				PageQuery.DataQuery.TryAdd("Предел", Me.meMsgFromPage.ToString)
		                                 				
		                                 				' When the send fails, the error box is shown and
		                                 				' the list, count and slider are left as they were.
		                                 				If Not PageQuery.SendQuery("GetComments") Then
		                                 					Me.Dispatcher.Invoke(New Action(Sub() GlobalMessageEl.ShowMessage("Невозможно получить сообщения пользователей.", "Ошибка форума FS Visio", 1, 0, "", 0)))
		                                 					Exit Sub
		                                 				End If
		                                 				
		                                 				' A count of zero or below takes the empty branch,
		                                 				' which shows column 1 of meTextsArray and hides
		                                 				' paging; meCountMsg keeps its previous value in
		                                 				' that case.
		                                 				If CInt(PageQuery.InDataHash("Сообщений")) > 0 Then
		                                 					Me.meCountMsg = CInt(PageQuery.InDataHash("Сообщений"))
		                                 					
		                                 					'Если пришли комментарии, то отправляем дальше!
		                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.ComCount.Text = Me.meTextsArray(Me.myTextType, 2) & Me.meCountMsg & ":"))
		                                 					
		                                 					' The "Данные" string goes to getBlockFromMessages
		                                 					' with ChrW(3) as its second argument. The resulting
		                                 					' set of per-message dictionaries is drawn while
		                                 					' mePageLock is held.
		                                 					SyncLock Me.mePageLock
		                                 						Me.ShowMessages(getBlockFromMessages(PageQuery.InDataHash("Данные"), ChrW(3)))
		                                 					End SyncLock
		                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SliderPage.Visibility = Visibility.Visible))
		                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.PageNow.Visibility = Visibility.Visible))

		                                 					' Integer division rounded up: 25 messages at 10 per
		                                 					' page give 3 slider positions, 20 give 2.
		                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SliderPage.Maximum = (Me.meCountMsg + Me.meMsgFromPage - 1) \ Me.meMsgFromPage))
		                                 				Else
		                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.ComCount.Text = Me.meTextsArray(Me.myTextType, 1)))
		                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SliderPage.Visibility = Visibility.Collapsed))
		                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.PageNow.Visibility = Visibility.Collapsed))
		                                 				End If
		                                 			End If
		                                 		End Sub)
		ThreadPool.QueueUserWorkItem(AsyncJobD)
	End Sub
	
	''' <summary>
	''' Clears StackMsg and, for each message dictionary, builds a two-column grid (a 70-pixel
	''' avatar, then a stack of nick, group, rank, text and date) plus a separator. Both are
	''' inserted at index 0, so the last dictionary enumerated ends up on top and each separator
	''' sits above its grid. Any exception, such as a missing key, stops the loop, leaves the rows
	''' built so far in place and reports error 20.
	''' </summary>
	Public Sub ShowMessages(ByVal DataMsg As HashSet(Of ConcurrentDictionary(Of String, String)))
		Try
			Me.Dispatcher.Invoke(New Action(Sub() Me.StackMsg.Children.Clear()))
			' Toggles once per message: the first row keeps the default background, the second
			' gets the dark tint, and so on alternately.
			Dim myVar As Boolean = False
			For Each elem In DataMsg
				Dim itm As ConcurrentDictionary(Of String, String) = elem
			
				Dim LoadingGrid As Grid = Nothing
				Dim avatar As TCPImage = Nothing
				Dim NewStack As StackPanel = Nothing
				Dim ItemTB As TextBlock = Nothing
			
				Me.Dispatcher.Invoke(New Action(Sub() LoadingGrid = New Grid With {.Margin = New Thickness(25, 0, 25, 0)}))
				Me.Dispatcher.Invoke(New Action(Sub() LoadingGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(70)})))
				Me.Dispatcher.Invoke(New Action(Sub() LoadingGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})))
			
'Если номер сообщения не четный, то меняем фон на другой
				If myVar Then Me.Dispatcher.Invoke(New Action(Sub() LoadingGrid.Background = New SolidColorBrush(Color.FromRgb(15, 0, 20))))
			
				Me.Dispatcher.Invoke(New Action(Sub() Me.StackMsg.Children.Insert(0, LoadingGrid)))
			
				Me.Dispatcher.Invoke(New Action(Sub() avatar = New TCPImage With {
				                                	.Height = 70,
				                                	.Width = 70
				                                }))
				' "0" selects the bundled no-avatar image. "-1" calls LoadImage with "uAv" as the
				' name, and any other value is passed as the name itself; both use the user code
				' from "Код пользователя". LoadImage is called directly from this worker thread,
				' unlike SetImage.
				If itm("Аватар") = "0" Then
					Me.Dispatcher.Invoke(New Action(Sub() avatar.SetImage(New Uri("/TalmeLin;component/Images/Design/NoAvatar.png", UriKind.Relative), 0)))
				ElseIf itm("Аватар") = "-1" Then
					avatar.LoadImage(6, 4, 0, CInt(itm("Код пользователя")), "uAv", 0)
				Else
					avatar.LoadImage(6, 4, 0, CInt(itm("Код пользователя")), itm("Аватар"), 0)
				End If
				Me.Dispatcher.Invoke(New Action(Sub() LoadingGrid.Children.Add(avatar)))
			
				Me.Dispatcher.Invoke(New Action(Sub() NewStack = New StackPanel With {.Margin = New Thickness(10, 0, 0, 0)}))
				' Column 1 is the star-sized column, so the text stack takes whatever width
				' remains after the 70-pixel avatar.
				Me.Dispatcher.Invoke(New Action(Sub() Grid.SetColumn(NewStack, 1)))
				Me.Dispatcher.Invoke(New Action(Sub() LoadingGrid.Children.Add(NewStack)))
			
				Me.Dispatcher.Invoke(New Action(Sub() ItemTB = New TextBlock With {
				                                	.HorizontalAlignment = HorizontalAlignment.Left,
				                                	.FontSize = getVSize(14),
				                                	.Foreground = New SolidColorBrush(Color.FromRgb(170, 255, 170)),
				                                	.FontFamily = New FontFamily("Times New Roman"),
				                                	.TextWrapping = TextWrapping.Wrap,
				                                	.FontWeight = FontWeights.Bold,
				                                	.Text = itm("Ник") & " пишет:"
				                                }))
				Me.Dispatcher.Invoke(New Action(Sub() NewStack.Children.Add(ItemTB)))

				Me.Dispatcher.Invoke(New Action(Sub() ItemTB = New TextBlock With {
				                                	.HorizontalAlignment = HorizontalAlignment.Left,
				                                	.FontSize = 12,
				                                	.Foreground = New SolidColorBrush(Color.FromRgb(183, 183, 183)),
				                                	.FontFamily = New FontFamily("Times New Roman"),
				                                	.TextWrapping = TextWrapping.Wrap,
				                                	.Text = itm("Группа")
				                                }))
				Me.Dispatcher.Invoke(New Action(Sub() NewStack.Children.Add(ItemTB)))
			
				' Shows the name from getRangName followed by the raw number; a "Ранг" of "5"
				' gives the name for 5, then "(5)".
				Me.Dispatcher.Invoke(New Action(Sub() ItemTB = New TextBlock With {
				                                	.HorizontalAlignment = HorizontalAlignment.Left,
				                                	.FontSize = 12,
				                                	.Foreground = New SolidColorBrush(Color.FromRgb(100, 200, 255)),
				                                	.FontFamily = New FontFamily("Times New Roman"),
				                                	.TextWrapping = TextWrapping.Wrap,
				                                	.Text = getRangName(CInt(itm("Ранг"))) & "(" & itm("Ранг") & ")"
				                                }))
				Me.Dispatcher.Invoke(New Action(Sub() NewStack.Children.Add(ItemTB)))
			
				Me.Dispatcher.Invoke(New Action(Sub() ItemTB = New TextBlock With {
				                                	.TextAlignment = TextAlignment.Left,
				                                	.FontSize = getVSize(14),
				                                	.Foreground = Brushes.WhiteSmoke,
				                                	.FontFamily = New FontFamily("Times New Roman"),
				                                	.TextWrapping = TextWrapping.Wrap,
				                                	.Margin = New Thickness(20, 7, 20, 0),
				                                	.Text = itm("Сообщение")
				                                }))
				Me.Dispatcher.Invoke(New Action(Sub() NewStack.Children.Add(ItemTB)))
			
				' "Дата" holds an OLE Automation date parsed with ICult: the whole part counts
				' days and the fraction is the time of day, so a value ending in .5 is noon.
				' Assigning the DateTime to Text turns it into text in the current culture's
				' format.
				Me.Dispatcher.Invoke(New Action(Sub() ItemTB = New TextBlock With {
				                                	.HorizontalAlignment = HorizontalAlignment.Right,
				                                	.FontSize = 12,
				                                	.Foreground = Brushes.PowderBlue,
				                                	.Margin = New Thickness(0, 3, 0, 0),
				                                	.FontFamily = New FontFamily("Times New Roman"),
				                                	.TextWrapping = TextWrapping.Wrap,
				                                	.FontWeight = FontWeights.Bold,
				                                	.Text = DateTime.FromOADate(Double.Parse(itm("Дата"), ICult))
				                                }))
				Me.Dispatcher.Invoke(New Action(Sub() NewStack.Children.Add(ItemTB)))
			
'Добавление разделительной полосы
				Me.Dispatcher.Invoke(New Action(Sub() Me.StackMsg.Children.Insert(0, New Separator With {
				                                	.Margin = New Thickness(20, 3, 20, 3),
				                                	.Foreground = Brushes.LightGray
				                                })))
			
				myVar = Not myVar
			Next
		Catch ex As Exception
			Console.WriteConsole("Ошибка 20: Загрузка комментариев не удалась. Причина - " & ex.ToString, 1, 0)
			Me.Dispatcher.Invoke(New Action(Sub() GlobalMessageEl.ShowMessage("Ошибка 20: Загрузка комментариев не удалась.", "Ошибка FS Visio", 1, 0, "", 0)))
		End Try
	End Sub
	
	''' <summary>
	''' Offers PageShowButton only while the slider points at a page other than the one shown. When
	''' showing page 2, moving to 3 gives "Показать страницу 3", and moving back to 2 hides the
	''' button again.
	''' </summary>
	Private Sub mySliderPage_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
		If Me.SliderPage.Value = Me.meNowPage Then
			Me.Dispatcher.Invoke(New Action(Sub() Me.PageShowButton.Visibility = Visibility.Collapsed))
		Else
			Me.Dispatcher.Invoke(New Action(Sub() Me.PageShowButton.Content = "Показать страницу " & CStr(Me.SliderPage.Value)))
			Me.Dispatcher.Invoke(New Action(Sub() Me.PageShowButton.Visibility = Visibility.Visible))
		End If
	End Sub
	
	''' <summary>
	''' Acts only for non-blank text from an authorized user; otherwise the click does nothing.
	''' </summary>
	Private Sub SendMEssage_Click(sender As Object, e As RoutedEventArgs) Handles SendMessageButton.Click
		If Not String.IsNullOrWhiteSpace(myMessage.Text) And UserClient.AutorizationStatus Then
			Dim MsgText As String = ""
			' Keeps only characters whose Asc code is above 10, so tabs (9) and line feeds (10)
			' are removed while carriage returns (13) stay. "a", CR, LF, "b" becomes "a", CR, "b".
			For Each elem As Char In myMessage.Text
				If Asc(elem) > 10 Then MsgText = MsgText & elem
			Next
			' The filtered text is captured before queuing, so later edits of the box do not
			' change what is sent.
			Dim AsyncJobP As New WaitCallback(
			                                 		Sub()
			                                 			If UserClient.ConnectStatus Then
			                                 				Dim SendMsgTCP As LoadUpdTCP = Nothing
			                                 				Me.Dispatcher.Invoke(New Action(Sub() SendMsgTCP = New LoadUpdTCP))
			                                 				' The button is disabled for the duration of the
			                                 				' request, and each of the three outcomes below
			                                 				' restores it to "Отправить" and enables it again.
			                                 				Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.Content = "Подождите..."))
			                                 				Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.IsEnabled = False))
			                                 				
			                                 				Console.WriteConsole("Отправка сообщения на сервер AMETHYST", 0, 0)
			                                 				
			                                 				
			                                 				SendMsgTCP.DataQuery.TryAdd("Раздел", Me.meNumR.ToString)
			                                 				SendMsgTCP.DataQuery.TryAdd("Подраздел", Me.meNumPR.ToString)
			                                 				SendMsgTCP.DataQuery.TryAdd("Код материала", Me.meMaterialID.ToString)
			                                 				SendMsgTCP.DataQuery.TryAdd("Код пользователя", Me.meUserID.ToString)
			                                 				SendMsgTCP.DataQuery.TryAdd("Тип", Me.meType)
			                                 				SendMsgTCP.DataQuery.TryAdd("Сообщение", MsgText)
			                                 				
			                                 				If Not SendMsgTCP.SendQuery("SetComments") Then
			                                 					Me.Dispatcher.Invoke(New Action(Sub() GlobalMessageEl.ShowMessage("Сообщение НЕ отправлено! Попробуйте отправить позже.", "Форум FS Visio", 1, 0, "", 0)))
			                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.Content = "Отправить"))
			                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.IsEnabled = True))
			                                 					Exit Sub
			                                 				End If
			                                 				
			                                 				
			                                 				' A delivered query can still be refused: an
			                                 				' "Ошибка" key in the reply carries the server's
			                                 				' reason, which is shown to the user.
			                                 				If SendMsgTCP.InDataHash.ContainsKey("Ошибка") Then
			                                 					Me.Dispatcher.Invoke(New Action(Sub() GlobalMessageEl.ShowMessage("Сообщение НЕ отправлено! Сервер прислал ошибку: " & SendMsgTCP.InDataHash("Ошибка"), "Форум FS Visio", 1, 0, "", 0)))
			                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.Content = "Отправить"))
			                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.IsEnabled = True))
			                                 				Else
			                                 					' meNowPage is set before the slider, so the
			                                 					' ValueChanged handler sees the two as equal and
			                                 					' hides PageShowButton instead of offering page 1.
			                                 					Me.meNowPage = 1
			                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SliderPage.Value = 1))
			                                 					'Делаем так, чтобы запросы успевали выполняться
			                                 					'Async
			                                 					Me.Dispatcher.BeginInvoke(New Action(Sub() GetPage(Me.meNowPage)))
			                                 					' The button is restored right away, without waiting
			                                 					' for the page-1 reload queued above through
			                                 					' BeginInvoke, which itself queues another
			                                 					' thread-pool job.
			                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.Content = "Отправить"))
			                                 					Me.Dispatcher.Invoke(New Action(Sub() Me.SendMessageButton.IsEnabled = True))
			                                 				End If
			                                 								                                
			                                 			Else
			                                 				' Offline case: nothing is sent, and because the
			                                 				' button was never disabled it needs no restoring.
			                                 				Me.Dispatcher.Invoke(New Action(Sub() GlobalMessageEl.ShowMessage("Для отправки сообщения необходимо подключение к серверу!" & vbCrLf & "Попробуйте переподключится, нажав 'U' в правом верхнем углу.", "Форум FS Visio", 2, 0, "", 0)))
			                                 			End If
			                                 		End Sub)
			ThreadPool.QueueUserWorkItem(AsyncJobP)
		End If
	End Sub
	
	''' <summary>
	''' CShort rounds the slider's Double to the nearest whole number, so 2.7 loads page 3. GetPage
	''' then updates meNowPage and hides this button.
	''' </summary>
	Private Sub PageShowButton_Click(sender As Object, e As RoutedEventArgs) Handles PageShowButton.Click
		GetPage(CShort(Me.SliderPage.Value))
	End Sub
	
	''' <summary>
	''' The setter writes TopDescr directly, without the dispatcher, so it has to be used on the UI
	''' thread. Valid values are 0 to 4, the row indexes of meTextsArray.
	''' </summary>
	Public Property TypeText() As Byte
		Get
			Return Me.myTextType
		End Get
		Set(ByVal value As Byte)
			Me.myTextType = value
			Me.TopDescr.Text = meTextsArray(Me.myTextType, 0)
		End Set
	End Property
	
	''' <summary>
	''' Scales each font from one base size plus a fixed offset. Base 12 gives getVSize(14) for the
	''' headings, getVSize(15) for the nick and page label and getVSize(13) for the input and count,
	''' while the send button always gets getVSize(16). The getter returns MessageDescr's size,
	''' which is getVSize(Size) rather than the raw Size passed in.
	''' </summary>
	Public Property SizeScale() As Double
		Get
			Return Me.MessageDescr.FontSize
		End Get
		Set(ByVal Size As Double)
			Me.TopDescr.FontSize = getVSize(Size + 2)
			Me.UserDescr.FontSize = getVSize(Size + 2)
			Me.User.FontSize = getVSize(Size + 3)

			Me.MessageDescr.FontSize = getVSize(Size)
			Me.myMessage.FontSize = getVSize(Size + 1)
			Me.SendMessageButton.FontSize = getVSize(16)

			Me.ComCount.FontSize = getVSize(Size + 1)
			Me.PageNow.FontSize = getVSize(Size + 3)
			Me.PageShowButton.FontSize = getVSize(Size + 2)
			

		End Set
	End Property
End Class
