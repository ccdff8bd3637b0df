' Draws a round status indicator: an ellipse with a radial-gradient fill, with an optional bold
' caption centred over it, in one of four colour schemes. ColorType is the single state switch.
' Its setter rebuilds the ellipse stroke and fill and, when a caption is present, the caption's
' gradient. getStatText reads the same value to pick one of four caller-supplied strings. The
' caption brush is only assigned when Text is non-empty at the moment ColorType is set, so Text
' must be set before ColorType for the caption to be coloured.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class El_RoundStat
    Inherits Grid

    ''' <summary>
    ''' Background circle; it is added to the grid before the caption so the caption draws on top of
    ''' it.
    ''' </summary>
    Private myFon As Ellipse = New Ellipse
    Private myText As TextBlock
    ''' <summary>
    ''' Current scheme code: 1 red, 2 yellow, 3 green, and anything else (including the default 0)
    ''' gray. getStatText reads it, and only the ColorType setter writes it.
    ''' </summary>
    Private meColor As Byte
    Private meImaIUriOn As String
    Private meImaIUriOff As String

    Public Sub New()
        Me.Children.Add(myFon)
        ' Centred on both axes so the caption sits in the middle of the circle whatever size the
        ' grid is given.
        myText = New TextBlock With {
                .VerticalAlignment = VerticalAlignment.Center,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .FontFamily = New FontFamily("Times New Roman"),
                .FontWeight = FontWeights.Bold}
        Me.Children.Add(myText)
    End Sub

    ''' <summary>
    ''' Changing the text does not restyle it; the gradient foreground is applied only by the
    ''' ColorType setter.
    ''' </summary>
    Public Property Text As String
        Get
            Return myText.Text
        End Get
        Set(value As String)
            myText.Text = value
        End Set
    End Property

    Public Property TextSize As Double
        Get
            Return myText.FontSize
        End Get
        Set(value As Double)
            myText.FontSize = value
        End Set
    End Property

    ''' <summary>
    ''' Four captions indexed by scheme code for getStatText to choose from; this class never copies
    ''' them into the visible TextBlock.
    ''' </summary>
    Public Property StatText_0 As String
    Public Property StatText_1 As String
    Public Property StatText_2 As String
    Public Property StatText_3 As String

    Public ReadOnly Property getStatText As String
        Get
            ' Same mapping as the ColorType setter, so codes 4 to 255 fall through to StatText_0
            ' just like 0; for example, ColorType = 7 returns StatText_0.
            Select Case meColor
                Case 1 'Красный
                    Return StatText_1
                Case 2 'жЁлтый
                    Return StatText_2
                Case 3 'зЕлЁный
                    Return StatText_3
                Case Else ''Серый
                    Return StatText_0
            End Select
        End Get
    End Property

    Public Property ColorType As Byte
        Get
            Return meColor
        End Get
        Set(value As Byte)
            ' The value is stored before any brush is built, so ColorType reads back exactly what
            ' was set, even when it falls into the gray branch.
            meColor = value
            Select Case meColor
                Case 1 'Красный
                    myFon.Stroke = New SolidColorBrush(Color.FromRgb(59, 0, 0))
                    ' Every branch builds the same radial fill: the scheme colour at the centre
                    ' fades to black by offset 0.86, and the last stop extends to the rim, so the
                    ' outer band stays black.
                    Dim myR As New RadialGradientBrush
                    myR.GradientStops.Add(New GradientStop(Color.FromRgb(85, 0, 0), 0.0))
                    myR.GradientStops.Add(New GradientStop(Color.FromRgb(0, 0, 0), 0.86))
                    myFon.Fill = myR
                    ' The caption brush is replaced only when text exists. With an empty caption
                    ' the previous or default foreground is kept, so text set later does not pick
                    ' up this scheme until ColorType is assigned again.
                    If myText.Text <> "" Then
                        ' Vertical gradient from top (0.5,0) to bottom (0.5,1). The brightest stop
                        ' at 0.349 puts a highlight band about a third of the way down the
                        ' letters, with darker stops above and below.
                        Dim myL As New LinearGradientBrush With {.StartPoint = New Point(0.5, 0), .EndPoint = New Point(0.5, 1)}
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(147, 0, 0), 0.0))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(95, 0, 0), 0.109))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(245, 0, 0), 0.349))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(141, 0, 0), 0.581))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(154, 0, 0), 0.783))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(85, 0, 0), 1.0))
                        myText.Foreground = myL
                    End If
                Case 2 'жЁлтый
                    myFon.Stroke = New SolidColorBrush(Color.FromRgb(54, 54, 0))
                    Dim myR As New RadialGradientBrush
                    myR.GradientStops.Add(New GradientStop(Color.FromRgb(85, 85, 0), 0.0))
                    myR.GradientStops.Add(New GradientStop(Color.FromRgb(0, 0, 0), 0.86))
                    myFon.Fill = myR
                    If myText.Text <> "" Then
                        Dim myL As New LinearGradientBrush With {.StartPoint = New Point(0.5, 0), .EndPoint = New Point(0.5, 1)}
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(147, 147, 0), 0.0))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(95, 95, 0), 0.109))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(226, 245, 0), 0.349))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(119, 131, 0), 0.581))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(154, 154, 0), 0.783))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(85, 85, 0), 1.0))
                        myText.Foreground = myL
                    End If
                Case 3 'зЕлЁный
                    myFon.Stroke = New SolidColorBrush(Color.FromRgb(0, 71, 10))
                    Dim myR As New RadialGradientBrush
                    myR.GradientStops.Add(New GradientStop(Color.FromRgb(10, 95, 0), 0.0))
                    myR.GradientStops.Add(New GradientStop(Color.FromRgb(0, 0, 0), 0.86))
                    myFon.Fill = myR
                    If myText.Text <> "" Then
                        Dim myL As New LinearGradientBrush With {.StartPoint = New Point(0.5, 0), .EndPoint = New Point(0.5, 1)}
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(0, 157, 44), 0.0))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(0, 92, 26), 0.109))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(85, 255, 126), 0.349))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(0, 147, 40), 0.581))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(0, 157, 33), 0.783))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(72, 170, 104), 1.0))
                        myText.Foreground = myL
                    End If
                ' Any code other than 1, 2 or 3 lands here, so an out-of-range value shows gray
                ' rather than failing.
                Case Else ' 0 - Серый
                    myFon.Stroke = New SolidColorBrush(Color.FromRgb(65, 65, 65))
                    Dim myR As New RadialGradientBrush
                    myR.GradientStops.Add(New GradientStop(Color.FromRgb(95, 95, 95), 0.0))
                    myR.GradientStops.Add(New GradientStop(Color.FromRgb(0, 0, 0), 0.86))
                    myFon.Fill = myR
                    If myText.Text <> "" Then
                        Dim myL As New LinearGradientBrush With {.StartPoint = New Point(0.5, 0), .EndPoint = New Point(0.5, 1)}
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(163, 163, 163), 0.0))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(108, 108, 108), 0.109))
                        ' Gray uses pure white for its highlight stop, where the coloured schemes
                        ' use a bright tint of their own hue.
                        myL.GradientStops.Add(New GradientStop(Colors.White, 0.349))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(154, 154, 154), 0.581))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(167, 167, 167), 0.783))
                        myL.GradientStops.Add(New GradientStop(Color.FromRgb(95, 95, 95), 1.0))
                        myText.Foreground = myL
                    End If

            End Select
        End Set
    End Property

End Class
