' Two rounded borders share one grid cell, and the title border is added last, so it covers the
' count border. Both start with a right margin of 92, which leaves a 92 px strip at the right of
' the grid empty. On hover, the count border's margin animates to zero so it extends under and
' past the title border into that strip, where its right-aligned count text appears. At the same
' time, the title border's lower background colour fades to a dark tint. ColorEl picks one of four
' palettes for the edges, the count fill and that hover tint: 1 red, 2 yellow, 3 green, anything
' else blue.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Input

Public Class Button_AddMaterialsEl
    Inherits Grid

    Private ReadOnly myFirstBorder As Border
    Private ReadOnly mySecondBorder As Border

    ''' <summary>
    ''' Public fields, so callers can also set the text directly; Title and SetCountItem read and
    ''' write the same Text values.
    ''' </summary>
    Public myTitle As TextBlock
    Public myCountItem As TextBlock

    ''' <summary>
    ''' The default of 1 matches the red palette the constructor builds, so SetColor need not run
    ''' until ColorEl is assigned.
    ''' </summary>
    Private myColor As Byte = 1

    Public Sub New()
        Me.Cursor = Cursors.Hand

        ' The margin equals the title border's, so both have identical bounds and this border
        ' stays hidden under the other until hover.
        mySecondBorder = New Border With {.BorderThickness = New Thickness(3),
                                          .CornerRadius = New CornerRadius(20),
                                          .Margin = New Thickness(0, 0, 92, 0)}
        mySecondBorder.Background = New SolidColorBrush(Color.FromRgb(255, 135, 135))
        mySecondBorder.BorderBrush = New LinearGradientBrush With {
        .EndPoint = New Point(0.5, 1),
        .StartPoint = New Point(0.5, 0),
        .GradientStops = New GradientStopCollection From {
            New GradientStop(Color.FromRgb(25, 43, 122), 0),
            New GradientStop(Color.FromRgb(156, 0, 0), 1)
        }}
        Children.Add(mySecondBorder)

        ' A width of 80 plus the right margin of 5 is 85, which fits inside the 92 px strip that
        ' the hover reveals.
        myCountItem = New TextBlock With {.TextWrapping = TextWrapping.Wrap,
                                          .Foreground = Brushes.Black,
                                          .VerticalAlignment = VerticalAlignment.Center,
                                          .HorizontalAlignment = HorizontalAlignment.Right,
                                          .FontFamily = New FontFamily("Georgia"),
                                          .FontSize = getVSize(14),
                                          .FontWeight = FontWeights.Bold,
                                          .Width = 80,
                                          .Margin = New Thickness(0, 0, 5, 0),
                                          .TextAlignment = TextAlignment.Center}
        mySecondBorder.Child = myCountItem

        myFirstBorder = New Border With {
            .BorderThickness = New Thickness(3),
            .CornerRadius = New CornerRadius(20),
            .Margin = New Thickness(0, 0, 92, 0)
        }
        myFirstBorder.BorderBrush = New LinearGradientBrush With {
        .EndPoint = New Point(0.5, 1),
        .StartPoint = New Point(0.5, 0),
        .GradientStops = New GradientStopCollection From {
            New GradientStop(Color.FromRgb(25, 43, 122), 0),
            New GradientStop(Color.FromRgb(156, 0, 0), 1)
        }}
        ' Stop 1, the bottom colour, is the only part the hover handlers animate. Its starting
        ' 89,89,89 is also the colour the leave animation returns to.
        myFirstBorder.Background = New LinearGradientBrush With {
        .EndPoint = New Point(0.5, 1),
        .StartPoint = New Point(0.5, 0),
        .GradientStops = New GradientStopCollection From {
            New GradientStop(Colors.Black, 0),
            New GradientStop(Color.FromRgb(89, 89, 89), 1)
        }}
        Children.Add(myFirstBorder)

        myTitle = New TextBlock With {.TextWrapping = TextWrapping.Wrap,
                                      .Foreground = Brushes.White,
                                      .VerticalAlignment = VerticalAlignment.Center,
                                      .HorizontalAlignment = HorizontalAlignment.Center,
                                      .FontFamily = New FontFamily("Georgia"),
                                      .FontSize = getVSize(14),
                                      .Margin = New Thickness(20, 5, 20, 5),
                                      .FontWeight = FontWeights.Bold}
        myFirstBorder.Child = myTitle
    End Sub

