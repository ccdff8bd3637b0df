' Opens whatever each clicked button's Tag holds through Process.Start, reporting any failure as a
' message.
Imports System.Windows
Imports System.Windows.Controls

Public Class HelpUsWi

    Private Sub HelpUs_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' A button with no Tag makes ToString throw, which lands in the Catch; an empty Tag is
            ' skipped.
            If (CType(sender, Button)).Tag.ToString <> "" Then
                Process.Start((CType(sender, Button)).Tag.ToString)
            End If
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 12: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

End Class
