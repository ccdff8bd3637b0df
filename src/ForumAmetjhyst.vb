' Shows a paged comment thread for one piece of material and lets the user post to it, as a WPF
' Grid that builds all of its controls in code. The constructor lays out the heading, the nick
' row, the message box, the send button, the counter, the page slider and the page button. Init
' then records which section, subsection, material, user and type the thread belongs to, wires the
' connection and login events once, and loads page 1. GetPage and the send handler run their
' server requests on thread-pool threads and push every UI change back through the Dispatcher.
' ShowMessages rebuilds the visible list from the returned rows. The values stored by Init go into
' every request, so Init must run before the send or page buttons are used.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Shapes
Public Class ForumAmetjhyst
    Inherits Grid
    ''' <summary>
    ''' Five rows, one per kind of thread, picked by meTexts. Column 0 is the heading built in the
    ''' constructor. Column 1 is shown when the server reports no messages. Column 2 is the prefix
    ''' put before the message count. For example, with meTexts = 1 and 12 messages, the counter
    ''' reads row 1, column 2 followed by "12:".
    ''' </summary>
    Private meTextsArray(,) As String = {{"Оставить комментарий:", "Комментариев пока нет. Будьте первыми! :)", "Комментариев - "}, {"Гостевая книга:", "Сообщений пока нет. Будьте первыми! :)", "Сообщений - "}, {"Стол заказов:", "Заказов пока нет.Что вы желаете увидеть в проекте? :)", "Количество заказов - "}, {"Предложения в развитии проекта:", "Предложений пока нет. У вас есть что предложить? ;)", "Количество сообщений - "}, {"Помощь в решении проблем:", "Проблем пока ни у кого нет... и хорошо! :)", "Количество сообщений - "}}
    ''' <summary>
    ''' Row index into meTextsArray, so it must be 0 to 4; a larger value throws
    ''' IndexOutOfRangeException while the constructor builds the heading. The heading is read only
    ''' once, so a later change reaches only the counter texts set by GetPage.
    ''' </summary>
    Public meTexts As Byte
    ''' <summary>
    ''' Holds one grid and one separator per message; ShowMessages clears and refills it on every
    ''' page load.
    ''' </summary>
    Private myStackMsg As StackPanel
    ''' <summary>
    ''' Shows the nick label or nothing; Init and the login/logout handlers keep it in step with
    ''' myUser.
    ''' </summary>
    Private myUserDescr As TextBlock
    ''' <summary>
    ''' Shows either the current nick in green or a grey guest notice, depending on whether
    ''' UserClient.myNick is set.
    ''' </summary>
    Private myUser As TextBlock
    Private myMessage As TextBox
    Private myComCount As TextBlock

    ''' <summary>
    ''' Declared WithEvents so that SendMEssage_Click can attach through its Handles clause.
    ''' </summary>
    Private WithEvents mySendMessage As Button
    ''' <summary>
    ''' Page picker. Minimum is 1, and snapping to ticks (default frequency 1) keeps the value
    ''' whole, so the value cast to Short is a valid page number.
    ''' </summary>
    Private WithEvents mySliderPage As Slider
    ''' <summary>
    ''' Shows the page last requested by GetPage; it stays hidden until a page with messages
    ''' arrives.
    ''' </summary>
    Private myPageNow As TextBlock
    ''' <summary>
    ''' Appears only when the slider points at a page other than the one shown, and loads that page
    ''' when clicked.
    ''' </summary>
    Private myPageShow As Button

    ''' <summary>
    ''' Builds the whole layout once. Texts selects the row of meTextsArray. The control starts
    ''' collapsed, and Init decides whether to show it.
    ''' </summary>
    Public Sub New(Optional ByVal Texts As Byte = 0)
        meTexts = Texts

        Margin = New Thickness(0, 20, 0, 0)
        Visibility = Visibility.Collapsed

        ' Added before the content stack in the same grid cell, so the rounded gradient border is
        ' drawn behind everything else.
        Children.Add(New Rectangle With {.RadiusX = 5, .RadiusY = 5, .StrokeThickness = 2, .Stroke = New LinearGradientBrush(New GradientStopCollection From {New GradientStop(Color.FromRgb(92, 92, 92), 0.0), New GradientStop(Color.FromRgb(62, 62, 62), 0.3), New GradientStop(Color.FromRgb(36, 36, 36), 0.6), New GradientStop(Color.FromRgb(98, 98, 98), 1.0)}) With {.StartPoint = New Point(0.5, 0), .EndPoint = New Point(0.5, 1)}})

        Dim st As StackPanel = New StackPanel
        Children.Add(st)

        ' Heading from column 0 of the selected row; it is not refreshed if meTexts changes later.
        st.Children.Add(New TextBlock With {.FontSize = (getVSize(16)), .Foreground = Brushes.WhiteSmoke, .FontFamily = New FontFamily("Times New Roman"), .TextAlignment = TextAlignment.Center, .TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.Bold, .Text = meTextsArray(meTexts, 0)})

        ' Rows, from top to bottom: nick, message (star-sized so the box can stretch), send
        ' button, counter, slider, and the page label with its button.
        Dim myAddMsg As Grid = New Grid
        myAddMsg.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        myAddMsg.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        myAddMsg.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        myAddMsg.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        myAddMsg.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        myAddMsg.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        ' The first column sizes to the labels and the second takes the rest for the nick and the
        ' message box.
        myAddMsg.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        myAddMsg.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

        st.Children.Add(myAddMsg)

        'ПОЛЯ ВВОДА АВТОРА И ТЕКСТА

        myUserDescr = New TextBlock With {.FontSize = getVSize(16), .Foreground = Brushes.WhiteSmoke, .FontFamily = New FontFamily("Times New Roman"), .TextAlignment = TextAlignment.Left, .FontWeight = FontWeights.Bold, .Margin = New Thickness(10, 0, 10, 5)}
        myAddMsg.Children.Add(myUserDescr)

        ' Uses a fixed size of 17 rather than getVSize, unlike the other text here.
        myUser = New TextBlock With {.FontFamily = New FontFamily("Times New Roman"), .FontSize = 17, .Foreground = Brushes.Chartreuse, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(10, 0, 10, 5)}
        Grid.SetColumn(myUser, 1)
        myAddMsg.Children.Add(myUser)

        Dim msgLabel As TextBlock = New TextBlock With {.FontSize = (getVSize(14)), .Foreground = Brushes.WhiteSmoke, .FontFamily = New FontFamily("Times New Roman"), .TextAlignment = TextAlignment.Left, .TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.Bold, .Margin = New Thickness(10, 0, 10, 0), .Text = "Сообщение:"}
        Grid.SetRow(msgLabel, 1)
        myAddMsg.Children.Add(msgLabel)

        ' Multi-line input capped at 5000 characters. The send handler later strips some control
        ' characters from this text before sending it.
        myMessage = New TextBox With {.AcceptsReturn = True, .Height = 75, .FontFamily = New FontFamily("Segoe UI"), .FontSize = (getVSize(15)), .MaxLength = 5000, .TextWrapping = TextWrapping.Wrap, .Background = New SolidColorBrush(Color.FromRgb(29, 41, 41)), .Foreground = New SolidColorBrush(Color.FromRgb(171, 208, 218)), .Margin = New Thickness(10, 0, 10, 0)}
        myMessage.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        Grid.SetRow(myMessage, 1)
        Grid.SetColumn(myMessage, 1)
        myAddMsg.Children.Add(myMessage)

        ' FindResource throws if the "SimpleButton" style is missing, so the control can only be
        ' built while Application.Current holds that resource.
        mySendMessage = New Button With {.HorizontalAlignment = HorizontalAlignment.Right, .FontWeight = FontWeights.Bold, .FontFamily = New FontFamily("Times New Roman"), .FontSize = (getVSize(16)), .Width = 150, .Content = "Отправить", .Style = Application.Current.FindResource("SimpleButton"), .Margin = New Thickness(0, 0, 10, 0)}
        Grid.SetRow(mySendMessage, 2)
        Grid.SetColumn(mySendMessage, 1)
        myAddMsg.Children.Add(mySendMessage)

        ' Placeholder until GetPage gets an answer; if the client is not connected, GetPage never
        ' replaces it.
        myComCount = New TextBlock With {.FontSize = (getVSize(15)), .Foreground = Brushes.WhiteSmoke, .FontFamily = New FontFamily("Times New Roman"), .TextAlignment = TextAlignment.Center, .TextWrapping = TextWrapping.Wrap, .Text = "ЗАГРУЗКА..."}
        Grid.SetRow(myComCount, 3)
        Grid.SetColumnSpan(myComCount, 2)
        myAddMsg.Children.Add(myComCount)

        ' Hidden until a page with messages arrives; GetPage sets its Maximum from the message
        ' count.
        mySliderPage = New Slider With {.Style = Application.Current.FindResource("SimpleSlider"), .Margin = New Thickness(20, 0, 20, 0), .SmallChange = 1, .LargeChange = 1, .IsSnapToTickEnabled = True, .Minimum = 1, .Visibility = Visibility.Collapsed}
        Grid.SetRow(mySliderPage, 4)
        Grid.SetColumnSpan(mySliderPage, 2)
        myAddMsg.Children.Add(mySliderPage)

        Dim myPages As New StackPanel With {.HorizontalAlignment = HorizontalAlignment.Center}
        Grid.SetRow(myPages, 5)
        Grid.SetColumnSpan(myPages, 2)
        myAddMsg.Children.Add(myPages)

        myPageNow = New TextBlock With {.FontSize = 17, .Foreground = Brushes.LightGreen, .FontFamily = New FontFamily("Times New Roman"), .TextAlignment = TextAlignment.Center, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 2, 0, 3), .Visibility = Visibility.Collapsed}
        myPages.Children.Add(myPageNow)

        ' The caption is rewritten by the slider handler with the target page number.
        myPageShow = New Button With {.HorizontalAlignment = HorizontalAlignment.Center, .FontWeight = FontWeights.Bold, .FontFamily = New FontFamily("Times New Roman"), .Width = 200, .FontSize = (getVSize(16)), .Content = "Показать страницу --", .Style = Application.Current.FindResource("SimpleButton"), .Margin = New Thickness(0, 3, 0, 2), .Visibility = Visibility.Collapsed}
        ' Loads whichever page the slider currently points at; the value is already whole because
        ' of snapping.
        AddHandler myPageShow.Click, Sub() GetPage(CShort(mySliderPage.Value))
        myPages.Children.Add(myPageShow)

        'ПОЛЕ ВЫВОДА КОММЕНТАРИЕВ
        myStackMsg = New StackPanel
        ' The message list sits under the input form in the same vertical stack.
        st.Children.Add(myStackMsg)

    End Sub

    ''' <summary>
    ''' Identifiers of the thread, stored by Init and sent as request keys by both GetPage and the
    ''' send handler.
    ''' </summary>
    Private meNumR, meNumPR As Byte
    Private meMaterialID, meUserID As Integer
    Private meType As String
    ''' <summary>
    ''' meCountMsg is the total reported by the server and meMsgFromPage the page size read from
    ''' Parameters; together they give the slider's maximum.
    ''' </summary>
    Private meCountMsg, meMsgFromPage As Integer
    ''' <summary>
    ''' The page last requested, written by GetPage workers and by the send handler, and compared
    ''' with the slider to decide whether the page button shows.
    ''' </summary>
    Private meNowPage As Int16
    ''' <summary>
    ''' Guards the one-time event wiring in Init.
    ''' </summary>
    Private meEventsHooked As Boolean
    ''' <summary>
    ''' Serialises ShowMessages between overlapping GetPage workers, so one page's clear-and-fill
    ''' cannot interleave with another's.
    ''' </summary>
    Private ReadOnly mePageLock As New Object

    ''' <summary>
    ''' Sets up the thread and loads page 1. Visibility is set directly here, so Init must be called
    ''' on the control's UI thread. On that thread the Dispatcher.Invoke calls below simply run
    ''' inline.
    ''' </summary>
    Public Sub Init(ByVal NumR As Byte, ByVal NumPR As Byte, ByVal MaterialID As Integer, ByVal UserID As Integer, ByVal Type As String)
        ' Disconnected clients see nothing. The ConnectToServer handler wired below shows the
        ' control again once a connection comes up.
        If UserClient.ConnectStatus Then
            Visibility = Visibility.Visible
            ' An empty or missing nick is treated as a guest, which gets a grey notice and a blank
            ' label instead of "nick:".
            If Not String.IsNullOrEmpty(UserClient.myNick) Then
                Dispatcher.Invoke(Sub()
                                      myUser.Text = UserClient.myNick
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      myUserDescr.Text = "Ваш ник:"
                                  End Sub)
            Else

                Dispatcher.Invoke(Sub()
                                      myUser.Text = "Вы сейчас гость :) Авторизуйтесь и получите больше возможностей!"
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      myUser.Foreground = Brushes.LightGray
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      myUserDescr.Text = ""
                                  End Sub)
            End If
        Else
            Visibility = Visibility.Collapsed
        End If

        ' Stored before GetPage(1) so that the worker thread it queues reads the new identifiers.
        meNumR = NumR
        meNumPR = NumPR
        meMaterialID = MaterialID
        meUserID = UserID
        meType = Type
        ' These subscriptions are added on the first call of Init only, and this class never removes them.
        If Not meEventsHooked Then
        meEventsHooked = True
        ' Each handler routes its change through Dispatcher.Invoke, so it works whichever thread
        ' raises the event.
        AddHandler UserClient.Disposed, Sub()
                                            Dispatcher.Invoke(Sub()
                                                                  Visibility = Visibility.Collapsed
                                                              End Sub)
                                        End Sub
        AddHandler UserClient.ConnectToServer, Sub()
                                                   Dispatcher.Invoke(Sub()
                                                                         Visibility = Visibility.Visible
                                                                     End Sub)
                                               End Sub
        ' Resets the nick row to the same guest view that Init shows when no nick is set.
        AddHandler GlobalMainWindow.UPanel.FSLogOut, Sub()
                                                         Dispatcher.Invoke(Sub()
                                                                               myUser.Text = "Вы сейчас гость :) Авторизуйтесь и получите больше возможностей!"
                                                                           End Sub)
                                                         Dispatcher.Invoke(Sub()
                                                                               myUser.Foreground = Brushes.LightGray
                                                                           End Sub)
                                                         Dispatcher.Invoke(Sub()
                                                                               myUserDescr.Text = ""
                                                                           End Sub)
                                                     End Sub
        ' Restores the nick view, reading UserClient.myNick at the moment of login rather than the
        ' value seen by Init.
        AddHandler GlobalMainWindow.UPanel.FSLogIn, Sub()
                                                        Dispatcher.Invoke(Sub()
                                                                              myUserDescr.Text = "Ваш ник:"
                                                                          End Sub)
                                                        Dispatcher.Invoke(Sub()
                                                                              myUser.Text = UserClient.myNick
                                                                          End Sub)
                                                        Dispatcher.Invoke(Sub()
                                                                              myUser.Foreground = Brushes.Chartreuse
                                                                          End Sub)
                                                    End Sub
        End If

        ' Runs on every call of Init, including repeated ones, so switching to another material
        ' reloads from page 1.
        GetPage(1)
    End Sub

    ''' <summary>
    ''' Loads one page off the UI thread. The request carries the stored identifiers, the page
    ''' number and a limit. On success, the counter, the list, the slider and the page label are
    ''' updated from the reply. A failed query leaves the list as it was and shows an error box
    ''' instead.
    ''' </summary>
    Private Sub GetPage(ByVal PageNumber As Int16)
        ThreadPool.QueueUserWorkItem(Sub() 'СТРАНИЦА ЗАПРОШЕННА ПОЛЬЗОВАТЕЛЕМ
                                         ' Written before the request is sent, so the slider
                                         ' handler compares against the requested page even if the
                                         ' request later fails.
                                         meNowPage = PageNumber
                                         Dispatcher.Invoke(Sub()
                                                               myPageNow.Text = "Текущая страница - " & meNowPage
                                                           End Sub)
                                         ' The requested page is now the current one, so the
                                         ' button to jump to it is no longer needed.
                                         Dispatcher.Invoke(Sub()
                                                               myPageShow.Visibility = Visibility.Collapsed
                                                           End Sub)
                                         'КОЛ-ВО ОТОБРАЖЕНИЙ НА 1 СТРАНИЦУ
                                         meMsgFromPage = Parameters("in_comcount").Value
                                         ' When disconnected, only the page label and the button
                                         ' change; the list and the counter keep their old
                                         ' content.
                                         If UserClient.ConnectStatus Then
                                             Dim Send As New LoadUpdTCP
                                             Send.DataQuery.TryAdd("Раздел", meNumR.ToString)
                                             Send.DataQuery.TryAdd("Подраздел", meNumPR.ToString)
                                             Send.DataQuery.TryAdd("Код материала", meMaterialID.ToString)
                                             Send.DataQuery.TryAdd("Код пользователя", meUserID.ToString)
                                             Send.DataQuery.TryAdd("Тип", meType)
                                             Send.DataQuery.TryAdd("Страница", PageNumber.ToString)
                                             Send.DataQuery.TryAdd("Предел", Parameters("in_comcount").ToString)
                                             ' On failure, the text in Send.ErrData is appended to
                                             ' the error shown to the user.
                                             If Not Send.SendQuery("GetComments") Then
                                                 Dispatcher.Invoke(Sub()
                                                                       GlobalMessageEl.ShowMessage("Невозможно получить сообщения пользователей. " & Send.ErrData, "Ошибка форума FS Visio", 1, 0, "", 0)
                                                                   End Sub)
                                             Else
                                                 ' The count arrives as a string in the reply; any
                                                 ' positive value takes this branch, and zero takes
                                                 ' the "no messages yet" branch.
                                                 If CInt(Send.InDataHash("Сообщений")) > 0 Then
                                                     meCountMsg = Send.InDataHash("Сообщений")
                                                     Dispatcher.Invoke(Sub()
                                                                           myComCount.Text = meTextsArray(meTexts, 2) & meCountMsg & ":"
                                                                       End Sub)
                                                     ' Only one worker at a time may rebuild the list,
                                                     ' because ShowMessages clears it first and then adds
                                                     ' rows one by one.
                                                     SyncLock mePageLock
                                                         ' The raw "Данные" string is split by
                                                         ' getBlockFromMessages, with character code 3 passed
                                                         ' as the separator, into the set of rows that
                                                         ' ShowMessages expects.
                                                         ShowMessages(getBlockFromMessages(Send.InDataHash("Данные"), ChrW(3)))
                                                     End SyncLock
                                                     Dispatcher.Invoke(Sub()
                                                                           mySliderPage.Visibility = Visibility.Visible
                                                                       End Sub)
                                                     Dispatcher.Invoke(Sub()
                                                                           myPageNow.Visibility = Visibility.Visible
                                                                       End Sub)
                                                     Dispatcher.Invoke(Sub()
                                                                           ' The quotient is rounded up to whole pages. For
                                                                           ' example, 45 messages at 20 per page give
                                                                           ' (45 + 19) \ 20 = 3 pages.
                                                                           mySliderPage.Maximum = (meCountMsg + meMsgFromPage - 1) \ meMsgFromPage
                                                                       End Sub)
                                                 Else
                                                     ' Shows the "none yet" text from column 1 and hides
                                                     ' the paging controls.
                                                     Dispatcher.Invoke(Sub()
                                                                           myComCount.Text = meTextsArray(meTexts, 1)
                                                                       End Sub)
                                                     Dispatcher.Invoke(Sub()
                                                                           mySliderPage.Visibility = Visibility.Collapsed
                                                                       End Sub)
                                                     Dispatcher.Invoke(Sub()
                                                                           myPageNow.Visibility = Visibility.Collapsed
                                                                       End Sub)
                                                 End If
                                             End If
                                         End If
                                     End Sub)
    End Sub

    ''' <summary>
    ''' Rebuilds the list from one row per message. Every UI change goes through Dispatcher.Invoke,
    ''' so this may be called from any thread. Each row must hold the keys "Аватар", "Ник",
    ''' "Группа", "Ранг", "Сообщение" and "Дата", plus "Код" or "Код пользователя" depending on the
    ''' avatar. A missing key or a bad value ends the loop in the catch block.
    ''' </summary>
    Public Sub ShowMessages(ByVal DataMsg As HashSet(Of Concurrent.ConcurrentDictionary(Of String, String)))
        Try
            Dispatcher.Invoke(Sub()
                                  ' The old page is removed before any new row is built.
                                  myStackMsg.Children.Clear()
                              End Sub)
            ' Toggled after each row, so rows alternate between no background and a dark tint: the
            ' first row enumerated is plain, the second tinted, the third plain.
            Dim BackgrColor As Boolean = False
            For Each el In DataMsg
                Dim myGrid As Grid = Nothing
                Dispatcher.Invoke(Sub()
                                      myGrid = New Grid With {.Margin = New Thickness(25, 0, 25, 0)}
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      myGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(70)})
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      myGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
                                  End Sub)
                If BackgrColor Then
                    Dispatcher.Invoke(Sub()
                                          myGrid.Background = New SolidColorBrush(Color.FromRgb(15, 0, 20))
                                      End Sub)
                End If
                Dispatcher.Invoke(Sub()
                                      ' Each row goes in at index 0, so the panel shows the rows
                                      ' in reverse of their enumeration order. For rows A, B and
                                      ' C, C ends up on top.
                                      myStackMsg.Children.Insert(0, myGrid)
                                  End Sub)

                Dim i As TCPImage = Nothing
                Dispatcher.Invoke(Sub()
                                      i = New TCPImage With {.Height = 70, .Width = 70}
                                  End Sub)
                ' An avatar value of "0" uses the bundled placeholder image, "-1" loads by the
                ' row's "Код" with the name "uAv", and any other value loads by the user code with
                ' that value as the name.
                If el.Item("Аватар") = "0" Then
                    Dispatcher.Invoke(Sub()
                                          i.SetImage(New Uri("/TalmeLin;component/Images/Design/NoAvatar.png", UriKind.Relative), 0)
                                      End Sub)
                ElseIf el.Item("Аватар") = "-1" Then  'Анимированный аватар пользователя
                    ' Called outside Dispatcher.Invoke, unlike SetImage in the branch above.
                    i.LoadImage(6, 4, 0, el.Item("Код"), "uAv", 0)
                Else
                    i.LoadImage(6, 4, 0, el.Item("Код пользователя"), el.Item("Аватар"), 0)
                End If
                Dispatcher.Invoke(Sub()
                                      myGrid.Children.Add(i)
                                  End Sub)

                ' The right-hand column stacks, from top to bottom: the author line, the group,
                ' the rank, the message text and the date.
                Dim msgstack As StackPanel = Nothing
                Dispatcher.Invoke(Sub()
                                      msgstack = New StackPanel With {.Margin = New Thickness(10, 0, 0, 0)}
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      Grid.SetColumn(msgstack, 1)
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      myGrid.Children.Add(msgstack)
                                  End Sub)

                Dim localTextBlockMsg As TextBlock = Nothing
                Dispatcher.Invoke(Sub()
                                      localTextBlockMsg = New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Left, .FontSize = getVSize(14), .Foreground = New SolidColorBrush(Color.FromRgb(170, 255, 170)), .FontFamily = New FontFamily("Times New Roman"), .TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.Bold, .Text = el.Item("Ник") & " пишет:"}
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      msgstack.Children.Add(localTextBlockMsg)
                                  End Sub)

                Dispatcher.Invoke(Sub()
                                      localTextBlockMsg = New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Left, .FontSize = 12, .Foreground = New SolidColorBrush(Color.FromRgb(183, 183, 183)), .FontFamily = New FontFamily("Times New Roman"), .TextWrapping = TextWrapping.Wrap, .Text = el.Item("Группа")}
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      msgstack.Children.Add(localTextBlockMsg)
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      ' Shows the rank name from getRangName followed by the raw
                                      ' rank value in brackets.
                                      localTextBlockMsg = New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Left, .FontSize = 12, .Foreground = New SolidColorBrush(Color.FromRgb(100, 200, 255)), .FontFamily = New FontFamily("Times New Roman"), .TextWrapping = TextWrapping.Wrap, .Text = getRangName(el.Item("Ранг")) & "(" & el.Item("Ранг") & ")"}
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      msgstack.Children.Add(localTextBlockMsg)
                                  End Sub)

                Dispatcher.Invoke(Sub()
                                      localTextBlockMsg = New TextBlock With {.TextAlignment = TextAlignment.Left, .FontSize = getVSize(14), .Foreground = Brushes.WhiteSmoke, .FontFamily = New FontFamily("Times New Roman"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(20, 7, 20, 0), .Text = el.Item("Сообщение")}
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      msgstack.Children.Add(localTextBlockMsg)
                                  End Sub)

                Dispatcher.Invoke(Sub()
                                      ' The date arrives as an OLE Automation day count, whose
                                      ' fraction is the time of day. It is parsed with ICult, so
                                      ' the decimal separator must match that culture, or a
                                      ' FormatException lands in the catch block.
                                      localTextBlockMsg = New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Right, .FontSize = 12, .Foreground = Brushes.PowderBlue, .Margin = New Thickness(0, 3, 0, 0), .FontFamily = New FontFamily("Times New Roman"), .TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.Bold, .Text = CStr(Date.FromOADate(Double.Parse(el.Item("Дата"), ICult)))}
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      msgstack.Children.Add(localTextBlockMsg)
                                  End Sub)

                Dispatcher.Invoke(Sub()
                                      ' Inserted at index 0 after its row, so each separator sits
                                      ' directly above the row it belongs to.
                                      myStackMsg.Children.Insert(0, New Separator With {.Margin = New Thickness(20, 3, 20, 3), .Foreground = Brushes.LightGray})
                                  End Sub)

                BackgrColor = Not BackgrColor
            Next
        Catch ex As Exception
            Console.WriteConsole("Ошибка 20: Загрузка комментариев не удалась. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Ошибка 20: Загрузка комментариев не удалась.", "Ошибка FS Visio", 1, 0, "", 0)
                              End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' Offers the page button only when the slider has moved away from the page shown last.
    ''' </summary>
    Private Sub mySliderPage_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles mySliderPage.ValueChanged
        ' meNowPage is a whole number and snapping keeps the slider whole, so an exact comparison
        ' is enough here.
        If mySliderPage.Value = meNowPage Then
            Dispatcher.Invoke(Sub()
                                  myPageShow.Visibility = Visibility.Collapsed
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  myPageShow.Content = "Показать страницу " & mySliderPage.Value
                              End Sub)
            Dispatcher.Invoke(Sub()
                                  myPageShow.Visibility = Visibility.Visible
                              End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Sends the typed text as a new comment. Blank or whitespace-only text is ignored entirely.
    ''' </summary>
    Private Sub SendMEssage_Click(sender As Object, e As RoutedEventArgs) Handles mySendMessage.Click
        If Not String.IsNullOrWhiteSpace(myMessage.Text) Then
            Dim TextMsg As String = ""
            'Перебор каждого символа, запись только символов аски более 10
            For Each el In myMessage.Text
                If Asc(el) > 10 Then TextMsg &= el
            Next

            ' The network call runs on a pool thread, and TextMsg is captured as it was filtered
            ' at click time.
            ThreadPool.QueueUserWorkItem(Sub()
                                             If UserClient.ConnectStatus Then 'ПОДКЛЮЧЕНО К СЕРВЕРУ МЕСТА ХРАНЕНИЯ ДАННЫХ
                                                 Dim SendMessage As LoadUpdTCP = Nothing
                                                 ' The request object is created on the UI thread,
                                                 ' while its fields are filled and sent from the
                                                 ' worker thread.
                                                 Dispatcher.Invoke(Sub()
                                                                       SendMessage = New LoadUpdTCP
                                                                   End Sub)
                                                 Dispatcher.Invoke(Sub()
                                                                       mySendMessage.Content = "Подождите..."
                                                                   End Sub)
                                                 ' Disabling the button stops repeat sends while the
                                                 ' request is in flight; every path that sends the
                                                 ' request enables it again.
                                                 Dispatcher.Invoke(Sub()
                                                                       mySendMessage.IsEnabled = False
                                                                   End Sub)
                                                 Console.WriteConsole("Отправка сообщения на сервер AMETHYST", 0, 0)

                                                 SendMessage.DataQuery.TryAdd("Раздел", meNumR.ToString)
                                                 SendMessage.DataQuery.TryAdd("Подраздел", meNumPR.ToString)
                                                 SendMessage.DataQuery.TryAdd("Код материала", meMaterialID.ToString)
                                                 SendMessage.DataQuery.TryAdd("Код пользователя", meUserID.ToString)
                                                 SendMessage.DataQuery.TryAdd("Тип", meType)
                                                 ' The same identifying keys as in GetPage, plus the
                                                 ' filtered text.
                                                 SendMessage.DataQuery.TryAdd("Сообщение", TextMsg)

                                                 ' A transport failure shows a generic "not sent"
                                                 ' message, without the ErrData detail that GetPage
                                                 ' shows.
                                                 If Not SendMessage.SendQuery("SetComments") Then 'Ошибка отправки сообщения
                                                     Dispatcher.Invoke(Sub()
                                                                           GlobalMessageEl.ShowMessage("Сообщение НЕ отправлено! Попробуйте отправить позже.", "Форум FS Visio", 1, 0, "", 0)
                                                                       End Sub)
                                                     Dispatcher.Invoke(Sub()
                                                                           mySendMessage.Content = "Отправить"
                                                                       End Sub)
                                                     Dispatcher.Invoke(Sub()
                                                                           mySendMessage.IsEnabled = True
                                                                       End Sub)
                                                 Else
                                                     ' A reply can succeed at transport level and still
                                                     ' carry an "Ошибка" key; its text is shown to the
                                                     ' user and no reload happens.
                                                     If SendMessage.InDataHash.ContainsKey("Ошибка") Then
                                                         'Ошибка
                                                         Dispatcher.Invoke(Sub()
                                                                               GlobalMessageEl.ShowMessage("Сообщение НЕ отправлено! Сервер прислал ошибку: " & SendMessage.InDataHash("Ошибка"), "Форум FS Visio", 1, 0, "", 0)
                                                                           End Sub)
                                                         Dispatcher.Invoke(Sub()
                                                                               mySendMessage.Content = "Отправить"
                                                                           End Sub)
                                                         Dispatcher.Invoke(Sub()
                                                                               mySendMessage.IsEnabled = True
                                                                           End Sub)
                                                     Else
                                                         ' After a successful post the view jumps back to
                                                         ' page 1.
                                                         meNowPage = 1
                                                         Dispatcher.Invoke(Sub()
                                                                               ' With meNowPage already 1, the ValueChanged this
                                                                               ' may raise hides the page button rather than
                                                                               ' showing it.
                                                                               mySliderPage.Value = 1
                                                                           End Sub)
                                                         ' BeginInvoke queues the reload on the UI thread
                                                         ' without waiting for it, and GetPage then hands the
                                                         ' request to the thread pool itself.
                                                         Dispatcher.BeginInvoke(New Action(Sub()
                                                                                               GetPage(meNowPage)
                                                                                           End Sub))
                                                         Dispatcher.Invoke(Sub()
                                                                               mySendMessage.Content = "Отправить"
                                                                           End Sub)
                                                         Dispatcher.Invoke(Sub()
                                                                               mySendMessage.IsEnabled = True
                                                                           End Sub)
                                                     End If
                                                 End If
                                             Else
                                                 ' Without a connection nothing is sent, and the
                                                 ' button, which was never disabled on this path,
                                                 ' stays usable.
                                                 Dispatcher.Invoke(Sub()
                                                                       GlobalMessageEl.ShowMessage("Для отправки сообщения необходимо подключение к серверу!" & vbNewLine & "Попробуйте переподключится, нажав 'U' в правом верхнем углу.", "Форум FS Visio", 2, 0, "", 0)
                                                                   End Sub)
                                             End If ' Не подключен к серверу
                                         End Sub)

        End If 'Пустое сообщение
    End Sub


End Class
