' Drives a badge showing how many new notifications have arrived. The count lives in NotifCount
' and changes only through CountNotifications, whose setter updates cursor, tooltip and text and
' plays 0.5-second eased fades on RectFon's gradient stops and on TCount. Hover handlers recolour
' the stroke only while the count is non-zero. onEventReceived adds one per Notification event,
' passing the change to the control's dispatcher.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class TopNotifications
    ''' <summary>
    ''' Zero means the badge is hidden; the constructor's transparent colours match that starting
    ''' state.
    ''' </summary>
    Dim NotifCount As Integer = 0

    Public Sub New()
        InitializeComponent()
        ' Resets to the zero look so the first rise above zero fades in from nothing. RectFon's
        ' Stroke must be a LinearGradientBrush with at least four stops and its Fill a
        ' RadialGradientBrush with at least three, or these casts and indexes throw.
        DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(0).Color = Color.FromArgb(0, 0, 0, 0)
        DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(3).Color = Color.FromArgb(0, 0, 0, 0)
        DirectCast(RectFon.Fill, RadialGradientBrush).GradientStops(0).Color = Color.FromArgb(0, 0, 0, 0)
        DirectCast(RectFon.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromArgb(0, 0, 0, 0)
        DirectCast(RectFon.Fill, RadialGradientBrush).GradientStops(2).Color = Color.FromArgb(0, 0, 0, 0)
        TCount.Opacity = 0
    End Sub

    Public Property CountNotifications As Integer
        Get
            Return NotifCount
        End Get
        Set(value As Integer)
            ' An unchanged value returns early, so no animation replays.
            If NotifCount = value Then Exit Property
            ' Cursor and tooltip change only when crossing zero: 3 to 5 leaves them alone. A
            ' negative value skips both branches here but still takes the non-zero path below.
            If NotifCount = 0 And value > 0 Then
                Me.Cursor = Cursors.Hand
                Me.ToolTip = "Количество новых уведомлений." & vbCrLf & "Кликните, чтобы просмотреть"
            ElseIf value = 0 Then
                Me.Cursor = Cursors.Arrow
                Me.ToolTip = Nothing
            End If

            NotifCount = value

            ' Caps the text: 150 shows "99+". The non-zero branch writes the exact number only for
            ' values up to 99.
            If value > 99 Then TCount.Text = "99+"

            If value = 0 Then

                With DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(0)
                    Dim fromcolor = .Color
                    ' Pattern used for every stop: the base value is set to the final colour
                    ' first, then an animation with FillBehavior.Stop plays from the old colour.
                    ' When it ends it releases the property, the base value shows, and the end
                    ' state holds with nothing left running.
                    DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(0).Color = Color.FromArgb(0, 0, 0, 0)
                    .BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(fromcolor, Color.FromArgb(0, 0, 0, 0), TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase}) : End With
                With DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(3)
                    Dim fromcolor = .Color
                    .Color = Color.FromArgb(0, 0, 0, 0)
                    .BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(fromcolor, Color.FromArgb(0, 0, 0, 0), TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase}) : End With

                ' The fade starts from the current opacity rather than a fixed 1.
                Dim fromsize = TCount.Opacity
                TCount.Opacity = 0
                TCount.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(fromsize, 0, TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New ExponentialEase})

                'start anim
                With DirectCast(RectFon.Fill, RadialGradientBrush).GradientStops(0)
                    Dim fromcolor = .Color
                    .Color = Color.FromArgb(0, 0, 0, 0)
                    .BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(fromcolor, Color.FromArgb(0, 0, 0, 0), TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase}) : End With
                ' Only fill stops 0 and 1 fade out; stop 2 already rests at a fully transparent
                ' colour after the non-zero branch.
                With DirectCast(RectFon.Fill, RadialGradientBrush).GradientStops(1)
                    Dim fromcolor = .Color
                    .Color = Color.FromArgb(0, 0, 0, 0)
                    .BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(fromcolor, Color.FromArgb(0, 0, 0, 0), TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase}) : End With

            Else
                If value <= 99 Then TCount.Text = value.ToString

                With DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(0)
                    .Color = Colors.White
                    ' Runs on every non-zero change, even 4 to 5, so each new notification replays
                    ' the entrance from transparent and from white, aqua and green flash colours.
                    .BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromArgb(0, 0, 0, 0), Colors.White, TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase}) : End With
                With DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(3)
                    .Color = Colors.White
                    .BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromArgb(0, 0, 0, 0), Colors.White, TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase}) : End With

                TCount.Opacity = 1
                TCount.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(0, 1, TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase})

                'start anim
                With DirectCast(RectFon.Fill, RadialGradientBrush).GradientStops(0)
                    .Color = Color.FromRgb(10, 94, 102)

                    .BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Colors.White, Color.FromRgb(10, 94, 102), TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase}) : End With
                With DirectCast(RectFon.Fill, RadialGradientBrush).GradientStops(1)
                    .Color = Color.FromRgb(19, 20, 30)
                    .BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Colors.Aqua, Color.FromRgb(19, 20, 30), TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase}) : End With
                With DirectCast(RectFon.Fill, RadialGradientBrush).GradientStops(2)
                    .Color = Color.FromArgb(0, 17, 17, 17)
                    .BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Colors.Green, Color.FromArgb(0, 17, 17, 17), TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {.EasingFunction = New Animation.ExponentialEase}) : End With

            End If

        End Set
    End Property

    Private Sub TopNotifications_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        If NotifCount = 0 Then Exit Sub
        ' Ignored at zero so the hidden badge stays invisible. While a 0.5-second entrance is
        ' still running, its animated value outranks this base value, so orange appears only after
        ' the animation ends.
        DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.Orange
        DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(3).Color = Colors.Orange
        TCount.Foreground = Brushes.White
    End Sub

    Private Sub TopNotifications_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        ' The text colour is reset even at zero, since it may have been whitened before the count
        ' dropped.
        TCount.Foreground = New SolidColorBrush(Color.FromRgb(1, 208, 218))
        If NotifCount = 0 Then Exit Sub
        DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.White
        DirectCast(RectFon.Stroke, LinearGradientBrush).GradientStops(3).Color = Colors.White
    End Sub

    ''' <summary>
    ''' Only EventTypes.Notification is counted. Dispatcher.Invoke runs the increment on the
    ''' control's thread and blocks the caller until the setter returns, so events arriving together
    ''' are applied one at a time.
    ''' </summary>
    Sub onEventReceived(sender As ClientVisio, TypeEvent As Byte)
        If TypeEvent = EventTypes.Notification Then
            Me.Dispatcher.Invoke(Sub() CountNotifications += 1)
        End If
    End Sub
End Class
