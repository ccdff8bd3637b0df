' Dialog that fills or removes a /Nick/ placeholder in its text; OK saves the edited text to
' returnInfo and sets statusOk, so the caller reads both after the window closes.
Imports System.Windows

Public Class FroendAcceptWi
    Public statusOk As Boolean = False
    Public returnInfo As String

    Sub Init(Optional ByVal Nick As String = "")
        If String.IsNullOrEmpty(Nick) Then
            InfoBox.Text = InfoBox.Text.Replace(", /Nick/", "")
        Else
            InfoBox.Text = InfoBox.Text.Replace("/Nick/", Nick)
        End If
    End Sub

    Private Sub ExitSelect_Click(sender As Object, e As RoutedEventArgs) Handles meClose.Click
        Me.Close()
    End Sub

    Private Sub meOk_Click(sender As Object, e As RoutedEventArgs) Handles meOk.Click
        ' Each run of three identical line breaks is cut to one, so six CRLF pairs in a row become
        ' two.
        returnInfo = InfoBox.Text.Replace(vbCrLf + vbCrLf + vbCrLf, vbCrLf).Replace(vbCr + vbCr + vbCr, vbCr).Replace(vbLf + vbLf + vbLf, vbLf)
        statusOk = True
        Me.Close()
    End Sub
End Class
