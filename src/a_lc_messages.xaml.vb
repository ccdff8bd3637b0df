' Shows a paged list of the user's private dialogues inside the main window's option area. Init
' does its loading on a thread-pool thread: it checks authorization, sends "getDlgFromPage" for
' one page, updates the page selector and subtitle, then adds one Ab_Dialogue per data block.
' Every UI change goes through the Dispatcher. A generation counter, raised by each Init, makes an
' older load stop adding items once a newer one starts. Clicking a dialogue opens an
' Ab_MessagesSend view on top and extends the path text, and choosing a page calls Init again.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input

Public Class A_LC_Messages
    ''' <summary>
    ''' Each load captures the value it raised this to and checks it before every add. Example:
    ''' Init(1) gets 1, then the user picks page 2 and Init(2) gets 2, so load 1 sees 2 ≠ 1 and
    ''' stops.
    ''' </summary>
    Private LoadGeneration As Integer = 0
    Public Sub New()
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        PageSelecter.Init(0, 0, False)
        ' The current size is passed to ModFS.getVSize and its result replaces it.
        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
        SubTitle.FontSize = ModFS.getVSize(SubTitle.FontSize)


        ActionPanel.initActions({"Exit"}, True)
        AddHandler ActionPanel("Exit").Click, Sub()
                                                  ModFS.GlobalMainWindow.SetVisibleAbout(False)
                                              End Sub
        ' Removes this page and cuts the last " >>" segment from the path text. Example: "A >> B"
        ' has LastIndexOf(" >>") = 1, and Remove(1) leaves "A".
        AddHandler ActionPanel("Close").Click, Sub()
                                                   ModFS.GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
                                                   Dim topPath = ModFS.GlobalMainWindow.OptionTop_Path.Text
                                                   ModFS.GlobalMainWindow.OptionTop_Path.Text = topPath.Remove(topPath.LastIndexOf(" >>"))
                                               End Sub

    End Sub
    ''' <summary>
    ''' Returns at once, because the query and item creation run on a pool thread; Page defaults to
    ''' 1.
    ''' </summary>
    Public Sub Init(Optional Page As Integer = 1)
        ' Every path below, except a load replaced by a newer one, removes the "Dialogue" message
        ' again, so set and remove must stay paired.
        Dim myGen As Integer = Interlocked.Increment(LoadGeneration)
        Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("Dialogue", "Загрузка...", 20, 235, 255, 240))
        ThreadPool.QueueUserWorkItem(Sub()
                                         ' Without authorization nothing is queried; the wait text
                                         ' replaces the content panel.
                                         If Not ModFS.UserClient.AutorizationStatus Then
                                             Dispatcher.Invoke(Sub()
                                                                   ModFS.A_ShowAfterHideUI(ContentPanel, WaitBlock, 0.3, 0.5)
                                                                   WaitBlock.Text = "Для просмотра личных сообщений необходимо соединение с сервером и авторизация!"
                                                                   ModFS.GlobalDownMessageEl.RemoveMessage("Dialogue")
                                                               End Sub)
                                             Exit Sub
                                         End If

                                         ' Old items are cleared before the query, so the panel
                                         ' stays empty on error.
                                         Dispatcher.Invoke(Sub() ContentPanel.Children.Clear())

                                         Dim tempClientTCP As New LoadUpdTCP

                                         ' The request carries the page number and an empty search
                                         ' value.
                                         tempClientTCP.DataQuery.TryAdd("Страница", Page.ToString())
                                         tempClientTCP.DataQuery.TryAdd("Поиск", "")
                                         If Not tempClientTCP.SendQuery("getDlgFromPage") Then
                                             ' IsVisible is read on the UI thread, since the
                                             ' worker may not touch elements. If the wait text is
                                             ' showing, the error goes there; otherwise it goes in
                                             ' the subtitle and the list area stays as it is.
                                             If Dispatcher.Invoke(Of Boolean)(Function() WaitBlock.IsVisible) Then
                                                 Dispatcher.Invoke(Sub() WaitBlock.Text = "Ошибка получения сообщений: " & tempClientTCP.InDataHash("Ошибка"))
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("Dialogue"))
                                             Else
                                                 Dispatcher.Invoke(Sub() SubTitle.Text = "Ошибка получения сообщений: " & tempClientTCP.InDataHash("Ошибка"))
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("Dialogue"))
                                             End If
                                         Else
                                             Dispatcher.Invoke(Sub()
                                                                   ModFS.A_ShowAfterHideUI(WaitBlock, ContentPanel, 0.3, 0.5)

                                                               End Sub)
                                             ' A reply without "Данные" is treated as no
                                             ' dialogues, and the subtitle is built from a count
                                             ' of 0.
                                             If tempClientTCP.InDataHash.ContainsKey("Данные") Then

                                                 Dispatcher.Invoke(Sub()
                                                                       ' Both branches take the total dialogue count from
                                                                       ' "Диалогов" and the page size from the
                                                                       ' "ab_dlglistcount" parameter. A visible selector is
                                                                       ' updated, while a hidden one is initialised.
                                                                       If PageSelecter.IsVisible Then
                                                                           PageSelecter.UpdateItem(CInt(tempClientTCP.InDataHash("Диалогов")), ModFS.Parameters("ab_dlglistcount").Value)
                                                                       Else
                                                                           PageSelecter.Init(CInt(tempClientTCP.InDataHash("Диалогов")), ModFS.Parameters("ab_dlglistcount").Value, False)
                                                                       End If
                                                                   End Sub)

                                                 Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("Dialogue", "Отображение диалогов..", 20, 235, 255, 240))

                                                 Dispatcher.Invoke(Sub()
                                                                       ' The subtitle uses the total message count
                                                                       ' "Сообщений", not the dialogue count.
                                                                       SubTitle.Text = SetDescrSubtitle(CInt(tempClientTCP.InDataHash("Сообщений")))
                                                                   End Sub)

                                                 ' The data is split into blocks at Chr(3), and each
                                                 ' block initialises one dialogue item.
                                                 For Each strDlg In ModUserClient.getBlockFromMessages(tempClientTCP.InDataHash("Данные"), Chr(3))
                                                     Dim DialogEl As Ab_Dialogue = Nothing

                                                     ' The element is built on the UI thread because WPF
                                                     ' elements belong to the thread that creates them.
                                                     ' The captured variable is filled inside the lambda.
                                                     Dispatcher.Invoke(Sub()
                                                                           DialogEl = New Ab_Dialogue() With {.Margin = New Thickness(0, 2, 0, 2)}
                                                                           DialogEl.init(strDlg)
                                                                       End Sub)
                                                     AddHandler DialogEl.MouseLeftButtonDown, AddressOf OnDialog_MouseLeftButtonDown
                                                     Dispatcher.Invoke(Sub()
                                                                           ' The generation is checked again on the UI thread
                                                                           ' right before adding, so a superseded load adds
                                                                           ' nothing further.
                                                                           If Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Add(DialogEl)
                                                                       End Sub)
                                                     ' The 100 ms pause makes items appear one after
                                                     ' another. For example, 20 dialogues take about two
                                                     ' seconds.
                                                     If Thread.VolatileRead(LoadGeneration) <> myGen Then Exit Sub
                                                     Thread.Sleep(100)
                                                 Next
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("Dialogue"))
                                             Else
                                                 Dispatcher.Invoke(Sub() SubTitle.Text = SetDescrSubtitle(0))
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("Dialogue"))
                                             End If

                                         End If
                                     End Sub)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread as a mouse event, using the clicked item's "Код" and "Ник" data.
    ''' </summary>
    Private Sub OnDialog_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("DMessages", "Загрузка...", 20, 235, 255, 240))
        ' This adds a segment in the same " >>" form that the Close handler trims.
        ModFS.GlobalMainWindow.OptionTop_Path.Text &= " >> Переписка с " & DirectCast(sender, Ab_Dialogue).myData("Ник")
        ' The view starts at opacity 0 and is then shown through ModFS.A_ShowUI.
        Dim ItemEl As New Ab_MessagesSend With {.Opacity = 0}

        ItemEl.Init(DirectCast(sender, Ab_Dialogue).myData("Код"), DirectCast(sender, Ab_Dialogue).myData("Ник"))
        ModFS.GlobalMainWindow.OptionRazdel_GridContent.Children.Add(ItemEl)
        ModFS.A_ShowUI(ItemEl, 0.5, -1)
        ' The current time is passed as an OLE Automation date value.
        ItemEl.GetMessages(DateTime.Now.ToOADate, True)

    End Sub

    Private Sub PageSelecter_PageCheck(Number As Integer) Handles PageSelecter.PageCheck
        ' Reloads for the chosen page; any load still running for the earlier page is stopped by
        ' the generation check.
        Init(Number)
    End Sub
    ''' <summary>
    ''' Cases are tested top-down and the first match wins, so each bound is exclusive. For example,
    ''' 299 gets "Всего…" and 300 gets "У вас…". 250000 counts down 50000, and 350000 shows 50000
    ''' past 300000. A negative count falls into the "&lt; 300" case.
    ''' </summary>
    Private Function SetDescrSubtitle(Count As Integer) As String
        Select Case Count
            Case = 0
                Return "Нет личных сообщений. Напишите первые своим друзьям ;)"
            Case < 300
                Return "Всего личных сообщений - " & Count
            Case < 1000
                Return "У вас " & Count & " личных сообщений!"
            Case < 5000
                Return "Еще больше личных сообщений! Всего - " & Count
            Case < 20000
                Return "Вы любите пообщаться! У вас уже " & Count & " личных сообщений!"
            Case < 35000
                Return "МНОГО личных сообщений - " & Count
            Case < 50000
                Return "Пора удалять лишние сообщения! Всего - " & Count
            Case < 70000
                Return "Добро пожаловать в лигу болтунов! Всего личных сообщений - " & Count & "!"
            Case < 100000
                Return "Серьезно?! Всего " & Count & " личных сообщений!"
            Case < 150000
                Return "Пора найти работу! Вы уже собрали " & Count & " личных сообщений!"
            Case < 200000
                Return "У админа заканчивается место ХРАНИТЬ ВАШИ ЛИЧНЫЕ СООБЩЕНИЯ, которых уже " & Count & "!"
            Case < 300000
                Return "Ты сможешь! Отсчет пошел... " & (300000 - Count) & "..."
            Case < 800000
                Return "Поздравляем! Вы собрали 300 000 сообщений! И еще немного... " & Count - 300000 & "..."
            Case Else
                Return "... " & Count
        End Select
    End Function
End Class
