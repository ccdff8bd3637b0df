' A black grid button that shows a wrapped label, a round status lamp at the right and a thin
' gradient border. The border's middle stop turns sea green while the pointer is over the control.
' Click is raised only when the left button is pressed and then released inside the control
' without the pointer leaving in between. ClickView carries that state from the press handler to
' the release handler and is cleared on leave. StatusCheck recolours only the lamp's centre stop:
' 1, 2 and 3 give blue, green and red, and any other value gives gray.
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows

Public Class ButtonType2
    Inherits Grid

    Private ReadOnly myText As TextBlock
    ''' <summary>
    ''' Lamp colours for the status codes. StatusCheck copies one of them into the lamp at the
    ''' moment it is set, so a colour assigned to these fields later shows only after the next set.
    ''' </summary>
    Private myStatusOK As Color
    Private myStatusNO As Color
    Private myStatusOFF As Color
    Private myStatusWAIT As Color
    ''' <summary>
    ''' Holds the last code assigned, including codes outside 1 to 3. The getter returns such a code
    ''' unchanged even though the lamp shows gray for it.
    ''' </summary>
    Private myStatus As Byte = 0
    Private ReadOnly RIndicator As Shapes.Rectangle
    Private ReadOnly myBorder As Shapes.Rectangle
    ''' <summary>
    ''' Set by a press, and cleared by a release or by the pointer leaving, so one press yields at
    ''' most one Click.
    ''' </summary>
    Private ClickView As Boolean = False

    Public Sub New()
        Me.Background = Brushes.Black
        Me.Cursor = Input.Cursors.Hand

        myStatusOK = Colors.Green
        myStatusNO = Colors.Red
        myStatusOFF = Colors.Gray
        myStatusWAIT = Colors.Blue

        ' The rectangle has no size, so it stretches over the whole cell. Being the first child,
        ' it is drawn beneath the lamp and the label. Stop index 1, at offset 0.5, is the one the
        ' hover handlers recolour directly without animation.
        myBorder = New Shapes.Rectangle With {.Stroke = New LinearGradientBrush With {.EndPoint = New Windows.Point(0, 0.5),
                                              .StartPoint = New Windows.Point(1, 0.5),
                                              .GradientStops = New GradientStopCollection From {
                                                 New GradientStop(Colors.Black, 0),
                                                 New GradientStop(Colors.Gainsboro, 0.5),
                                                 New GradientStop(Colors.Black, 1)}
                                              }}
        Children.Add(myBorder)

        ' A radius of 50 on a 25 square renders as a circle. GradientStops(1) is the status stop at
        ' offset 0, the centre, because the index follows list order rather than offset. Until
        ' StatusCheck is first set the centre shows the gray that 0 maps to.
        RIndicator = New Shapes.Rectangle With {.HorizontalAlignment = HorizontalAlignment.Right,
                                                   .VerticalAlignment = VerticalAlignment.Center,
                                                   .Margin = New Thickness(0, 1, 5, 1),
                                                   .Width = 25,
                                                   .Height = 25,
                                                   .RadiusX = 50,
                                                   .RadiusY = 50,
                                                   .Stroke = New SolidColorBrush(Color.FromRgb(23, 23, 23)),
                                                   .Fill = New RadialGradientBrush With {.GradientStops = New GradientStopCollection From
                                                       {
                                                       New GradientStop(Colors.Black, 0.9),
                                                       New GradientStop(myStatusOFF, 0)
                                                       }
                                                       }
                                               }
        Children.Add(RIndicator)


        ' The right margin of 35 keeps the text clear of the lamp, which takes 25 plus its 5 right
        ' margin, leaving a 5 gap.
        myText = New TextBlock With {.Margin = New Thickness(5, 1, 35, 1),
                                     .TextAlignment = TextAlignment.Center,
                                     .VerticalAlignment = VerticalAlignment.Center,
                                     .FontSize = getVSize(15),
                                     .FontFamily = New Media.FontFamily("Book Antiqua"),
                                     .TextWrapping = TextWrapping.Wrap,
                                     .Foreground = New SolidColorBrush(Color.FromRgb(226, 226, 226))
                                    }
        Children.Add(myText)
    End Sub

#Region "Invent"

    Public Event Click(sender As ButtonType2)
    Private Sub OnOffButton1_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ClickView = True
    End Sub
    Private Sub OnOffButton1_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        ' Setting the flag back to False before raising means a second release without a new press
        ' raises nothing.
        If ClickView = True Then
            ClickView = Not ClickView
            RaiseEvent Click(Me)
        End If
    End Sub

    Private Sub ButtonType2_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
        CType(myBorder.Stroke, LinearGradientBrush).GradientStops(1).Color = Colors.SeaGreen
    End Sub
    Private Sub ButtonType2_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
        CType(myBorder.Stroke, LinearGradientBrush).GradientStops(1).Color = Colors.Gainsboro
        ' Pressing, dragging out, coming back and releasing therefore gives no Click.
        ClickView = False
    End Sub

    Public Property StatusCheck As Byte
        Get
            Return myStatus
        End Get
        Set
            myStatus = Value
            ' For example, StatusCheck = 2 paints the centre green, while 0 or 7 both fall to the
            ' gray case.
            Select Case myStatus
                Case 1 : CType(RIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = myStatusWAIT
                Case 2 : CType(RIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = myStatusOK
                Case 3 : CType(RIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = myStatusNO
                Case Else : CType(RIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = myStatusOFF
            End Select
        End Set
    End Property

    Public Property TextDecsr As String
        Get
            Return myText.Text
        End Get
        Set(value As String)
            myText.Text = value
        End Set
    End Property

#End Region

End Class
