' Code-behind for a panel that scales its fonts with getVSize when it is created. Each button asks
' GlobalMainWindow.BeginLoadPR to load the entry whose number matches the button.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Public Class R4_Descr
    Public Sub New()
        ' Этот вызов требуется конструктору.
        InitializeComponent()
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        AddPR1.FontSize = getVSize(AddPR1.FontSize)
        AddPR2.FontSize = getVSize(AddPR2.FontSize)
    End Sub
    ''' <summary>
    ''' The number passed is the button's number, and the second argument is empty.
    ''' </summary>
    Private Sub AddPR1_Click(sender As Object, e As RoutedEventArgs) Handles AddPR1.Click
        GlobalMainWindow.BeginLoadPR(1, "")
    End Sub
    Private Sub AddPR2_Click(sender As Object, e As RoutedEventArgs) Handles AddPR2.Click
        GlobalMainWindow.BeginLoadPR(2, "")
    End Sub
    Private Sub AddPR4_Click(sender As Object, e As RoutedEventArgs) Handles AddPR4.Click
        GlobalMainWindow.BeginLoadPR(4, "")
    End Sub
    Private Sub AddPR5_Click(sender As Object, e As RoutedEventArgs) Handles AddPR5.Click
        ' Every button here passes an empty menu as the second argument.
        GlobalMainWindow.BeginLoadPR(5, "")
    End Sub
End Class
