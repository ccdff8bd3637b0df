' A selectable WPF item that shows a name over a top line, a dot, two arrows and a background, and
' animates them from code on hover. Mouse enter and leave call Animation_On and Animation_Off, but
' only while IsSelected is false; setting IsSelected itself only recolours the top line and swaps
' the cursor. ColorType, 1 by default, picks one of five tints for the dot, the name gradient, the
' background and the arrows. The on-animations hold their end values, while the off-animations
' stop and fall back to base values that are assigned right after them.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Public Class El_PRSelectItem
    Sub New()
        ' Any ColorType outside 1–5 falls through both Select Case blocks in Animation_On to the
        ' transparent fallbacks.
        ColorType = 1
        InitializeComponent()
    End Sub
    Private _PRName As String
    Public Property ColorType As Byte
    ''' <summary>
    ''' Nothing in this class reads PRNumber; it is only stored.
    ''' </summary>
    Public Property PRNumber As Byte
    ''' <summary>
    ''' The setter runs no animation. Because the hover handlers skip selected items, whatever hover
    ''' look is showing when this is set stays until the item is deselected and hovered or left
    ''' again, unless a caller runs the public Animation_On or Animation_Off directly.
    ''' </summary>
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            If value Then
                ' CType throws InvalidCastException unless the stroke is a RadialGradientBrush,
                ' and the brush needs at least two stops.
                CType(TopLine.Stroke, RadialGradientBrush).GradientStops(1).Color = Colors.Orange
                Cursor = Cursors.Arrow
            Else
                CType(TopLine.Stroke, RadialGradientBrush).GradientStops(1).Color = Colors.White
                Cursor = Cursors.Hand
            End If
        End Set
    End Property
    Private _isSelected As Boolean
    Public Property PRName As String
        Get
            Return _PRName
        End Get
        Set(value As String)
            _PRName = value
            ' The setter also writes the text block, so the name must be assigned through this
            ' property to appear.
            PRNameBlock.Text = value
        End Set
    End Property

    Private Sub El_PRSelectItem_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
        ' Both handlers do nothing for a selected item, so a selected item does not react to
        ' hover.
        If Not IsSelected Then Animation_On()
    End Sub
    Private Sub El_PRSelectItem_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
        If Not IsSelected Then Animation_Off()
    End Sub
    Public Sub Animation_Off()
        ' FillBehavior.Stop drops each animated value when it ends, which is why the base values
        ' are assigned right after each BeginAnimation below.
        Dim fonColor As New ColorAnimationUsingKeyFrames With {.Duration = TimeSpan.FromSeconds(0.5), .FillBehavior = FillBehavior.Stop}
        fonColor.KeyFrames.Add(New LinearColorKeyFrame(Colors.LightGray, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.3))))
        ' The outer dot stop passes through LightGray at 0.3 s and fades to transparent black by
        ' 0.5 s, starting from whatever colour is currently showing.
        fonColor.KeyFrames.Add(New LinearColorKeyFrame(Color.FromArgb(0, 0, 0, 0), KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.5))))

        Dim gradient As New ColorAnimationUsingKeyFrames With {.Duration = TimeSpan.FromSeconds(0.5), .FillBehavior = FillBehavior.Stop}
        gradient.KeyFrames.Add(New LinearColorKeyFrame(Color.FromRgb(110, 110, 110), KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.2))))
        gradient.KeyFrames.Add(New LinearColorKeyFrame(Color.FromArgb(0, 0, 0, 0), KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.5))))
        CType(DotTop.Fill, RadialGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, fonColor)
        CType(DotTop.Fill, RadialGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, gradient)
        ' While an animation runs, these assignments only change the base value and not what is
        ' drawn. When the animation stops, the stop already holds the same transparent colour, so
        ' there is no visible jump.
        CType(DotTop.Fill, RadialGradientBrush).GradientStops(0).Color = Color.FromArgb(0, 0, 0, 0)
        CType(DotTop.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromArgb(0, 0, 0, 0)

        ' The top line shrinks to 0 over 0.5 s while the dot returns to getVSize(10) over 0.6 s.
        ' Each base width is then set to its end value for the same reason as the stops above.
        TopLine.BeginAnimation(Rectangle.WidthProperty, New System.Windows.Media.Animation.DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.5))) With {.EasingFunction = New CircleEase, .FillBehavior = FillBehavior.Stop})
        DotTop.BeginAnimation(Rectangle.WidthProperty, New System.Windows.Media.Animation.DoubleAnimation(getVSize(10), New Duration(TimeSpan.FromSeconds(0.6))) With {.EasingFunction = New CircleEase, .FillBehavior = FillBehavior.Stop})
        TopLine.Width = 0
        DotTop.Width = getVSize(10)

        ' Both arrows get 0 here, while Animation_On passes ColorType.
        LeftArrow.SetAnimatedColor(0)
        RightArrow.SetAnimatedColor(0)

        CType(PRNameBlock.Foreground, System.Windows.Media.LinearGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, New System.Windows.Media.Animation.ColorAnimation(Color.FromRgb(170, 170, 170), New Duration(TimeSpan.FromSeconds(0.5)), System.Windows.Media.Animation.FillBehavior.Stop))
        CType(PRNameBlock.Foreground, System.Windows.Media.LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New System.Windows.Media.Animation.ColorAnimation(Color.FromRgb(200, 200, 200), New Duration(TimeSpan.FromSeconds(0.5)), System.Windows.Media.Animation.FillBehavior.Stop))
        CType(PRNameBlock.Foreground, System.Windows.Media.LinearGradientBrush).GradientStops(2).BeginAnimation(GradientStop.ColorProperty, New System.Windows.Media.Animation.ColorAnimation(Color.FromRgb(180, 180, 180), New Duration(TimeSpan.FromSeconds(0.5)), System.Windows.Media.Animation.FillBehavior.Stop))
        ' The base values match the animation targets, so the name settles on the grey gradient
        ' 170, 200, 180.
        CType(PRNameBlock.Foreground, System.Windows.Media.LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(170, 170, 170)
        CType(PRNameBlock.Foreground, System.Windows.Media.LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(200, 200, 200)
        CType(PRNameBlock.Foreground, System.Windows.Media.LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(180, 180, 180)
        CType(FonDescr.Fill, LinearGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(50, 50, 50), New Duration(TimeSpan.FromSeconds(0.5)), FillBehavior.Stop))
        ' The background returns to the dark grey 50, 50, 50.
        CType(FonDescr.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(50, 50, 50)
    End Sub
    Public Sub Animation_On()
        ' With no FillBehavior set, the default HoldEnd keeps these end values until Animation_Off
        ' starts new animations on the same properties.
        Dim gradient As New ColorAnimationUsingKeyFrames With {.Duration = TimeSpan.FromSeconds(0.5)}
        gradient.KeyFrames.Add(New LinearColorKeyFrame(Colors.LightGray, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.2))))
        gradient.KeyFrames.Add(New LinearColorKeyFrame(Colors.Black, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.5))))

        Dim fonColor As New ColorAnimationUsingKeyFrames With {.Duration = TimeSpan.FromSeconds(0.5)}
        ' The outer dot stop first moves to mid grey at 0.3 s, then to the tint chosen below at
        ' 0.5 s.
        fonColor.KeyFrames.Add(New LinearColorKeyFrame(Color.FromRgb(110, 110, 110), KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.3))))
        Dim fonToColor As New Color
        ' Only 1–5 pick a tint here. Any other ColorType leaves fonToColor as a default
        ' Color, so the dot's outer stop ends fully transparent.
        Select Case ColorType
            Case 1
                fonToColor = Color.FromRgb(255, 220, 220)
            Case 2
                fonToColor = Color.FromRgb(245, 245, 220)
            Case 3
                fonToColor = Color.FromRgb(220, 255, 220)
            Case 4
                fonToColor = Color.FromRgb(220, 220, 255)
            Case 5
                fonToColor = Color.FromRgb(250, 220, 250)
        End Select
        ' Color is a value type, so the key frame keeps its own copy. Reusing fonToColor for the
        ' background below does not change this frame.
        fonColor.KeyFrames.Add(New LinearColorKeyFrame(fonToColor, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.5))))

        ' BeginAnimation replaces any running Animation_Off animation and starts from the colour
        ' currently shown, so a quick leave and re-enter does not snap.
        CType(DotTop.Fill, RadialGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, gradient)
        CType(DotTop.Fill, RadialGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, fonColor)

        ' ActualWidth is read once here. If the control is resized later, the top line keeps the
        ' old width.
        TopLine.BeginAnimation(Rectangle.WidthProperty, New System.Windows.Media.Animation.DoubleAnimation(Me.ActualWidth, New Duration(TimeSpan.FromSeconds(0.6))) With {.EasingFunction = New CircleEase})
        DotTop.BeginAnimation(Rectangle.WidthProperty, New System.Windows.Media.Animation.DoubleAnimation(getVSize(30), New Duration(TimeSpan.FromSeconds(0.6))) With {.EasingFunction = New CircleEase})
        LeftArrow.SetAnimatedColor(ColorType)
        RightArrow.SetAnimatedColor(ColorType)

        Dim colorFrom As Color
        Dim colorTo As Color
        Dim colorTo2 As Color
        ' Only 1–5 set colours here. Any other value leaves the three text stops and the
        ' background ending at transparent black.
        Select Case ColorType
            ' Example: with ColorType 3, the dot's outer stop ends at 220, 255, 220, the name
            ' gradient goes to 139, 216, 167, then 67, 156, 116, then 41, 212, 80, and the
            ' background goes to 0, 30, 25.
            Case 1
                fonToColor = Color.FromRgb(30, 15, 0)
                colorFrom = Color.FromRgb(216, 156, 139)
                colorTo = Color.FromRgb(156, 67, 67)
                colorTo2 = Color.FromRgb(212, 57, 41)
            Case 2
                fonToColor = Color.FromRgb(30, 27, 0)
                colorFrom = Color.FromRgb(184, 216, 139)
                colorTo = Color.FromRgb(148, 156, 67)
                colorTo2 = Color.FromRgb(212, 212, 41)
            Case 3
                fonToColor = Color.FromRgb(0, 30, 25)
                colorFrom = Color.FromRgb(139, 216, 167)
                colorTo = Color.FromRgb(67, 156, 116)
                colorTo2 = Color.FromRgb(41, 212, 80)
            Case 4
                fonToColor = Color.FromRgb(0, 25, 30)
                colorFrom = Color.FromRgb(139, 216, 202)
                colorTo = Color.FromRgb(67, 156, 139)
                colorTo2 = Color.FromRgb(41, 212, 181)
            Case 5
                fonToColor = Color.FromRgb(25, 0, 30)
                colorFrom = Color.FromRgb(149, 139, 216)
                colorTo = Color.FromRgb(83, 67, 156)
                colorTo2 = Color.FromRgb(181, 41, 212)
        End Select

        ' Each name stop moves from its current colour to the tint over 0.5 s and holds it.
        CType(PRNameBlock.Foreground, System.Windows.Media.LinearGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, New System.Windows.Media.Animation.ColorAnimation(colorFrom, New Duration(TimeSpan.FromSeconds(0.5))))
        CType(PRNameBlock.Foreground, System.Windows.Media.LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New System.Windows.Media.Animation.ColorAnimation(colorTo, New Duration(TimeSpan.FromSeconds(0.5))))
        CType(PRNameBlock.Foreground, System.Windows.Media.LinearGradientBrush).GradientStops(2).BeginAnimation(GradientStop.ColorProperty, New System.Windows.Media.Animation.ColorAnimation(colorTo2, New Duration(TimeSpan.FromSeconds(0.5))))
        ' fonToColor now holds the dark background shade from the second Select Case, not the dot
        ' tint.
        CType(FonDescr.Fill, LinearGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(fonToColor, New Duration(TimeSpan.FromSeconds(0.5))))
    End Sub
End Class
