' Shows a dialog for awarding FS-Coins for a material or one of its links, and returns the outcome
' through the public fields returnFCoins and returnMessage. Init must be called first: it builds
' the thank-you message with a %CNT% placeholder and queues a background balance query.
' LoadFreeCoins then shows the balance and disables amount buttons the balance cannot cover.
' Set_Click records the chosen amount, and AcceptWin_Click puts it into the message and closes.
' The close button or Enter clears both fields, so the caller sees 0 and an empty message as a
' cancel.
Imports System.Threading
Imports System.Windows.Media

Public Class LoyaltyWi
    Inherits System.Windows.Window

    ''' <summary>
    ''' Chosen award amount; 0 means nothing chosen or the dialog was cancelled.
    ''' </summary>
    Public returnFCoins As Byte
    Public returnMessage As String

    Public Sub Init(ByVal R As Byte, ByVal PR As Byte, ByVal U As Integer, ByVal M As Integer, _
       Optional ByVal Link As Integer = 0, Optional ByVal DopLink As Boolean = False)
        ' A link award hides Set4 and Set5, leaving only the smaller amounts to pick from.
        If Link <> 0 Then
            Set4.Visibility = System.Windows.Visibility.Collapsed
            Set5.Visibility = System.Windows.Visibility.Collapsed
            If DopLink = True Then
                returnMessage = "За вашу дополнительную ссылку номер " & Link & " у материала с номером " & M & " в разделе " & getNameRorPR(R, 0) & ", подразделе " & getNameRorPR(R, PR) & " начислено %CNT% FS-Coins! Спасибо!"
            Else
                returnMessage = "За вашу ссылку номер " & Link & " у материала с номером " & M & " в разделе " & getNameRorPR(R, 0) & ", подразделе " & getNameRorPR(R, PR) & " начислено %CNT% FS-Coins! Спасибо!"
            End If
        Else
            returnMessage = "За ваш материал с номером " & M & " в разделе " & getNameRorPR(R, 0) & ", подразделе " & getNameRorPR(R, PR) & " начислено %CNT% FS-Coins! Спасибо!"
        End If

        InfoBox.Text = returnMessage
        ' The balance request runs on a thread-pool thread, so every control change inside LoadFreeCoins
        ' must go through Dispatcher.Invoke.
        ThreadPool.QueueUserWorkItem(Sub() LoadFreeCoins())
    End Sub

    Private Sub LoadFreeCoins()
        Try
            Dim LoadUpd As New LoadUpdTCP
            If LoadUpd.SendQuery("GetFreeCoins") Then
                Dispatcher.Invoke(Sub() FreeCoins.Text = LoadUpd.InDataHash("Монет"))
                Dispatcher.Invoke(Sub()
                                      ' For example, a balance of 3 disables Set5 and Set4 only.
                                      ' An amount already chosen above the balance is reset to 0,
                                      ' so Accept asks for a new choice.
                                      If CInt(LoadUpd.InDataHash("Монет")) < 5 Then
                                          Set5.IsEnabled = False
                                          If CInt(LoadUpd.InDataHash("Монет")) < 4 Then Set4.IsEnabled = False
                                          If CInt(LoadUpd.InDataHash("Монет")) < 3 Then Set3.IsEnabled = False
                                          If CInt(LoadUpd.InDataHash("Монет")) < 2 Then Set2.IsEnabled = False
                                          If CInt(LoadUpd.InDataHash("Монет")) < 1 Then Set1.IsEnabled = False
                                          If returnFCoins > CInt(LoadUpd.InDataHash("Монет")) Then returnFCoins = 0
                                      End If
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub() FreeCoins.Text = "???")
                ' The exception only carries the server's error text to the catch below, which
                ' logs it. The balance shows "???" and no button is disabled.
                Throw New Exception("не удалось получить количество доступных FS-Coins. Причина: " & LoadUpd.InDataHash("Ошибка"))
            End If
        Catch ex As Exception
            Console.WriteConsole("Ошибка 54: " & ex.Message, 1, 0)
        End Try
    End Sub

    Private Sub TimeEditWi_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' Enter acts as the close button, so it cancels the award rather than accepting it.
        If e.Key = System.Windows.Input.Key.Enter Then CloseWin_Click(Nothing, Nothing)
    End Sub

    Private Sub CloseWin_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CloseWin.Click
        returnFCoins = 0
        returnMessage = ""
        Close()
    End Sub

    Private Sub Set_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles Set5.Click, Set4.Click, Set3.Click,
        Set2.Click, Set1.Click
        returnFCoins = 0
        ' Tag holds the amount. Every button in CountPanel is recoloured, so only the matching
        ' enabled one turns green; clicking a disabled one leaves returnFCoins at 0.
        Dim SelCount As Byte = CType(CType(sender, Button_Icons).Tag, Byte)
        For Each XBtn As Button_Icons In CountPanel.Children
            If CType(XBtn.Tag, Byte) = SelCount AndAlso XBtn.IsEnabled Then
                returnFCoins = SelCount
                XBtn.BorderBrush = New SolidColorBrush(Color.FromRgb(68, 137, 94))
                XBtn.BorderEnter = New SolidColorBrush(Color.FromRgb(68, 137, 94))
            Else
                XBtn.BorderBrush = Brushes.Black
                XBtn.BorderEnter = Brushes.Black
            End If
        Next
    End Sub

    Private Sub AcceptWin_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AcceptWin.Click
        ' Accepting without a selection keeps the window open and shows an error.
        If returnFCoins = 0 Then
            ErrorData.Text = "Награждение не выбрано!"
            Exit Sub
        End If

        ' For example, returnFCoins 3 turns "%CNT%" into "3" in the returned message.
        returnMessage = returnMessage.Replace("%CNT%", returnFCoins.ToString)
        Close()
    End Sub
End Class
