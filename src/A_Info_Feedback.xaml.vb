' Lets the user send a message to the developer through the LoadUpdTCP query helper, and shows how
' many feedback messages have been sent. The constructor scales fonts, styles the two edit boxes
' and wires the exit and close actions. Init then runs LoadFeedbackData on a pool thread, which
' checks the connection and authorization, reveals the form and fetches the count.
' ButtonSave_Click validates the text and sends it on another pool thread, enforcing a 30-minute
' gap through the shared GlobalFeedbackLastTime. Each UI change made from those threads is
' marshalled through Dispatcher.Invoke, and AllFeedbackCount carries the loaded count over to the
' send path.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class A_Info_Feedback
    ''' <summary>
    ''' Count loaded from the server, or -1 after a failed load; the send path then shows "unknown"
    ''' instead of incrementing it.
    ''' </summary>
    Dim AllFeedbackCount As Integer = 0
    Dim StatusSend As Boolean = False 'true если отправка произведена успешно

    Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Each font size goes through getVSize and is written back, so the three text elements
        ' share one scaling.
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        ButtonSave.FontSize = getVSize(ButtonSave.FontSize)
        ' The form and the counter stay hidden until LoadFeedbackData has confirmed a connection
        ' and fades them in.
        GeneralPanel.Visibility = Visibility.Collapsed
        AllCount.Opacity = 0

        MessageData.Editor = True
        EmailData.Editor = True
        ' Background and border get the same dark colour, so the edit boxes show no visible frame.
        MessageData.EditBox.Background = New SolidColorBrush(Color.FromRgb(50, 50, 50))
        EmailData.EditBox.Background = New SolidColorBrush(Color.FromRgb(50, 50, 50))
        MessageData.EditBox.BorderBrush = New SolidColorBrush(Color.FromRgb(50, 50, 50))
        EmailData.EditBox.BorderBrush = New SolidColorBrush(Color.FromRgb(50, 50, 50))

        ActionPanel.initActions({"Exit"}, True)
        AddHandler ActionPanel("Exit").Click, Sub() GlobalMainWindow.SetVisibleAbout(False) 'Обработка нажатия кнопки выхода
        AddHandler ActionPanel("Close").Click, AddressOf ActionClose_Click  'Обработка нажатия кнопки закрытия раздела
    End Sub
    Public Sub Init() 'Инициализация и присвоение обработчиков
        ' LoadFeedbackData removes the "Feedback" status message on every exit path: no
        ' connection, success and exception.
        Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("Feedback", "Загрузка...", 20, 235, 255, 240))
        ' The server query runs on a pool thread so the panel is not blocked while it loads.
        ThreadPool.QueueUserWorkItem(AddressOf LoadFeedbackData)
    End Sub
    Private Sub ActionClose_Click()
        ' Removes the panel and drops the last breadcrumb segment, for example "Options >> Info >>
        ' Feedback" becomes "Options >> Info".
        GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
        Dim OptionTop_Path_Text = GlobalMainWindow.OptionTop_Path.Text
        GlobalMainWindow.OptionTop_Path.Text = OptionTop_Path_Text.Remove(OptionTop_Path_Text.LastIndexOf(" >>"))
    End Sub
    ''' <summary>
    ''' Runs on a pool thread, so every control access is wrapped in Dispatcher.Invoke.
    ''' </summary>
    Private Sub LoadFeedbackData()
        Try
            'Проверка соединения
            If Not UserClient.ConnectStatus Then 'Если нет соединения с сервером
                Me.Dispatcher.Invoke(Sub()
                                         ' Without a connection, WaitBlock replaces tb2 with an
                                         ' explanation and the form stays collapsed for good.
                                         A_ShowAfterHideUI(tb2, WaitBlock, 0.3, 0.5)
                                         WaitBlock.Text = "Для отправки сообщения разработчику необходимо соединение с сервером!"
                                         GlobalDownMessageEl.RemoveMessage("Feedback")
                                     End Sub)
                Exit Sub
            End If
            'Получение информации об авторизации
            If UserClient.AutorizationStatus Then 'Если авторизация пройдена
                Me.Dispatcher.Invoke(Sub()
                                         ' Authorized users receive the reply as a notification,
                                         ' so the email field is hidden; otherwise it is shown and
                                         ' requested.
                                         EmailPanel.Visibility = Visibility.Collapsed
                                         AnswerDescr.Text = "Ответ на ваше сообщение будет в личном уведомлении"
                                     End Sub)
            Else
                Me.Dispatcher.Invoke(Sub()
                                         EmailPanel.Visibility = Visibility.Visible
                                         AnswerDescr.Text = "Вы не авторизованы в клиенте, поэтому если хотите получить ответ на ваше сообщение - укажите вашу электронную почту ниже"
                                     End Sub)
            End If
            ' Switches back from WaitBlock to tb2, then fades in the form.
            Me.Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, tb2, 0.3, 0.5))
            Me.Dispatcher.Invoke(Sub() A_ShowUI(GeneralPanel, 0.5, 0))
            'Загрузка данных об отправлениях
            Dim LoadUpd As New LoadUpdTCP
            ' SendQuery returns False on failure and leaves the reason under "Ошибка" in
            ' InDataHash; on success the count comes under "Количество".
            If Not LoadUpd.SendQuery("getFeedbackCount") Then
                Console.WriteConsole("Ошибка получения количества отправленных сообщений обратной связи: " & LoadUpd.InDataHash("Ошибка"), 1, 0)
                Me.Dispatcher.Invoke(Sub() AllCount.Text = "Ошибка получения количества отправленных сообщений...")
                AllFeedbackCount = -1
            Else
                Me.Dispatcher.Invoke(Sub() AllCount.Text = "Сообщений отправлено за все время - " & LoadUpd.InDataHash("Количество"))
                ' A non-numeric count makes CInt throw, which lands in the Catch and reports error
                ' 47 after the form is already visible.
                AllFeedbackCount = CInt(LoadUpd.InDataHash("Количество"))
            End If
            Me.Dispatcher.Invoke(Sub() A_ShowUI(AllCount, 0.5, -1))
            Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("Feedback"))
        Catch ex As Exception
            Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("Feedback"))
            Console.WriteConsole("Ошибка 47: Не удалось инициализировать элемент обратной связи. Причина - " & ex.Message, 1, 0)
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 47: Не удалось инициализировать элемент обратной связи. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
        End Try
    End Sub
    ''' <summary>
    ''' Collapses three consecutive line breaks into two, so the message never holds more than one
    ''' blank line. The caret index is saved first because assigning Text moves the caret. Example:
    ''' pressing Enter a third time after "a" turns "a" plus three breaks into "a" plus two.
    ''' </summary>
    Private Sub MessageData_KeyUp(sender As Object, e As TextChangedEventArgs) Handles MessageData.Edit_TextChanged
        Dim tmpCareInd As Integer = MessageData.EditBox.CaretIndex
        MessageData.EditBox.Text = MessageData.EditBox.Text.Replace(vbNewLine & vbNewLine & vbNewLine, vbNewLine & vbNewLine)
        MessageData.EditBox.CaretIndex = tmpCareInd
    End Sub
    Private Sub ButtonSave_Click(sender As Object, e As RoutedEventArgs) Handles ButtonSave.Click
        ' The message counts as empty when it still equals the placeholder DefaultText or is only
        ' whitespace.
        If MessageData.Text = MessageData.DefaultText Or String.IsNullOrEmpty(MessageData.Text.Trim) Then 'Если сообщение пустое
            GlobalMessageEl.ShowMessage("Вы отправляете пустое сообщение. Напишите что-нибудь перед отправкой.", "Обратная связь", 2, 0, "", 0)
        Else 'Если все в порядке начинаем отправку отзыва
            Dim MessageString As String = MessageData.Text.Trim
            Dim Email As String = EmailData.Text.Trim
            ' An email still showing its placeholder is sent as an empty string.
            If Email = EmailData.DefaultText Then Email = "" 'Если в строке почты записано значение строки по умолчанию, значит пользователь ничего не написал, почта пуста
            GlobalDownMessageEl.SetMessage("FeedbackSend", "Отправка...", 20, 235, 255, 240)
            ' The button stays disabled until the background send finishes; every exit path below
            ' enables it again.
            ButtonSave.IsEnabled = False
            ThreadPool.QueueUserWorkItem(Sub() 'Запуск новой задачи через потоки Thread
                                             Try
                                                 ' GlobalFeedbackLastTime holds an OLE Automation
                                                 ' date, and this check blocks a send without
                                                 ' contacting the server. Example: last send at 12:00
                                                 ' and now 12:20 gives 12:30 > 12:20, so it is
                                                 ' blocked; at 12:31 the send proceeds.
                                                 If Date.FromOADate(GlobalFeedbackLastTime).AddMinutes(30) > Date.Now Then 'Если прошло менее 30 минут
                                                     Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FeedbackSend"))
                                                     Console.WriteConsole("Частая отправка сообщения обратной связи", 1, 0)
                                                     Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Вы уже отправляли ранее сообщение (" & Date.FromOADate(GlobalFeedbackLastTime) & "). Писать разработчику можно не чаще 1 раза в 30 минут." & vbNewLine & "Спасибо за понимание! :)", "Обратная связь", 2, 0, "", 0))
                                                     Me.Dispatcher.Invoke(Sub() ButtonSave.IsEnabled = True)
                                                     Exit Sub
                                                 End If
                                                 Dim NewLoadUpd As New LoadUpdTCP
                                                 ' The message and email go to the server under these
                                                 ' keys of DataQuery.
                                                 NewLoadUpd.DataQuery.TryAdd("Сообщение", MessageString)
                                                 NewLoadUpd.DataQuery.TryAdd("Email", Email)
                                                 If Not NewLoadUpd.SendQuery("setFeedback") Then
                                                     Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FeedbackSend"))
                                                     Console.WriteConsole("Сообщение разработчику не отправлено. Причина: " & NewLoadUpd.InDataHash("Ошибка"), 1, 0)
                                                     Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Сообщение разработчику не отправлено. Причина: " & NewLoadUpd.InDataHash("Ошибка"), "Обратная связь", 1, 0, "", 0))
                                                     Me.Dispatcher.Invoke(Sub() ButtonSave.IsEnabled = True)
                                                     Exit Sub
                                                 Else
                                                     ' A successful reply may still carry "Время",
                                                     ' meaning the server refused because of its own
                                                     ' 30-minute limit. Storing that time, parsed with
                                                     ' ICult, lets later clicks be blocked by the local
                                                     ' check without a round trip.
                                                     If NewLoadUpd.InDataHash.ContainsKey("Время") Then 'Если сервер уже получил от нас отзыв менее 30 минут назад
                                                         Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FeedbackSend"))
                                                         GlobalFeedbackLastTime = Double.Parse(NewLoadUpd.InDataHash("Время"), ICult)
                                                         Console.WriteConsole("Частая отправка сообщения обратной связи", 1, 0)
                                                         Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Вы уже отправляли ранее сообщение (" & Date.FromOADate(GlobalFeedbackLastTime) & "). Писать разработчику можно не чаще 1 раза в 30 минут." & vbNewLine & "Спасибо за понимание! :)", "Обратная связь", 2, 0, "", 0))
                                                         Me.Dispatcher.Invoke(Sub() ButtonSave.IsEnabled = True)
                                                         Exit Sub
                                                     End If
                                                     'Сбрасываем поля
                                                     GlobalFeedbackLastTime = Date.Now.ToOADate()
                                                     ' The timestamp stored just before this restarts the
                                                     ' 30-minute window for the local check.
                                                     Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FeedbackSend"))
                                                     Console.WriteConsole("Успешная отправка сообщения обратной связи", 0, 0)
                                                     Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Спасибо за ваше сообщение! Оно успешно доставлено разработчику клиента FS Visio." & vbNewLine & vbNewLine & "Помните, сообщения обратной связи можно отправлять сколько угодно раз, но не чаще, чем 1 раз в 30 минут!", "Обратная связь", 3, 0, "", 0))
                                                     'Обновляем количество отправлений
                                                     If AllFeedbackCount <> -1 Then
                                                         ' Increments the local count instead of querying the
                                                         ' server again.
                                                         AllFeedbackCount += 1
                                                         Me.Dispatcher.Invoke(Sub() AllCount.Text = "Сообщений отправлено за все время - " & AllFeedbackCount)
                                                     Else
                                                         Me.Dispatcher.Invoke(Sub() AllCount.Text = "Сообщений отправлено за все время - неизвестно...")
                                                     End If
                                                     ' Flashes the counter from white back to its current
                                                     ' colour to draw attention to the new value.
                                                     Me.Dispatcher.Invoke(Sub() AllCount.Foreground = A_FlashSolidColorBrushUI(Colors.White, CType(AllCount.Foreground, SolidColorBrush).Color, 1))
                                                     ' Restoring the placeholders makes the empty-message
                                                     ' check treat both fields as empty again.
                                                     Me.Dispatcher.Invoke(Sub() MessageData.Text = MessageData.DefaultText)
                                                     Me.Dispatcher.Invoke(Sub() EmailData.Text = EmailData.DefaultText)
                                                     Me.Dispatcher.Invoke(Sub() ButtonSave.IsEnabled = True)
                                                 End If
                                             Catch ex As Exception
                                                 ' Any exception, including a failed parse of
                                                 ' "Время", removes the status message, reports error
                                                 ' 48 and enables the button again.
                                                 Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FeedbackSend"))
                                                 Console.WriteConsole("Ошибка 48: Не удалось отправить обратный отзыв. Причина - " & ex.Message, 1, 0)
                                                 Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 48: Не удалось отправить обратный отзыв. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
                                                 Me.Dispatcher.Invoke(Sub() ButtonSave.IsEnabled = True)
                                             End Try
                                         End Sub)
        End If
    End Sub
End Class
