' Edits text in a dialog: Init fills the box, and the exit button copies the box text into
' returnInfo and closes; any other close leaves returnInfo unset.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Логика взаимодействия для InfoEditWi.xaml
''' </summary>
Public Class InfoEditWi

    Public returnInfo As String

    Public Sub Init(Data As String)
        InfoBox.Text = Data
    End Sub

    Private Sub ExitSelect_Click(sender As Object, e As RoutedEventArgs) Handles ExitSelect.Click
        returnInfo = InfoBox.Text
        Me.Close()
    End Sub

End Class
