' Runs a chat panel for one conversation partner. Init names the partner, GetMessages pulls the
' dialog history from the server on a thread-pool worker, and SendNewMessage and
' OnChatMessageReceived each append one message as it is sent or arrives. Network calls run off
' the UI thread, and every control change goes back through Dispatcher.Invoke. Because those calls
' wait for the UI thread, a message built in one Invoke can be added and shown in the next.
' GlobalIDToChatting, set in Init and cleared in OnDispose, decides which incoming messages belong
' here, and CountMessage holds the dialog total shown in SubTitle. The constructor subscribes to
' client and main-window events that all lead to OnDispose, which unsubscribes them and removes
' the panel.
Imports System.Windows.Controls.Primitives
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Ab_MessagesSend
    ''' <summary>
    ''' Partner ID, sent as the dialog partner in GetMessages and as the recipient in
    ''' SendNewMessage.
    ''' </summary>
    Public ID As String
    Public Nick As String
    ''' <summary>
    ''' Dialog total shown in SubTitle. It is taken from the server's total when GetMessages
    ''' receives one, then raised by one for each sent message and for each received message that is
    ''' marked read. Worker threads change it, hence Interlocked for the increments.
    ''' </summary>
    Public CountMessage As Integer = 0
    Sub New()
        InitializeComponent()

        ' Font sizes and button size from the XAML are rescaled through getVSize, the same helper
        ' used for the 140 margins of message bubbles.
        tb1.FontSize = getVSize(tb1.FontSize)
        SubTitle.FontSize = getVSize(SubTitle.FontSize)
        WaitBlock.FontSize = getVSize(WaitBlock.FontSize)
        BSendMessage.Width = getVSize(BSendMessage.Width)
        BSendMessage.Height = getVSize(BSendMessage.Height)

        ' A single Close action; its click passes Nothing because OnDispose ignores its argument.
        ActionPanel.initActions({"Close"}, True)
        AddHandler ActionPanel("Close").Click, Sub() OnDispose(Nothing)

        ' Client disposal, logout, an options menu change or a subsection check all close the
        ' panel. OnDispose removes exactly these subscriptions plus the chat one, so any
        ' subscription added here must also be removed there.
        AddHandler UserClient.Disposed, AddressOf OnDispose
        AddHandler GlobalMainWindow.UPanel.FSLogOut, AddressOf OnDispose
        AddHandler GlobalMainWindow.FSOptionMenuChanged, AddressOf OnDispose
        AddHandler GlobalMainWindow.PROptionSelectGrid.OptionPodrazdelChecked, AddressOf OnDispose
        ' Incoming chat messages are filtered by GlobalIDToChatting, so Init should run before any
        ' arrive.
        AddHandler UserClient.ChatMessageReceived, AddressOf OnChatMessageReceived
    End Sub
    ''' <summary>
    ''' Sets the shared GlobalIDToChatting and the partner fields. The title is set through the
    ''' dispatcher, so Init can be called from a worker thread. When in_usersidshow is 1, the title
    ''' also shows the partner ID in brackets.
    ''' </summary>
    Public Sub Init(ChatToID As String, ChatToNick As String)
        GlobalIDToChatting = ChatToID
        ID = ChatToID
        Nick = ChatToNick
        If Parameters("in_usersidshow").Value = 1 Then
            Dispatcher.Invoke(Sub() tb1.Text = "Переписка с [" & ChatToID & "]: " & ChatToNick)
        Else
            Dispatcher.Invoke(Sub() tb1.Text = "Переписка с " & ChatToNick)
        End If
    End Sub
    ''' <summary>
    ''' LastData is sent as text under the last-date key. When GetAllCount is True, an empty total
    ''' key goes into the request, and a total in the reply then sets CountMessage. Every path
    ''' removes the DMessages status line before the worker ends.
    ''' </summary>
    Sub GetMessages(LastData As Double, Optional GetAllCount As Boolean = False)
        'Начало функции
        Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("DMessages", "Загрузка...", 20, 235, 255, 240))
        'Подключение сокета не требуется
        'Функция самой загрузки
        ThreadPool.QueueUserWorkItem(
        Sub()
            ' Without authorization, the content gives way to WaitBlock's notice and no request is
            ' sent.
            If Not UserClient.AutorizationStatus Then
                'Скрываем пустое сообщение о закрытом диалоге
                Dispatcher.Invoke(Sub()
                                      A_ShowAfterHideUI(ContentPanel, WaitBlock, 0.3, 0.5)
                                      WaitBlock.Text = "Для просмотра сообщений необходимо соединение с сервером и авторизация!"
                                      GlobalDownMessageEl.RemoveMessage("DMessages")
                                  End Sub)
                Exit Sub
            End If
            'Запрос данных
            Dim Query As New LoadUpdTCP
            Query.DataQuery.TryAdd("Дата последнего", LastData.ToString)
            Query.DataQuery.TryAdd("Собеседник", ID)
            Query.DataQuery.TryAdd("Поиск", "")
            If GetAllCount Then Query.DataQuery.TryAdd("Всего", "")
            ' On failure, the server's error text goes to WaitBlock if it is still visible,
            ' otherwise to SubTitle.
            If Not Query.SendQuery("getDlgMessages") Then
                If Dispatcher.Invoke(Of Boolean)(Function() WaitBlock.IsVisible) Then
                    Dispatcher.Invoke(Sub() WaitBlock.Text = "Ошибка получения сообщений: " & Query.InDataHash("Ошибка"))
                    Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("DMessages"))
                Else
                    Dispatcher.Invoke(Sub() SubTitle.Text = "Ошибка получения сообщений: " & Query.InDataHash("Ошибка"))
                    Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("DMessages"))
                End If
                Exit Sub
            End If
            Dispatcher.Invoke(Sub() A_HideUI(WaitBlock, 0.3, Visibility.Hidden, -1)) 'Скрываем блок ожидания
            If Query.InDataHash.ContainsKey("Данные") = False Then 'Сообщений нет
                Dispatcher.Invoke(Sub() SubTitle.Text = "Сообщений в диалоге - 0") 'Обновляем количество сообщений
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("DMessages"))
            Else
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("DMessages", "Отображение сообщений..", 20, 235, 255, 240))
                ' When the reply carries no total, CountMessage and SubTitle keep their earlier
                ' values.
                If Query.InDataHash.ContainsKey("Всего") Then
                    Dispatcher.Invoke(Sub() SubTitle.Text = "Сообщений в диалоге - " & Query.InDataHash("Всего")) 'Обновляем количество сообщений
                    CountMessage = Query.InDataHash("Всего")
                End If
                ' The read count in the reply is subtracted from the new-messages counter, e.g. 5
                ' new with 3 read here leaves 2.
                Dispatcher.Invoke(Sub()
                                      Dim new_CountP As El_ImageStat = GlobalStatusPanelEl.StatusNewMsg
                                      new_CountP.Count -= CInt(Query.InDataHash("Прочитано"))
                                  End Sub) 'Обновляем счетчик новых сообщений на былом диалоге

                ' getBlockFromMessages splits the data block at ChrW(3) into one dictionary per
                ' message, and the messages are added in the order returned.
                For Each InMessage As ConcurrentDictionary(Of String, String) In getBlockFromMessages(Query.InDataHash("Данные"), ChrW(3))
                    'Создаем сообщение
                    Dim NewMessage As Ab_Message = Nothing
                    Dispatcher.Invoke(Sub()
                                          NewMessage = New Ab_Message
                                          NewMessage.Opacity = 0
                                          'Расставляем сообщение
                                          If CInt(InMessage("Отправитель")) = UserClient.myID Then 'Отправлено мной - вправо
                                              NewMessage.Margin = New Thickness(getVSize(140), 3, 0, 3)
                                              NewMessage.HorizontalAlignment = HorizontalAlignment.Right
                                          Else
                                              NewMessage.Margin = New Thickness(0, 3, getVSize(140), 3)
                                              NewMessage.HorizontalAlignment = HorizontalAlignment.Left
                                              NewMessage.isMineMessage = False
                                          End If
                                          NewMessage.Init(InMessage)

                                      End Sub)
                    ' Each Invoke waits for the UI thread, so NewMessage is already built here. It
                    ' starts fully transparent and is then handed to A_ShowUI and scrolled into
                    ' view.
                    Dispatcher.Invoke(Sub() ContentPanel.Children.Add(NewMessage))
                    Dispatcher.Invoke(Sub() A_ShowUI(NewMessage, 0.5, -1))
                    Dispatcher.Invoke(Sub() NewMessage.BringIntoView())
                    ' The 20 ms pause spaces the messages out so they appear one after another; 50
                    ' messages take at least one second.
                    Thread.Sleep(20)
                Next
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("DMessages"))
            End If
        End Sub)
    End Sub
    ''' <summary>
    ''' Returns at once and handles the message on a pool thread, so the read-status request does
    ''' not hold up the thread raising the event.
    ''' </summary>
    Private Sub OnChatMessageReceived(sender As ClientVisio, DataMessage As ConcurrentDictionary(Of String, String))
        ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                ' Only messages from the current partner are shown, always on the left. A missing
                ' key or any other exception ends in the catch below with error 32.
                If DataMessage("Отправитель") = GlobalIDToChatting Then
                    Dim NewMessage As Ab_Message = Nothing
                    Dispatcher.Invoke(Sub()
                                          NewMessage = New Ab_Message
                                          NewMessage.Opacity = 0
                                          'Расставляем сообщение
                                          NewMessage.Margin = New Thickness(0, 3, getVSize(140), 3)
                                          NewMessage.HorizontalAlignment = HorizontalAlignment.Left
                                          NewMessage.isMineMessage = False
                                          NewMessage.Init(DataMessage)
                                      End Sub)
                    Dispatcher.Invoke(Sub() ContentPanel.Children.Add(NewMessage))
                    Dispatcher.Invoke(Sub() A_ShowUI(NewMessage, 0.5, -1))
                    Dispatcher.Invoke(Sub() NewMessage.BringIntoView())

                    ' Once shown, the message is reported as read by its code; the dialog total
                    ' grows by one only when that request succeeds.
                    Dim LoadTCP As New LoadUpdTCP
                    LoadTCP.DataQuery.TryAdd("Код", DataMessage("Код"))
                    If Not LoadTCP.SendQuery("setMessageRead") Then
                        ' Same placement rule for errors as in GetMessages: WaitBlock if visible,
                        ' otherwise SubTitle.
                        If Dispatcher.Invoke(Of Boolean)(Function() WaitBlock.IsVisible) Then
                            Dispatcher.Invoke(Sub() WaitBlock.Text = "Ошибка изменения статуса о чтении: " & LoadTCP.InDataHash("Ошибка") & ", возможны ошибки в работе статусной панели")
                        Else
                            Dispatcher.Invoke(Sub() SubTitle.Text = "Ошибка изменения статуса о чтении: " & LoadTCP.InDataHash("Ошибка") & ", возможны ошибки в работе статусной панели")
                        End If
                    Else
                        Interlocked.Increment(CountMessage)
                        Dispatcher.Invoke(Sub() SubTitle.Text = "Сообщений в диалоге - " & CountMessage)
                    End If
                End If
            Catch ex As Exception
                Console.WriteConsole("Ошибка 32: Принять новое сообщение не удалось. Причина - " & ex.Message, 1, 0)
                Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 32: Принять новое сообщение не удалось.", "Ошибка FS Visio", 1, 0, "", 0))
            End Try
        End Sub)
    End Sub
    Private Sub EditBox_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BoxMessage.GotFocus
        ' Clears the placeholder on focus and switches the text to black; text the user typed is
        ' left alone.
        If BoxMessage.Text = "Ввeдите соoбщениe" Then
            BoxMessage.Text = ""
            BoxMessage.Foreground = Brushes.Black
        End If
    End Sub
    Private Sub EditBox_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BoxMessage.LostFocus
        ' Restores the gray placeholder only when the box is empty.
        If Len(BoxMessage.Text) = 0 Then
            BoxMessage.Text = "Ввeдите соoбщениe"
            BoxMessage.Foreground = Brushes.Gray
        End If
    End Sub
    Private Sub BSendMessage_Click(sender As Object, e As RoutedEventArgs) Handles BSendMessage.Click
        ' Both empty text and the placeholder text set on LostFocus are refused.
        If Not String.IsNullOrEmpty(BoxMessage.Text) And BoxMessage.Text <> "Ввeдите соoбщениe" Then SendNewMessage()
    End Sub
    Private Sub BoxMessage_KeyDown(sender As Object, e As KeyEventArgs) Handles BoxMessage.KeyDown
        ' Only Return sends, with the same checks as the button.
        If e.Key = Key.Return Then If Not String.IsNullOrEmpty(BoxMessage.Text) And BoxMessage.Text <> "Ввeдите соoбщениe" Then SendNewMessage()
    End Sub
    ''' <summary>
    ''' The input box and button stay disabled for the whole round trip so a second send cannot
    ''' start. Every exit path enables them again, and the box is cleared only after a successful
    ''' send.
    ''' </summary>
    Private Sub SendNewMessage()
        BoxMessage.IsEnabled = False
        BSendMessage.IsEnabled = False
        GlobalDownMessageEl.SetMessage("DSendMsg", "Отправка сообщения...", 20, 235, 255, 240)
        ThreadPool.QueueUserWorkItem(
            Sub()
                If Not UserClient.AutorizationStatus Then
                    Dispatcher.Invoke(Sub()
                                          A_ShowAfterHideUI(ContentPanel, WaitBlock, 0.3, 0.5)
                                          WaitBlock.Text = "Для отправки сообщений необходимо соединение с сервером и авторизация!"
                                          GlobalDownMessageEl.RemoveMessage("DSendMsg")
                                          BoxMessage.IsEnabled = True
                                          BSendMessage.IsEnabled = True
                                      End Sub)
                    Exit Sub
                End If
                'Подготовка запроса
                Dim Query As New LoadUpdTCP
                ' The text is read on the UI thread because the worker thread may not touch the
                ' control.
                Dispatcher.Invoke(Sub() Query.DataQuery.TryAdd("Сообщение", BoxMessage.Text))
                Query.DataQuery.TryAdd("Получатель", ID)
                ' On failure the box keeps its text, so the user can try again.
                If Not Query.SendQuery("setNewMessage") Then
                    If Dispatcher.Invoke(Of Boolean)(Function() WaitBlock.IsVisible) Then
                        Dispatcher.Invoke(Sub() WaitBlock.Text = "Ошибка отправки сообщения: " & Query.InDataHash("Ошибка"))
                        Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("DSendMsg"))
                    Else
                        Dispatcher.Invoke(Sub() SubTitle.Text = "Ошибка отправки сообщения: " & Query.InDataHash("Ошибка"))
                        Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("DSendMsg"))
                    End If
                    Dispatcher.Invoke(Sub()
                                          BoxMessage.IsEnabled = True
                                          BSendMessage.IsEnabled = True
                                      End Sub)
                    Exit Sub
                End If
                'Отправка удалась! Актуализируем диалоговое окно и количество сообщений
                Interlocked.Increment(CountMessage)
                ' The count rises before the bubble is built, matching the server's acceptance of
                ' the message.
                Dispatcher.Invoke(Sub() SubTitle.Text = "Сообщений в диалоге - " & CountMessage) 'Изменяем количество сообщений
                Dim new_Message As Ab_Message = Nothing
                'Начинаем добавления нового сообщения
                Dispatcher.Invoke(Sub()
                                      new_Message = New Ab_Message
                                      new_Message.Opacity = 0
                                      ' This is the same right-side layout that GetMessages gives
                                      ' the user's own messages.
                                      new_Message.Margin = New Thickness(getVSize(140), 3, 0, 3)
                                      new_Message.HorizontalAlignment = HorizontalAlignment.Right
                                      ' The box is still disabled at this point, so this is the
                                      ' text that was sent.
                                      Query.InDataHash.TryAdd("Сообщение", BoxMessage.Text) 'Добавляем в хэш сообщение, поскольку его нет в запросе
                                      new_Message.Init(Query.InDataHash)
                                  End Sub)
                Dispatcher.Invoke(Sub() ContentPanel.Children.Add(new_Message))
                Dispatcher.Invoke(Sub() A_ShowUI(new_Message, 0.5, -1))
                Dispatcher.Invoke(Sub() new_Message.BringIntoView())

                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("DSendMsg"))
                Dispatcher.Invoke(Sub()
                                      BoxMessage.IsEnabled = True
                                      BoxMessage.Text = ""
                                      BSendMessage.IsEnabled = True
                                  End Sub)
            End Sub
        )
    End Sub
    ''' <summary>
    ''' obj is ignored so one handler fits the Close button and all the closing events. The work runs
    ''' on the dispatcher because these events may come from other threads.
    ''' </summary>
    Public Sub OnDispose(obj)
        ' Runs synchronously on the UI thread; the removals mirror the constructor's subscriptions
        ' one for one.
        Dispatcher.Invoke(Sub()
                              RemoveHandler UserClient.Disposed, AddressOf OnDispose
                              RemoveHandler GlobalMainWindow.UPanel.FSLogOut, AddressOf OnDispose
                              RemoveHandler GlobalMainWindow.FSOptionMenuChanged, AddressOf OnDispose
                              RemoveHandler GlobalMainWindow.PROptionSelectGrid.OptionPodrazdelChecked, AddressOf OnDispose
                              RemoveHandler UserClient.ChatMessageReceived, AddressOf OnChatMessageReceived

                              ' Resets the shared partner ID set in Init, so no partner is
                              ' selected any longer.
                              GlobalIDToChatting = ""

                              GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
                              Dim OptionPath_Res As String = GlobalMainWindow.OptionTop_Path.Text
                              ' Drops the last " >>" segment from the path shown at the top, e.g.
                              ' "A >> B >> C" becomes "A >> B".
                              GlobalMainWindow.OptionTop_Path.Text = OptionPath_Res.Remove(OptionPath_Res.LastIndexOf(" >>"))
                          End Sub)


    End Sub
End Class
