' Backs a balance page that fetches the account balance from the server and lets the user request
' a payment link for a chosen amount. Init posts a "PayPage" loading message, then runs the query
' on a thread-pool thread. It sends every UI change back through the Dispatcher, and each path
' through its Try and Catch removes that message again. The Update action re-runs Init and Exit
' hides the page. The amount field is kept to digits with 10 as the fallback, and the pay button
' stays disabled under a "PayGo" message until its background request finishes.
Imports System.Threading

Public Class A_LC_Balance
    ''' <summary>
    ''' Passes each base font size through getVSize, hides the balance panel until a successful
    ''' Init, and registers the actions that APanel_OnAction matches.
    ''' </summary>
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        LetPay.FontSize = getVSize(LetPay.FontSize)

        ' Only the success path of Init shows this panel again with A_ShowUI, so failures leave it
        ' collapsed on first load.
        GeneralPanel.Visibility = Visibility.Collapsed

        ' APanel_OnAction compares these names after lowercasing them.
        ActionPanel.initActions({"Exit", "Update"}, True)
    End Sub
    ''' <summary>
    ''' Returns at once; the server work runs on a pool thread and touches controls only inside
    ''' Dispatcher.Invoke calls.
    ''' </summary>
    Public Sub Init()
        ' Invoke is synchronous, so the loading message is in place before the work is queued;
        ' every later branch removes it by the same "PayPage" key.
        Me.Dispatcher.Invoke(Sub()
                                 GlobalDownMessageEl.SetMessage("PayPage", "Загрузка...", 20, 235, 255, 240)
                             End Sub)

        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          Try
                                                              ' Connection is checked before authorization, and
                                                              ' either failure shows its own text in WaitBlock and
                                                              ' returns before any query is sent.
                                                              If Not UserClient.ConnectStatus Then
                                                                  Me.Dispatcher.Invoke(Sub()
                                                                                           A_ShowAfterHideUI(tb2, WaitBlock, 0.3, 0.5)

                                                                                           WaitBlock.Text = "Для управления балансом необходимо соединение с сервером!"

                                                                                           GlobalDownMessageEl.RemoveMessage("PayPage")
                                                                                       End Sub)
                                                                  Exit Sub
                                                              End If
                                                              If Not UserClient.AutorizationStatus Then
                                                                  Me.Dispatcher.Invoke(Sub()
                                                                                           A_ShowAfterHideUI(tb2, WaitBlock, 0.3, 0.5)

                                                                                           WaitBlock.Text = "Для управления балансом необходима авторизация!"

                                                                                           GlobalDownMessageEl.RemoveMessage("PayPage")
                                                                                       End Sub)
                                                                  Exit Sub
                                                              End If
                                                              ' A new LoadUpdTCP is made on each call, and its
                                                              ' reply values are read by key from InDataHash.
                                                              Dim Client As New LoadUpdTCP

                                                              ' On failure the "Ошибка" entry is logged and shown
                                                              ' in tb2. GeneralPanel is left alone, so after an
                                                              ' earlier success it stays visible with the older
                                                              ' balance and timestamp.
                                                              If Not Client.SendQuery("getBalance") Then
                                                                  Console.WriteConsole("Ошибка получения информации баланса: " & Client.InDataHash("Ошибка"), 1, 0)

                                                                  Me.Dispatcher.Invoke(Sub()
                                                                                           A_ShowAfterHideUI(WaitBlock, tb2, 0.3, 0.5)

                                                                                           tb2.Text = "Ошибка получения информации баланса..."

                                                                                           GlobalDownMessageEl.RemoveMessage("PayPage")
                                                                                       End Sub)


                                                                  Exit Sub
                                                              End If

                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       ' The balance text is copied exactly as the server
                                                                                       ' sent it under "Баланс", with no parsing or
                                                                                       ' formatting.
                                                                                       BalanceCount.Text = Client.InDataHash("Баланс")
                                                                                   End Sub)

                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       ' The "f" format gives the full date with short time
                                                                                       ' in the current culture, marking when this refresh
                                                                                       ' finished.
                                                                                       DateUpdate.Text = "(по состоянию на " & Date.Now.ToString("f") & ")"
                                                                                   End Sub)


                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       A_ShowAfterHideUI(WaitBlock, tb2, 0.3, 0.5)
                                                                                   End Sub)

                                                              ' The panel fades in only after both the balance and
                                                              ' the timestamp are set, so it never appears half
                                                              ' filled.
                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       A_ShowUI(GeneralPanel, 0.5, 0)
                                                                                   End Sub)

                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       GlobalDownMessageEl.RemoveMessage("PayPage")
                                                                                   End Sub)

                                                          Catch ex As Exception
                                                              ' The loading message is removed before logging and
                                                              ' the error dialog, so the page is not left in the
                                                              ' loading state.
                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       GlobalDownMessageEl.RemoveMessage("PayPage")
                                                                                   End Sub)
                                                              Console.WriteConsole("Ошибка 47: Не удалось инициализировать элемент обратной связи. Причина - " & ex.Message, 1, 0)
                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       GlobalMessageEl.ShowMessage("Ошибка 47: Не удалось инициализировать элемент обратной связи. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
                                                                                   End Sub)
                                                          End Try
                                                      End Sub)

    End Sub
    ''' <summary>
    ''' Lowercasing makes the match case-insensitive; names other than exit and update do nothing.
    ''' </summary>
    Public Sub APanel_OnAction(Name As String) Handles ActionPanel.ButtonClick
        Select Case Name.ToLower
            Case "exit"
                GlobalMainWindow.SetVisibleAbout(False)
            Case "update"
                ' Update simply repeats the whole Init sequence, including the connection and
                ' authorization checks.
                Init()
        End Select
    End Sub
    ''' <summary>
    ''' Keeps only the digits, and any result of zero becomes 10. For example "a1b5" becomes "15",
    ''' while an empty field, "0", or a number too large for Integer (which makes TryParse fail)
    ''' becomes "10".
    ''' </summary>
    Private Sub PayCount_TextChanged(sender As Object, e As TextChangedEventArgs) Handles PayCount.TextChanged
        Dim v As String = ""
        For Each c As Char In PayCount.Text
            If Char.IsDigit(c) Then v &= c
        Next
        Dim i As Integer = 0
        Integer.TryParse(v, i)
        If i = 0 Then i = 10
        ' Setting Text can raise this handler again, but a second pass over the already clean text
        ' gives the same string.
        PayCount.Text = i.ToString()

        ' Replacing Text moves the caret, so it is put back at the end so that typing continues
        ' naturally.
        PayCount.SelectionStart = PayCount.Text.Length
    End Sub
    Private Sub LetPay_Click(sender As Object, e As RoutedEventArgs) Handles LetPay.Click
        ' Disabling the button blocks repeated requests; the Finally block turns it back on.
        LetPay.IsEnabled = False
        GlobalDownMessageEl.SetMessage("PayGo", "Получение данных...", 20, 235, 255, 240)

        Dim Count As Integer = 0
        ' Uses the same fallback to 10 as PayCount_TextChanged, in case the field was never
        ' edited.
        Integer.TryParse(PayCount.Text, Count)
        If Count = 0 Then Count = 10

        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          Try
                                                              Dim Client As New LoadUpdTCP

                                                              ' The amount is sent as a string under the key
                                                              ' "Сумма".
                                                              Client.DataQuery.TryAdd("Сумма", Count.ToString)
                                                              ' On failure the error is only written to the
                                                              ' console. Exit Sub still runs Finally, which turns
                                                              ' the button back on and clears the message, but no
                                                              ' dialog is shown.
                                                              If Not Client.SendQuery("getLinkToPay") Then
                                                                  Console.WriteConsole("Ошибка перехода на страницу оплаты: " & Client.InDataHash("Ошибка"), 1, 0)

                                                                  Exit Sub
                                                              End If

                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       ' Reusing the "PayGo" key changes the existing
                                                                                       ' message instead of adding a second one.
                                                                                       GlobalDownMessageEl.SetMessage("PayGo", "Переход на страницу оплаты...", 250, 235, 255, 240)
                                                                                   End Sub)

                                                              ' UseShellExecute is set to True so the link
                                                              ' returned under "Ссылка" opens in the system's
                                                              ' default handler and not as an executable.
                                                              System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo With {
                                                                               .FileName = Client.InDataHash("Ссылка"),
                                                                               .UseShellExecute = True
                                                                           })

                                                              ' This notice is shown only after Process.Start
                                                              ' returns without throwing.
                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       GlobalMessageEl.ShowMessage("Сейчас будет выполнен переход на страницу оплаты." & vbNewLine &
                                                                                       "После подтверждения оплаты на ваш счет будут зачислены FS-Coins из расчета 1 RUB = 1 FS-Coins" & vbNewLine &
                                                                                       "Обычно зачисление происходит в течение 3-5 минут.", "Пополнение FS-Coins", 3, 0, "", 0)
                                                                                   End Sub)
                                                          Catch ex As Exception
                                                              ' This catches launch failures as well as query
                                                              ' exceptions and reports them as error 69.
                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       GlobalMessageEl.ShowMessage("Ошибка 69: Не удалось перейти на страницу оплаты. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
                                                                                   End Sub)
                                                          Finally
                                                              ' Finally runs on every path, including the early
                                                              ' Exit Sub, so the button and the message are always
                                                              ' restored.
                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       LetPay.IsEnabled = True
                                                                                   End Sub)

                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       GlobalDownMessageEl.RemoveMessage("PayGo")
                                                                                   End Sub)
                                                          End Try
                                                      End Sub)
    End Sub

End Class
