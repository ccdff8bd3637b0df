Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Dimming layer laid over the window while a dialog is open. It starts collapsed; while shown,
''' its background catches the clicks meant for what lies beneath.
''' </summary>
Public Class BlurGrid
    Inherits Grid

    Public Sub New()
        Background = New SolidColorBrush(Color.FromArgb(150, 0, 0, 0))
        Opacity = 0
        Visibility = Visibility.Collapsed
    End Sub

    Public Sub Show(Time As TimeSpan)
        A_ShowUI(Me, Time.TotalSeconds)
    End Sub

    Public Sub Hide(Time As TimeSpan)
        A_HideUI(Me, Time.TotalSeconds)
    End Sub
End Class
