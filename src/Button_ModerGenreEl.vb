''' <summary>
''' A clickable Grid drawn as a bordered panel with a black-to-gray vertical gradient and a
''' centered, wrapping, bold white title. Hovering lightens the lower gradient stop, and leaving
''' restores it. ColorEl picks the border color from a fixed four-color palette, and Title reads and
''' writes the text block.
''' </summary>
Public Class Button_ModerGenreEl
    Inherits Grid
    Private myFirstBorder As Border
    Public myTitle As TextBlock
    ''' <summary>
    ''' Starts at 1 to match the red border the constructor draws. setColor only runs when ColorEl
    ''' is assigned.
    ''' </summary>
    Private myColor As Byte = 1
    Public Sub New()
        Me.Cursor = Cursors.Hand
        myFirstBorder = New Border With {
                                          .BorderThickness = New Thickness(3)
                                          }
        ' Same red as case 1 in setColor, so the starting look agrees with `myColor = 1`.
        myFirstBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(156, 0, 0))


        myFirstBorder.Background = New LinearGradientBrush With {
            .EndPoint = New Point(0.5, 1),
            .StartPoint = New Point(0.5, 0),
            .GradientStops = New GradientStopCollection From {
                    New GradientStop(Colors.Black, 0),
                    New GradientStop(Color.FromRgb(89, 89, 89), 1)
                }
            }
        Me.Children.Add(myFirstBorder)
        myTitle = New TextBlock With {
            .TextWrapping = TextWrapping.Wrap,
            .Foreground = Brushes.White,
            .VerticalAlignment = VerticalAlignment.Center,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .FontFamily = New FontFamily("Georgia"),
            .FontSize = getVSize(14),
            .Margin = New Thickness(20, 5, 20, 5),
            .FontWeight = FontWeights.Bold
        }
        myFirstBorder.Child = myTitle
    End Sub

    Private Sub Button_AddMaterialsEl_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' Changes stop index 1 of the existing brush in place. This depends on Background still
        ' being the two-stop, unfrozen LinearGradientBrush built in the constructor.
        CType(myFirstBorder.Background, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(135, 135, 135)
    End Sub

    Private Sub Button_AddMaterialsEl_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        ' Restores exactly the stop color the constructor set.
        CType(myFirstBorder.Background, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(89, 89, 89)
    End Sub

    Public Property ColorEl As Byte
        Get
            Return myColor
        End Get
        Set(value As Byte)
            myColor = value
            setColor()
        End Set
    End Property

    Private Sub setColor()
        ' 1 gives red, 2 gives yellow, 3 gives green, and any other byte gives blue. For example,
        ' 0 or 7 both end up blue.
        Select Case myColor
            Case 1
                myFirstBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(156, 0, 0))
            Case 2
                myFirstBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(156, 156, 0))
            Case 3
                myFirstBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(0, 156, 0))
            Case Else
                myFirstBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(0, 0, 156))
        End Select
    End Sub


    Property Title As String
        Get
            Return myTitle.Text
        End Get
        Set(value As String)
            myTitle.Text = value
        End Set
    End Property
End Class
