Imports System.Windows
Imports System.Windows.Media.Animation

''' <summary>
''' Dialog window that MessageVisioEl.ShowMessage fills, places over its element and shows modally.
''' </summary>
Public Class MessageVisioWi
    Public Event NowClosing()

    ''' <summary>
    ''' 0-ok/yes 1-no 2-cancel, as the callers read lastResult. Closing the window without a button counts as no.
    ''' </summary>
    Public nowResult As Byte = 1

    Public Sub New()
        InitializeComponent()
        FontSize = getVSize(FontSize)
    End Sub

    Private Sub MessageVisioWi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' ShowMessage sets Opacity to 0 before showing, so the window fades itself in.
        BeginAnimation(OpacityProperty, New DoubleAnimation(0, 1, TimeSpan.FromSeconds(0.3)))
        If Answer.Visibility = Visibility.Visible Then Answer.Focus()
    End Sub

    Private Sub ActionOk_Click(sender As Object, e As RoutedEventArgs) Handles ActionOk.Click
        nowResult = 0
        Close()
    End Sub

    Private Sub ActionNo_Click(sender As Object, e As RoutedEventArgs) Handles ActionNo.Click
        nowResult = 1
        Close()
    End Sub

    Private Sub ActionCancel_Click(sender As Object, e As RoutedEventArgs) Handles ActionCancel.Click
        nowResult = 2
        Close()
    End Sub

    Private Sub MessageVisioWi_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        RaiseEvent NowClosing()
    End Sub
End Class
