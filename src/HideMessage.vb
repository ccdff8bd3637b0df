' Shows a text message with a half-second fade-in and hides it with a fade-out, either on
' StopMessage or after a countdown driven by a one-second dispatcher timer. Both fade-outs set
' Visibility to Hidden when they complete.
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Public Class HideMessage
    Inherits TextBlock
    Private ReadOnly timeUp As New System.Windows.Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 1)}


    Public Sub New()
        AddHandler timeUp.Tick, AddressOf TimerUp_tick
    End Sub

    ''' <summary>
    ''' Time counts seconds, and 0 keeps the message up until StopMessage. Example: with Time 3, the
    ''' fade-out starts on the third tick.
    ''' </summary>
    Public Sub ShowMessage(ByVal TextMessage As String, Optional ByVal Time As Integer = 0, Optional ByVal ColorText As System.Windows.Media.Color? = Nothing)
        Text = TextMessage
        If Time = 0 Then
            NonTimeStatus = True
        Else
            NonTimeStatus = False
            timeTickFree = Time
        End If
        Me.Visibility = System.Windows.Visibility.Visible
        ' When XAMLColor is set, the Foreground from markup is kept. Otherwise a missing colour
        ' gives white.
        If Not XAMLColor Then Foreground = New SolidColorBrush(ColorText.GetValueOrDefault(Colors.White))
        If Time > 0 Then timeUp.Start()
        ' FillBehavior.Stop releases the animated value at the end, leaving the local Opacity set
        ' afterwards.
        Me.BeginAnimation(OpacityProperty, New DoubleAnimation(Opacity, 1, TimeSpan.FromSeconds(0.5)) With {.FillBehavior = FillBehavior.Stop})
        Opacity = 1
    End Sub

    Public Sub StopMessage()
        timeUp.Stop()
        Dim anim As New DoubleAnimation(Opacity, 0, TimeSpan.FromSeconds(0.3)) With {.FillBehavior = FillBehavior.Stop}
        AddHandler anim.Completed, Sub() Visibility = System.Windows.Visibility.Hidden
        Opacity = 0
        Me.BeginAnimation(OpacityProperty, anim)
    End Sub

    Private timeTickFree As Integer
    Private NonTimeStatus As Boolean
    Private Sub TimerUp_tick(sender As Object, e As EventArgs)
        timeTickFree -= 1
        If timeTickFree > 0 Then Exit Sub
        timeUp.Stop()
        ' A timer still running from an earlier timed message stops here without hiding it if the
        ' latest call passed Time 0.
        If NonTimeStatus Then Exit Sub
        Dim anim As New DoubleAnimation(Opacity, 0, TimeSpan.FromSeconds(0.3)) With {.FillBehavior = FillBehavior.Stop}
        AddHandler anim.Completed, Sub() Visibility = System.Windows.Visibility.Hidden
        Opacity = 0
        Me.BeginAnimation(OpacityProperty, anim)

    End Sub

    Public Property XAMLColor As Boolean
    ''' <summary>
    ''' Name of what the block reports on (e.g. "Ссылки"); kept for callers, not shown.
    ''' </summary>
    Public Property NameHideText As String
End Class
