' Shows up to five labelled choice buttons in a dialog and records which one was clicked. Init
' sets the labels, and one shared click handler serves all five buttons. The handler copies the
' clicked button's Tag into SelectPoint and closes the window. Cancel closes without touching
' SelectPoint.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Логика взаимодействия для SelectButtonWi.xaml
''' </summary>
Public Class SelectButtonWi
    ''' <summary>
    ''' Stays 0 when the window closes through cancel or any path other than a choice button.
    ''' </summary>
    Public SelectPoint As Byte = 0

    Public Sub Init(Optional ByVal ButtonDescr1 As String = "", Optional ByVal ButtonDescr2 As String = "", Optional ByVal ButtonDescr3 As String = "", Optional ByVal ButtonDescr4 As String = "", Optional ByVal ButtonDescr5 As String = "")

        ' An empty or omitted label leaves that button's visibility and content untouched, so
        ' Init("Yes", "No") changes only the first two buttons.
        If Not String.IsNullOrEmpty(ButtonDescr1) Then
            SaveBut1.Visibility = Visibility.Visible
            SaveBut1.Content = ButtonDescr1
        End If

        If Not String.IsNullOrEmpty(ButtonDescr2) Then
            SaveBut2.Visibility = Visibility.Visible
            SaveBut2.Content = ButtonDescr2
        End If

        If Not String.IsNullOrEmpty(ButtonDescr3) Then
            SaveBut3.Visibility = Visibility.Visible
            SaveBut3.Content = ButtonDescr3
        End If

        If Not String.IsNullOrEmpty(ButtonDescr4) Then
            SaveBut4.Visibility = Visibility.Visible
            SaveBut4.Content = ButtonDescr4
        End If

        If Not String.IsNullOrEmpty(ButtonDescr5) Then
            SaveBut5.Visibility = Visibility.Visible
            SaveBut5.Content = ButtonDescr5
        End If
    End Sub

    Private Sub SaveBut_Click(sender As Object, e As RoutedEventArgs) Handles SaveBut1.Click, SaveBut2.Click, SaveBut3.Click, SaveBut4.Click, SaveBut5.Click
        ' Tag is an Object converted to Byte at run time; a Tag that cannot convert throws here,
        ' before the window closes.
        SelectPoint = CType(sender, Button).Tag
        Me.Close()
    End Sub

    Private Sub SaveCancelBut_Click(sender As Object, e As RoutedEventArgs) Handles SaveCancelBut.Click
        Me.Close()
    End Sub
End Class
