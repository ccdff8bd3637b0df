' Builds a WPF panel that shows and posts comments for one forum thread by reading the thread's
' HTML pages. Init stores the thread link and runs Init_OneWay on a thread-pool thread. That
' method downloads pages with Get_Data, pulls each post apart with regular expressions and builds
' the post controls through Dispatcher.Invoke on the UI thread. The fields mePageData,
' meCountPages, meCookies and meUpdateNow carry state between loads: a full load starts from the
' page count, while the "more" button steps meCountPages down and adds the lower-numbered page.
' Sending reads form values from the last loaded page in IdentifyPage, posts them with Post_Data
' and then reloads.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes

''' <summary>
''' A self-contained Grid: a rounded border, a stack of form and comment controls, and a loading
''' overlay drawn over both until the first load finishes.
''' </summary>
Public Class ForumEl
    Inherits Grid

    Dim myTextLoad As TextBlock
    ''' <summary>
    ''' Holds five fixed children in this order: heading, form grid, button grid, comment counter
    ''' and the "more" button. Comments are inserted between the counter and the "more" button.
    ''' </summary>
    Dim myStackData As StackPanel
    Dim myUser As TextBox
    Dim myMessage As TextBox
    Dim myCaptcha As TextBox
    Dim myCaptchaImage As Image
    Dim myComCount As TextBlock
    Dim myButtonMore As Button

    ''' <summary>
    ''' HTML of the page loaded last. Init_OneWay writes it and IdentifyPage later reads the form
    ''' values from it, so a send uses whichever page was shown most recently.
    ''' </summary>
    Dim mePageData As String
    ''' <summary>
    ''' The raw Set-Cookie value of the last response, sent back on the next GET.
    ''' </summary>
    Dim meCookies As String
    Dim meLink As String
    ''' <summary>
    ''' Number of the page loaded next. It is set from the page count on a full load and lowered by
    ''' one for each "more" click.
    ''' </summary>
    Dim meCountPages As Short
    ''' <summary>
    ''' True while a "more" load runs: the stack is not cleared, the page count is not read again
    ''' and the comment counter is not rewritten.
    ''' </summary>
    Dim meUpdateNow As Boolean = False

    ''' <summary>
    ''' Builds the whole layout once. The border rectangle, the data stack and the loading text
    ''' share the Grid's single cell, so the text added last covers the rest until Init_OneWay
    ''' collapses it.
    ''' </summary>
    Public Sub New()
        Margin = New Thickness(0, 20, 0, 0)

        Dim myRect As New Rectangle With {.RadiusX = 5, .RadiusY = 5, .StrokeThickness = 2, .Stroke =
        New LinearGradientBrush(New GradientStopCollection From {New GradientStop(Color.FromRgb(92, 92, 92), 0),
                                                             New GradientStop(Color.FromRgb(62, 62, 62), 0.3),
                                                             New GradientStop(Color.FromRgb(36, 36, 36), 0.6),
                                                             New GradientStop(Color.FromRgb(98, 98, 98), 1)},
                                      New Point(0.5, 0), New Point(0.5, 1))}
        Children.Add(myRect)

        myStackData = New StackPanel
        Children.Add(myStackData)

        Dim myText As New TextBlock With {
            .FontSize = getVSize(14),
            .Foreground = Brushes.WhiteSmoke,
            .FontFamily = New FontFamily("Times New Roman"),
            .TextAlignment = TextAlignment.Center,
            .TextWrapping = TextWrapping.Wrap,
            .FontWeight = FontWeights.Bold,
            .Text = "Оставить комментарий:"}
        myStackData.Children.Add(myText)

        ' Form grid: labels in column 0 and inputs in column 1, with the message row taking the
        ' spare height.
        Dim myGrid As New Grid
        myGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        myGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        myGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        myGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        myGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        myStackData.Children.Add(myGrid)

        myText = New TextBlock With {
            .FontSize = getVSize(14),
            .Foreground = Brushes.WhiteSmoke,
            .FontFamily = New FontFamily("Times New Roman"),
            .TextAlignment = TextAlignment.Left,
            .TextWrapping = TextWrapping.Wrap,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(10, 0, 10, 0),
            .Text = "Имя:"}
        myGrid.Children.Add(myText)

        myText = New TextBlock With {
            .FontSize = getVSize(14),
            .Foreground = Brushes.WhiteSmoke,
            .FontFamily = New FontFamily("Times New Roman"),
            .TextAlignment = TextAlignment.Left,
            .TextWrapping = TextWrapping.Wrap,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(10, 0, 10, 0),
            .Text = "Сообщение:"}
        Grid.SetRow(myText, 1)
        myGrid.Children.Add(myText)

        myText = New TextBlock With {
            .FontSize = getVSize(14),
            .Foreground = Brushes.WhiteSmoke,
            .FontFamily = New FontFamily("Times New Roman"),
            .TextAlignment = TextAlignment.Left,
            .TextWrapping = TextWrapping.Wrap,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(10, 0, 10, 0),
            .Text = "Код безопасности:"}
        Grid.SetRow(myText, 2)
        myGrid.Children.Add(myText)

        myUser = New TextBox With {
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = getVSize(14),
            .MaxLength = 30,
            .Background = New SolidColorBrush(Color.FromRgb(29, 41, 41)),
            .Foreground = New SolidColorBrush(Color.FromRgb(171, 208, 218)),
            .Margin = New Thickness(10, 0, 10, 0),
            .Text = "Гость"}
        Grid.SetColumn(myUser, 1)
        myGrid.Children.Add(myUser)

        myMessage = New TextBox With {
            .AcceptsReturn = True,
            .Height = 75,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = getVSize(15),
            .MaxLength = 5000,
            .TextWrapping = TextWrapping.Wrap,
            .Background = New SolidColorBrush(Color.FromRgb(29, 41, 41)),
            .Foreground = New SolidColorBrush(Color.FromRgb(171, 208, 218)),
            .Margin = New Thickness(10, 0, 10, 0),
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Grid.SetRow(myMessage, 1)
        Grid.SetColumn(myMessage, 1)
        myGrid.Children.Add(myMessage)

        ' The captcha box and its image sit side by side in row 2, column 1.
        Dim myLine As New WrapPanel With {.Margin = New Thickness(10, 0, 0, 0)}
        Grid.SetRow(myLine, 2)
        Grid.SetColumn(myLine, 1)
        myGrid.Children.Add(myLine)

        myCaptcha = New TextBox With {
            .VerticalAlignment = VerticalAlignment.Center,
            .Width = 80, .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = getVSize(16),
            .TextAlignment = TextAlignment.Center,
            .MaxLength = 15}
        myLine.Children.Add(myCaptcha)

        myCaptchaImage = New Image With {
            .Stretch = Stretch.None,
            .Margin = New Thickness(20, 0, 0, 0)}
        myLine.Children.Add(myCaptchaImage)

        ' Two equal columns, so one button sits at the left and the other at the right.
        myGrid = New Grid
        myGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        myGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        myStackData.Children.Add(myGrid)

        Dim myButton As New Button With {
            .HorizontalAlignment = HorizontalAlignment.Left,
            .FontWeight = FontWeights.Bold,
            .FontFamily = New FontFamily("Times New Roman"),
            .FontSize = getVSize(15),
            .Width = 130,
            .Content = "Перейти на сайт",
            .Foreground = New SolidColorBrush(Color.FromRgb(00, 00, 150)),
            .Style = CType(Application.Current.FindResource("BottonForum"), Style)}
        AddHandler myButton.Click, AddressOf ButtonGoTo_Click
        myGrid.Children.Add(myButton)

        myButton = New Button With {
            .HorizontalAlignment = HorizontalAlignment.Right,
            .FontWeight = FontWeights.Bold,
            .FontFamily = New FontFamily("Times New Roman"),
            .FontSize = getVSize(15),
            .Width = 125,
            .Content = "Отправить",
            .Style = CType(Application.Current.FindResource("BottonForum"), Style)}
        Grid.SetColumn(myButton, 1)
        AddHandler myButton.Click, AddressOf ButtonSend_Click
        myGrid.Children.Add(myButton)

        myComCount = New TextBlock With {
            .FontSize = 13,
            .Foreground = Brushes.WhiteSmoke,
            .FontFamily = New FontFamily("Times New Roman"),
            .TextAlignment = TextAlignment.Center,
            .TextWrapping = TextWrapping.Wrap,
            .FontWeight = FontWeights.Bold,
            .Text = ""}
        myStackData.Children.Add(myComCount)

        ' Starts hidden. Init_OneWay shows it only when a lower-numbered page exists.
        myButtonMore = New Button With {
            .FontWeight = FontWeights.Bold,
            .Foreground = New SolidColorBrush(Color.FromRgb(196, 196, 196)),
            .FontFamily = New FontFamily("Times New Roman"),
            .FontSize = getVSize(14),
            .Content = "Показать предыдущие записи",
            .Style = CType(Application.Current.FindResource("Button_01"), Style),
            .Visibility = Visibility.Hidden}
        AddHandler myButtonMore.Click, AddressOf ButtonMore_Click
        myStackData.Children.Add(myButtonMore)

        ' Loading overlay. Because it is a child of the outer Grid and not of the stack, it covers
        ' the whole control.
        myTextLoad = New TextBlock With {
             .FontSize = 24,
             .Foreground = Brushes.LightGray,
             .Background = Brushes.Black,
             .FontFamily = New FontFamily("Times New Roman"),
             .TextAlignment = TextAlignment.Center,
             .TextWrapping = TextWrapping.Wrap,
             .FontWeight = FontWeights.Bold,
             .Text = "Загрузка..."}
        Children.Add(myTextLoad)

    End Sub

    ''' <summary>
    ''' Stores the link first, because Init_OneWay and the click handlers read meLink. The load then
    ''' runs off the UI thread, so the window stays responsive while pages download.
    ''' </summary>
    Sub Init(ByVal Link As String)
        meLink = Link
        ThreadPool.QueueUserWorkItem(Sub() Init_OneWay())
    End Sub

    ''' <summary>
    ''' Runs on a pool thread, so every control is touched inside Dispatcher.Invoke. Invoke is
    ''' synchronous, so a value assigned inside it, such as intComStart or myComment, is ready when
    ''' the call returns. A full load fetches the "-1" page, reads the page count from it and then
    ''' fetches the page with that number. A "more" load skips straight to fetching page
    ''' meCountPages.
    ''' </summary>
    Sub Init_OneWay()
        Dim intComStart As Integer
        Dim strComCount As String = ""
        Try
            If Not meUpdateNow Then
                Dispatcher.Invoke(Sub()
                                      ' On a full reload this removes Count - 5 children starting
                                      ' at index 4. With only the five fixed children present that
                                      ' count is zero, so the first load removes nothing.
                                      myStackData.Children.RemoveRange(4, (myStackData.Children.Count - 5))
                                  End Sub)

                'Получаем последнюю страницу
                mePageData = Get_Data(meLink & "-1")
                ' Get_Data returns an empty string on any failure, so a failed download collapses
                ' the whole control instead of showing an empty form.
                If Not HideOrContineEl(mePageData) Then
                    Dispatcher.Invoke(Sub() Visibility = Visibility.Collapsed)
                    Exit Sub
                End If

                ' Example: the text numPages">12 matches, the Replace leaves "12" and the Short
                ' becomes 12. If nothing matches, meCountPages keeps its earlier value, which is
                ' zero before any match. If other text lies between the marker and the digits, the
                ' conversion throws and the outer handler reports it.
                Dim strCountPages As New Regex("numPages.+?\d+?\b")
                If strCountPages.IsMatch(mePageData) Then
                    meCountPages = CType(strCountPages.Matches(mePageData)(0).Value.Replace("numPages"">", ""), Short)
                End If
            End If

            ' On a full load this is the page numbered by the count just read. On a "more" load it
            ' is the page that ButtonMore_Click has just counted down to.
            mePageData = Get_Data(meLink & "-" & meCountPages)
            If Not HideOrContineEl(mePageData) Then
                Dispatcher.Invoke(Sub() Visibility = Visibility.Collapsed)
                Exit Sub
            Else
                ' Count - 1 is the index of the "more" button, so new posts land just above it and
                ' after anything already shown.
                Dispatcher.Invoke(Sub() intComStart = myStackData.Children.Count - 1)
                strComCount = ""
                ' "(.|\s)" is used because "." alone does not cross line breaks. The lazy "+?"
                ' stops at the first "</td>" after the message marker, so each match covers one
                ' post and not the whole page.
                Dim matchComments As New Regex("postTdTop(.|\s)+?posttdMessage(.|\s)+?</td>")
                If matchComments.IsMatch(mePageData) Then
                    For Each strData As Match In matchComments.Matches(mePageData)
                        Dim myComment As Grid
                        Dim myAvatar As Image
                        Dim myStack As StackPanel
                        Dim myText As TextBlock

                        'Получаем логин пишущего
                        Dim userNic As String
                        ' The lazy part grows until a ">" is followed by a word character. For
                        ' example, postUser"><a>abc gives "abc" once everything up to the last ">"
                        ' is removed.
                        Dim matchUserNic As New Regex("postUser.+?>\w+")
                        If matchUserNic.IsMatch(strData.Value) Then
                            userNic = matchUserNic.Matches(strData.Value)(0).Value.Remove(0, matchUserNic.Matches(strData.Value)(0).Value.LastIndexOf(">") + 1)
                        Else
                            userNic = "?????"
                        End If

                        'Получаем доту отправки
                        Dim matchDate As New Regex("postTdTop"">.+?>\d+")
                        Dim strDate As String
                        If matchDate.IsMatch(strData.Value) Then
                            strDate = matchDate.Matches(strData.Value)(0).Value.Remove(0, matchDate.Matches(strData.Value)(0).Value.IndexOf(">") + 1)
                            Dim strNum As String = strDate.Remove(0, strDate.LastIndexOf(">") + 1)
                            If Not meUpdateNow Then
                                ' Overwritten for each post, so the counter ends up showing the
                                ' number taken from the last post on the page. It is skipped on
                                ' "more" loads so the total stays as it was.
                                strComCount = strNum
                            End If
                            strDate = strDate.Remove(strDate.IndexOf("<")) & strNum
                        Else
                            strDate = "-----"
                        End If

                        'Получаем данные пишущего
                        Dim userDet As String
                        Dim matchUserDet As New Regex("postUserGroup"">Группа: \w+")
                        If matchUserDet.IsMatch(strData.Value) Then
                            userDet = matchUserDet.Matches(strData.Value)(0).Value
                            ' Keeps the text after the first ">", so the "Группа: ..." label with
                            ' its value is shown as-is.
                            userDet = userDet.Remove(0, userDet.IndexOf(">") + 1)
                        Else
                            userDet = "-----"
                        End If

                        'Получаем аватар
                        Dim userAvatar As String
                        Dim matchUserAvat As New Regex("userAvatar.+?src="".+?""")
                        If matchUserAvat.IsMatch(strData.Value) Then
                            userAvatar = matchUserAvat.Matches(strData.Value)(0).Value
                            ' The split is on the double-quote character, and the value needed is
                            ' the second-to-last piece. For example, userAvatar"><img
                            ' src="a/b.png" splits into userAvatar, ><img src=, a/b.png and an
                            ' empty string, which gives a/b.png.
                            Dim strLink As String() = userAvatar.Split(Chr(34))
                            userAvatar = strLink(strLink.Length - 2)
                        Else
                            userAvatar = ""
                        End If

                        'Получаем текст сообщения
                        Dim ComMess As String
                        Dim ComMessRegex = New Regex("posttdMessage(.|\s)+?</td>")

                        If ComMessRegex.IsMatch(strData.Value) Then
                            ComMess = ComMessRegex.Matches(strData.Value)(0).Value
                            ' Drops everything up to the end of the message cell's opening tag,
                            ' leaving only the cell content and its closing "</td>".
                            ComMess = ComMess.Remove(0, ComMess.IndexOf(">") + 1)
                            ' Line breaks are converted before all tags are stripped; in the
                            ' reverse order they would be lost. "<br[^>]*>" stays within one
                            ' tag, so a bare "<br>" also becomes a break.
                            ComMess = Regex.Replace(ComMess, "<br[^>]*>", vbCrLf)
                            ' Removes every remaining tag, including ones that span lines, so only
                            ' plain text reaches the TextBlock.
                            ComMess = Regex.Replace(ComMess, "<(.|\s)+?>", "")
                            ComMess = ComMess.Trim
                        Else
                            ComMess = "Ошибка получения сообщения..."
                        End If

                        'Создаем аватарку
                        myComment = Nothing
                        Dispatcher.Invoke(Sub()
                                              ' Each post is a two-column grid: a fixed 40-unit
                                              ' avatar column and the text stack filling the rest.
                                              myComment = New Grid With {.Margin = New Thickness(25, 0, 25, 0)}
                                              myComment.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(40)})
                                              myComment.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
                                              ' Every post goes in at the same index, which pushes
                                              ' the posts added earlier on this page down. Posts A
                                              ' then B therefore end up as B, separator, A,
                                              ' separator, so each page is shown in reverse of its
                                              ' HTML order.
                                              myStackData.Children.Insert(intComStart, myComment)
                                          End Sub)
                        myAvatar = Nothing
                        If String.IsNullOrEmpty(userAvatar) Then
                            Dispatcher.Invoke(Sub()
                                                  ' Pack URI to an image resource in the TalmeLin
                                                  ' assembly.
                                                  myAvatar = New Image With {.Height = getVSize(40), .Width = 40, .Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Design/NoAvatar.png", UriKind.Relative))}
                                              End Sub)
                        Else
                            Dispatcher.Invoke(Sub()
                                                  ' A relative src is resolved against the thread
                                                  ' link; an absolute one is used as it is.
                                                  myAvatar = New Image With {.Height = getVSize(40), .Width = 40, .Source = New BitmapImage(New Uri(New Uri(meLink), userAvatar))}
                                              End Sub)
                        End If
                        ' Runs only after one of the two branches above has created myAvatar.
                        Dispatcher.Invoke(Sub()
                                              myComment.Children.Add(myAvatar)
                                          End Sub)

                        'Создаем весь остальной текст
                        myStack = Nothing
                        Dispatcher.Invoke(Sub()
                                              myStack = New StackPanel With {.Margin = New Thickness(10, 0, 0, 0)}
                                              Grid.SetColumn(myStack, 1)
                                              myComment.Children.Add(myStack)
                                          End Sub)

                        'Ник пользователя
                        myText = Nothing
                        ' Each control is created and added in separate Invoke calls. This works
                        ' because Invoke waits, so myText is set before the Add runs.
                        Dispatcher.Invoke(Sub()
                                              myText = New TextBlock With {
                                                  .HorizontalAlignment = HorizontalAlignment.Left,
                                                  .FontSize = getVSize(14),
                                                  .Foreground = New SolidColorBrush(Color.FromRgb(170, 255, 170)),
                                                  .FontFamily = New FontFamily("Times New Roman"),
                                                  .TextWrapping = TextWrapping.Wrap,
                                                  .FontWeight = FontWeights.Bold,
                                                  .Text = userNic & " пишет:"}
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              myStack.Children.Add(myText)
                                          End Sub)

                        'Детали пользователя
                        Dispatcher.Invoke(Sub()
                                              myText = New TextBlock With {
                                                  .HorizontalAlignment = HorizontalAlignment.Left,
                                                  .FontSize = 12,
                                                  .Foreground = New SolidColorBrush(Color.FromRgb(183, 183, 183)),
                                                  .FontFamily = New FontFamily("Times New Roman"),
                                                  .TextWrapping = TextWrapping.Wrap,
                                                  .Text = userDet}
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              myStack.Children.Add(myText)
                                          End Sub)

                        'Текст комента
                        Dispatcher.Invoke(Sub()
                                              myText = New TextBlock With {
                                                  .TextAlignment = TextAlignment.Left,
                                                  .FontSize = getVSize(14),
                                                  .Foreground = Brushes.WhiteSmoke,
                                                  .FontFamily = New FontFamily("Times New Roman"),
                                                  .TextWrapping = TextWrapping.Wrap,
                                                  .Margin = New Thickness(20, 0, 20, 0),
                                                  .Text = ComMess}
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              myStack.Children.Add(myText)
                                          End Sub)

                        'Дата отправки комментария
                        Dispatcher.Invoke(Sub()
                                              myText = New TextBlock With {
                                                  .HorizontalAlignment = HorizontalAlignment.Right,
                                                  .FontSize = 12,
                                                  .Foreground = Brushes.PowderBlue,
                                                  .Margin = New Thickness(0, 3, 0, 0),
                                                  .FontFamily = New FontFamily("Times New Roman"),
                                                  .TextWrapping = TextWrapping.Wrap,
                                                  .FontWeight = FontWeights.Bold,
                                                  .Text = strDate}
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              myStack.Children.Add(myText)
                                          End Sub)

                        ' The separator goes directly after the post just inserted at intComStart,
                        ' so each post keeps its own divider below it.
                        Dispatcher.Invoke(Sub() myStackData.Children.Insert(intComStart + 1, New Separator With {.Margin = New Thickness(20, 3, 20, 3), .Foreground = Brushes.LightGray}))
                    Next
                End If

                ' The "more" button stays visible only while a lower-numbered page remains. For
                ' example, with three pages the loads go 3, 2, 1, and the button hides once page 1
                ' is shown.
                If meCountPages > 1 Then
                    Dispatcher.Invoke(Sub() myButtonMore.Visibility = Visibility.Visible)
                Else
                    Dispatcher.Invoke(Sub() myButtonMore.Visibility = Visibility.Hidden)
                End If

                If Not meUpdateNow Then
                    Dispatcher.Invoke(Sub() myComCount.Text = "Комментариев - " & strComCount & ":")
                End If

                ' Reset here so the next load, such as the reload after sending, is a full one
                ' unless "more" sets it again.
                meUpdateNow = False
                Dispatcher.Invoke(Sub()
                                      ' Only the first completed load has anything to hide. Later
                                      ' loads find the overlay already collapsed.
                                      If myTextLoad.IsVisible Then myTextLoad.Visibility = Visibility.Collapsed
                                  End Sub)
            End If

            ' The captcha image address is read from whichever page was loaded last, after each
            ' load that got this far. It is split on double quotes in the same way as the avatar
            ' source.
            Dim strCaptchaLink As New Regex("random\(\);"" src="".+?""")
            If strCaptchaLink.IsMatch(mePageData) Then
                Dim arrLink As String() = strCaptchaLink.Matches(mePageData)(0).Value.Split(Chr(34))
                ' An image that fails to build leaves the previous captcha in place without
                ' stopping the rest of the load.
                Try
                    Dispatcher.Invoke(Sub() myCaptchaImage.Source = New BitmapImage(New Uri(arrLink(arrLink.Length - 2))))
                Catch ex As Exception

                End Try
            End If
        Catch exc As Exception
            ' Any exception in parsing, conversion or the dispatcher calls ends up here. It is
            ' logged and then shown to the user on the UI thread.
            Console.WriteConsole("Ошибка 20: Загрузка комментариев не удалась. Причина - " & exc.Message, 1, 0)
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Ошибка 20: Загрузка комментариев не удалась. Причина - " & exc.Message, "Ошибка FS Visio", 1, 0, "", 0)
                              End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' Sends QueryString as a UTF-8 form body and returns the response text. Any exception, whether
    ''' in connecting, writing or reading, gives an empty string, which the caller treats as a
    ''' failed send.
    ''' </summary>
    Private Function Post_Data(link As String, QueryString As String) As String
        Try
            Dim request As HttpWebRequest = WebRequest.Create(link)
            request.Method = "POST"
            ' The Referer is set to the same address that is being posted to.
            request.Referer = link
            request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; rv:15.0) Gecko/20100101 Firefox/15.0.1"
            request.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
            request.Headers.Add("Accept-Language", "ru-ru,ru;q=0.8,en-us;q=0.5,en;q=0.3")
            request.ContentType = "application/x-www-form-urlencoded"
            Dim postBytes() As Byte = Text.Encoding.UTF8.GetBytes(QueryString)
            ' ContentLength must be set from the encoded byte count before the request stream is
            ' opened. It cannot come from the string length, because non-ASCII characters take
            ' more than one byte.
            request.ContentLength = postBytes.Length
            Using requestStream As IO.Stream = request.GetRequestStream
                requestStream.Write(postBytes, 0, postBytes.Length)
            End Using

            Using response As HttpWebResponse = request.GetResponse
                Using responseStream As New IO.StreamReader(response.GetResponseStream, Text.Encoding.UTF8)
                    Return responseStream.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Downloads a page as UTF-8 text and returns an empty string on any failure. It also keeps the
    ''' cookie chain: the stored cookie is sent and then replaced by whatever the response sets.
    ''' </summary>
    Private Function Get_Data(link As String) As String
        Try
            Dim request As HttpWebRequest = WebRequest.Create(link)
            request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; rv:15.0) Gecko/20100101 Firefox/15.0.1"
            request.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
            request.Headers.Add("Accept-Language", "ru-ru,ru;q=0.8,en-us;q=0.5,en;q=0.3")
            request.ContentType = "application/x-www-form-urlencoded"
            If Not String.IsNullOrEmpty(meCookies) Then
                request.Headers.Add(HttpRequestHeader.Cookie, meCookies)
            End If

            Using response As HttpWebResponse = request.GetResponse
                Using responseStream As New IO.StreamReader(response.GetResponseStream, Text.Encoding.UTF8)
                    ' Cleared on every successful response, so a reply without Set-Cookie leaves
                    ' no cookie for the next request.
                    meCookies = ""
                    If Not String.IsNullOrEmpty(response.Headers("Set-Cookie")) Then
                        meCookies = response.Headers("Set-Cookie")
                    End If

                    Return responseStream.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds the form body for a post from the hidden field values in mePageData, not from the
    ''' pageData argument. Each field is found by name, and its HTML attribute text is turned into
    ''' key=value. For example, jkd498" value="123 becomes jkd498=123. It returns False at the first
    ''' field that is missing, leaving QueryString only partly built.
    ''' </summary>
    Private Function IdentifyPage(pageData As String, ByRef QueryString As String) As Boolean
        Dim search As New Regex("jkd498.+?\d+?\b")
        If search.IsMatch(mePageData) Then
            QueryString = search.Matches(mePageData)(0).Value.Replace(Chr(34) & " value=" & Chr(34), "=")
        Else
            Return False
        End If
        search = New Regex("jkd428.+?\d+?\b")
        If search.IsMatch(mePageData) Then
            QueryString &= "&" & search.Matches(mePageData)(0).Value.Replace(Chr(34) & " value=" & Chr(34), "=")
        Else
            Return False
        End If
        ' Values typed by the user are percent-escaped, so characters such as "&" or "=" cannot
        ' break the body into extra fields.
        QueryString &= "&user=" & Uri.EscapeDataString(myUser.Text)
        QueryString &= "&message=" & Uri.EscapeDataString(myMessage.Text)
        QueryString &= "&code=" & Uri.EscapeDataString(myCaptcha.Text)
        search = New Regex("seckey.+?\d+?\b")
        If search.IsMatch(mePageData) Then
            QueryString &= "&" & search.Matches(mePageData)(0).Value.Replace(Chr(34) & " value=" & Chr(34), "=")
        Else
            Return False
        End If
        search = New Regex("ssid.+?\d+?\b")
        If search.IsMatch(mePageData) Then
            QueryString &= "&" & search.Matches(mePageData)(0).Value.Replace(Chr(34) & " value=" & Chr(34), "=")
        Else
            Return False
        End If
        search = New Regex("fid.+?\d+?\b")
        If search.IsMatch(mePageData) Then
            QueryString &= "&" & search.Matches(mePageData)(0).Value.Replace(Chr(34) & " value=" & Chr(34), "=")
        Else
            Return False
        End If
        search = New Regex("tid.+?\d+?\b")
        If search.IsMatch(mePageData) Then
            QueryString &= "&" & search.Matches(mePageData)(0).Value.Replace(Chr(34) & " value=" & Chr(34), "=")
        Else
            Return False
        End If
        ' Fixed trailing fields that are appended to every post request.
        QueryString &= "&p=0&a=7"

        Return True
    End Function

    ''' <summary>
    ''' Returns True only for non-empty page text. Because both fetch methods turn errors into an
    ''' empty string, this acts as the success check for a download.
    ''' </summary>
    Private Function HideOrContineEl(DataPage As String) As Boolean
        If String.IsNullOrEmpty(DataPage) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A name is required before anything is sent. After a send attempt, or when the form values
    ''' cannot be found, the comments are always reloaded, which also fetches a fresh page and
    ''' captcha.
    ''' </summary>
    Private Sub ButtonSend_Click(sender As Object, e As RoutedEventArgs)
        Dim QueryString As String = ""
        If String.IsNullOrEmpty(myUser.Text) Then
            GlobalMessageEl.ShowMessage("Укажите имя отправителя!", "Информация FS Visio", 2, 0, "", 0)
            myUser.Focus()
            Exit Sub
        End If
        ' If IdentifyPage returns False, nothing is posted and no message is shown; only the
        ' reload below runs.
        If IdentifyPage(mePageData, QueryString) Then
            ' An empty reply means the post failed; the user is told and the typed text stays.
            If String.IsNullOrEmpty(Post_Data(ServerFS & "forum/", QueryString)) Then
                GlobalMessageEl.ShowMessage("Комментарий не отправлен. Попробуйте ещё раз.", "Ошибка FS Visio", 1, 0, "", 0)
            End If
        End If
        ' The reload is a full one unless a "more" load is still running, because meUpdateNow is
        ' cleared only when that load ends.
        Init(meLink)
    End Sub
    ''' <summary>
    ''' Opens the thread link with the system shell. A missing handler or a bad link is reported
    ''' instead of being thrown.
    ''' </summary>
    Private Sub ButtonGoTo_Click(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(meLink) Then
            Try
                Process.Start(meLink)
            Catch ex As Exception
                GlobalMessageEl.ShowMessage("Ошибка 12: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Counts down to the next lower page and marks the load as a partial one, so Init_OneWay adds
    ''' that page's posts below the ones already shown instead of clearing the list.
    ''' </summary>
    Private Sub ButtonMore_Click(sender As Object, e As RoutedEventArgs)
        meCountPages -= 1
        meUpdateNow = True
        Init(meLink)
    End Sub

End Class