#Region "Events"
    Private Sub Button_AddMaterialsEl_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Select Case myColor
            ' With no From value, each animation starts from the stop's current colour, so a quick
            ' enter and leave reverses smoothly. For example, ColorEl = 3 fades the bottom to
            ' 0,100,0 over half a second, and 0 or 4 take the blue case.
            Case 1 : CType(myFirstBorder.Background, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(100, 0, 0), TimeSpan.FromSeconds(0.5)))
            Case 2 : CType(myFirstBorder.Background, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(100, 100, 0), TimeSpan.FromSeconds(0.5)))
            Case 3 : CType(myFirstBorder.Background, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(0, 100, 0), TimeSpan.FromSeconds(0.5)))
            Case Else : CType(myFirstBorder.Background, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(Color.FromRgb(0, 0, 100), TimeSpan.FromSeconds(0.5)))
        End Select

        ' ExponentialEase defaults to EaseOut, so the strip opens quickly and then slows.
        Dim MarginAnim As New ThicknessAnimation With {.To = New Thickness(0, 0, 0, 0),
                                                       .EasingFunction = New ExponentialEase(),
                                                       .Duration = TimeSpan.FromSeconds(0.5)}
        ' After finishing, the animation keeps holding Margin. An assignment to
        ' mySecondBorder.Margin in code after the first hover would therefore not show.
        mySecondBorder.BeginAnimation(FrameworkElement.MarginProperty, MarginAnim)
    End Sub
    Private Sub Button_AddMaterialsEl_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Dim FrontAnim As New ColorAnimation(Color.FromRgb(89, 89, 89), TimeSpan.FromSeconds(0.5))
        CType(myFirstBorder.Background, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, FrontAnim)
        ' Back to the right margin of 92, which slides the count border under the title border
        ' again.
        Dim MarginAnim As New ThicknessAnimation With {.To = New Thickness(0, 0, 92, 0),
                                                       .EasingFunction = New ExponentialEase(),
                                                       .Duration = TimeSpan.FromSeconds(0.5)}
        mySecondBorder.BeginAnimation(FrameworkElement.MarginProperty, MarginAnim)
    End Sub
#End Region

#Region "Property"
    ''' <summary>
    ''' The setter applies the palette at once. The hover tint is chosen from myColor on the next
    ''' enter, so a change made while hovered shows its tint only after the pointer re-enters.
    ''' </summary>
    Public Property ColorEl As Byte
        Get
            Return myColor
        End Get
        Set
            myColor = Value
            SetColor()
        End Set
    End Property
    ''' <summary>
    ''' Replaces the count fill with a new brush and recolours the bottom stop of both edge brushes,
    ''' leaving their top stop at 25,43,122. For example, 2 gives fill 255,255,135 and bottom edges
    ''' 156,156,0.
    ''' </summary>
    Private Sub SetColor()
        Select Case myColor
            Case 1
                mySecondBorder.Background = New SolidColorBrush(Color.FromRgb(255, 135, 135))
                CType(mySecondBorder.BorderBrush, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(156, 0, 0)
                CType(myFirstBorder.BorderBrush, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(156, 0, 0)
            Case 2
                mySecondBorder.Background = New SolidColorBrush(Color.FromRgb(255, 255, 135))
                CType(mySecondBorder.BorderBrush, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(156, 156, 0)
                CType(myFirstBorder.BorderBrush, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(156, 156, 0)
            Case 3
                mySecondBorder.Background = New SolidColorBrush(Color.FromRgb(135, 255, 135))
                CType(mySecondBorder.BorderBrush, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 156, 0)
                CType(myFirstBorder.BorderBrush, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 156, 0)
            Case Else
                mySecondBorder.Background = New SolidColorBrush(Color.FromRgb(135, 135, 255))
                CType(mySecondBorder.BorderBrush, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 0, 156)
                CType(myFirstBorder.BorderBrush, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 0, 156)
        End Select
    End Sub

    Public Property Title As String
        Get
            Return myTitle.Text
        End Get
        Set(value As String)
            myTitle.Text = value
        End Set
    End Property
    Public Property SetCountItem As String
        Get
            Return myCountItem.Text
        End Get
        Set(value As String)
            myCountItem.Text = value
        End Set
    End Property
#End Region

End Class
