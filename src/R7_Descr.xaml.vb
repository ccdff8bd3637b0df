Imports System.Windows
Imports System.Windows.Controls
Public Class R7_Descr
    Public Sub New()
        ' Этот вызов требуется конструктору.
        InitializeComponent()
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        AddPR1.FontSize = getVSize(AddPR1.FontSize)
    End Sub

    ''' <summary>
    ''' Each button's number is passed as the first argument of BeginLoadPR; the second argument (the menu)
    ''' is always empty here.
    ''' </summary>
    Private Sub AddPR1_Click(sender As Object, e As RoutedEventArgs) Handles AddPR1.Click
        GlobalMainWindow.BeginLoadPR(1, "")
    End Sub
    Private Sub AddPR2_Click(sender As Object, e As RoutedEventArgs) Handles AddPR2.Click
        GlobalMainWindow.BeginLoadPR(2, "")
    End Sub
End Class
