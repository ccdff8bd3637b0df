' Animates the colour scheme of a selectable arrow element: one call to SetAnimatedColor retargets
' the first gradient stop of the border and background fills and the second stop of the arrow's
' stroke and fill. Types 1 to 5 each pick a coloured pair and turn the arrow white, while any
' other value fades the panels to black and the arrow to grey. Every animation runs for TimeAnim
' seconds and starts from the colour currently shown, so repeated calls blend from one scheme into
' the next.
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Public Class D_El_SelectArrow
    ''' <summary>
    ''' Duration in seconds of every colour animation; it is read on each call, so a change applies
    ''' from the next SetAnimatedColor.
    ''' </summary>
    Public TimeAnim As Double = 0.5
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().

    End Sub
    Public Sub SetAnimatedColor(Type As Byte)
        ' Only stop 0 of each brush is animated; both fills must be LinearGradientBrush or the
        ' cast throws.
        Dim b1 As GradientStop = CType(BorderP.Fill, LinearGradientBrush).GradientStops(0)
        Dim b2 As GradientStop = CType(BackP.Fill, LinearGradientBrush).GradientStops(0)
        Select Case Type
            Case 1
                b1.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(175, 0, 255), TimeSpan.FromSeconds(TimeAnim)))
                b2.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Colors.Red, TimeSpan.FromSeconds(TimeAnim)))
            Case 2
                b1.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(104, 0, 255), TimeSpan.FromSeconds(TimeAnim)))
                b2.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Colors.Yellow, TimeSpan.FromSeconds(TimeAnim)))
            Case 3
                b1.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(0, 197, 255), TimeSpan.FromSeconds(TimeAnim)))
                b2.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(0, 255, 70), TimeSpan.FromSeconds(TimeAnim)))
            Case 4
                b1.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(30, 30, 255), TimeSpan.FromSeconds(TimeAnim)))
                b2.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(0, 220, 255), TimeSpan.FromSeconds(TimeAnim)))
            Case 5
                b1.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(255, 0, 255), TimeSpan.FromSeconds(TimeAnim)))
                b2.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(93, 0, 255), TimeSpan.FromSeconds(TimeAnim)))
            Case Else
                ' FillBehavior.Stop releases the stop once the fade ends, and the local Color set
                ' just below keeps it black afterwards, so the resting colour is a base value
                ' rather than one held by an animation.
                b1.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Colors.Black, TimeSpan.FromSeconds(TimeAnim), FillBehavior.Stop))
                b2.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Colors.Black, TimeSpan.FromSeconds(TimeAnim), FillBehavior.Stop))
                b1.Color = Colors.Black
                b2.Color = Colors.Black
                CType(ArrowP.Stroke, RadialGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(68, 68, 68), TimeSpan.FromSeconds(TimeAnim), FillBehavior.Stop))
                CType(ArrowP.Fill, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(120, 120, 120), TimeSpan.FromSeconds(TimeAnim), FillBehavior.Stop))
                CType(ArrowP.Stroke, RadialGradientBrush).GradientStops(1).Color = Color.FromRgb(68, 68, 68)
                CType(ArrowP.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(120, 120, 120)
        End Select

        ' A Byte converts to Boolean as nonzero, so any Type other than 0, including values above
        ' 5 that took Case Else, replaces the grey arrow animations just started with a fade to
        ' white.
        If Type Then
            CType(ArrowP.Stroke, RadialGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Colors.White, TimeSpan.FromSeconds(TimeAnim)))
            CType(ArrowP.Fill, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Colors.White, TimeSpan.FromSeconds(TimeAnim)))
        End If
    End Sub
End Class
