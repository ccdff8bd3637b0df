' Shows a rounded dark panel with a spinning icon and a vertical list of timed text messages, each
' keyed by an ID. SetMessage adds or refreshes a message and fades the panel in. A one-second
' DispatcherTimer counts each message's lifetime down and calls RemoveMessage at zero. When the
' last message goes, Hide reveals a "completed" label and fades the panel out. Download progress
' events feed a "Download" message that is refreshed while progress keeps arriving and removed on
' completion.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Public Class DownEl
    Inherits Grid

    Private timeUp As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Two dictionaries share the same keys: one holds each message's remaining lifetime in timer
    ''' ticks (seconds), the other its TextBlock in StackMessages. SetMessage and RemoveMessage
    ''' update both together.
    ''' </summary>
    Private MessageDBuffer As New Concurrent.ConcurrentDictionary(Of String, Integer)
    Private MessageElBuffer As New Concurrent.ConcurrentDictionary(Of String, TextBlock)
    Private RotateStoryboard As New Storyboard

    Private myRect As Rectangle
    Private myImage As Image
    Private StackMessages As StackPanel
    Private myComplitedText As TextBlock

    Private meText As String = ""
    Private mePercentLoad As Integer = 0


    Public Sub New()
        ' El Frame window
        ' Прямоугольник
        myRect = New Rectangle With {.RadiusX = 10, .RadiusY = 10}
        myRect.Fill = New LinearGradientBrush With {
                    .EndPoint = New System.Windows.Point(0.5, 1),
                    .StartPoint = New System.Windows.Point(0.5, 0),
                    .GradientStops = New GradientStopCollection From {New GradientStop(Color.FromRgb(52, 52, 52), 0),
                                                                      New GradientStop(Color.FromRgb(26, 26, 26), 0.25),
                                                                      New GradientStop(Color.FromRgb(26, 26, 26), 0.75),
                                                                      New GradientStop(Color.FromRgb(52, 52, 52), 1)}
                    }
        myRect.Stroke = New LinearGradientBrush With {
                .EndPoint = New System.Windows.Point(0.5, 1),
                .StartPoint = New System.Windows.Point(0.5, 0),
                .GradientStops = New GradientStopCollection From {New GradientStop(Colors.White, 0),
                                                                  New GradientStop(Colors.Black, 1)}
                    }
        Me.Children.Add(myRect)

        ' Условное изображение
        myImage = New Image With {
            .Width = 40,
            .Height = getVSize(40),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Center,
            .Stretch = Stretch.Fill,
            .Margin = New Thickness(10, 10, 0, 10),
            .Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri("/TalmeLin;component/Images/Design/Download.png", UriKind.Relative))
        }
        Me.Children.Add(myImage)

        ' Стак для сообщений
        StackMessages = New StackPanel With {
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(70, 10, 10, 10)
        }
        Grid.SetColumn(StackMessages, 1)
        Me.Children.Add(StackMessages)

        ' Слово загружено

        myComplitedText = New TextBlock With {
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center,
            .FontWeight = FontWeights.Bold,
            .FontFamily = New FontFamily("Times New Roman"),
            .FontSize = getVSize(16),
            .TextWrapping = TextWrapping.Wrap,
            .Foreground = New SolidColorBrush(Color.FromRgb(235, 255, 240)),
            .Text = "Завершено!",
            .Visibility = Visibility.Collapsed
        }
        Grid.SetColumn(myComplitedText, 1)
        Me.Children.Add(myComplitedText)

        ' Добавляем вращение на наше изображение
        Dim imageRotate As New System.Windows.Media.RotateTransform()
        Dim rotateAnimation As New DoubleAnimation With {
                .From = 0,
                .To = 360,
                .Duration = TimeSpan.FromSeconds(2),
                .RepeatBehavior = RepeatBehavior.Forever
                }

        ' Centering the transform origin makes the icon spin about its middle, one full turn every
        ' two seconds, forever. The animation starts at once through BeginAnimation and is also
        ' put into RotateStoryboard, which Show begins and Hide's completion stops.
        myImage.RenderTransformOrigin = New System.Windows.Point(0.5, 0.5)
        myImage.RenderTransform = imageRotate
        imageRotate.BeginAnimation(Media.RotateTransform.AngleProperty, rotateAnimation)
        Storyboard.SetTarget(rotateAnimation, imageRotate)
        Storyboard.SetTargetProperty(rotateAnimation, New PropertyPath(Media.RotateTransform.AngleProperty))
        RotateStoryboard.Children.Add(rotateAnimation)


        ' Инициализация таймера
        timeUp = New System.Windows.Threading.DispatcherTimer With {
            .Interval = New TimeSpan(0, 0, 0, 1)
        }
        ' The timer starts in the constructor and keeps ticking for the life of the element, even
        ' when no messages exist.
        AddHandler timeUp.Tick, AddressOf TimerUp_tick
        timeUp.Start()

        ' Подписка на событие изменения процентов загрузки файла
        AddHandler FSWebPercentDownloadChanged, AddressOf OnFSWebPercentDownloadChanged
        AddHandler FSWebDownloadComplite, AddressOf OnFSWebDownloadComplite

    End Sub

    ''' <summary>
    ''' The ID decides update versus insert. An existing ID gets its countdown reset to Douration,
    ''' plus new colour and text, and keeps its place in the list. A new ID gets a fresh TextBlock
    ''' appended below the others. With the default of 250 ticks, an untouched message lasts about
    ''' 250 seconds.
    ''' </summary>
    Public Sub SetMessage(ID As String, Message As String, Optional Douration As Integer = 250, Optional ColorR As Byte = 235, Optional ColorG As Byte = 255, Optional ColorB As Byte = 240)
        ' Если есть такое сообщение, обновляем его цвет и текст и Douration
        If MessageDBuffer.ContainsKey(ID) Then
            MessageDBuffer(ID) = Douration
            MessageElBuffer(ID).Foreground = New SolidColorBrush(Color.FromRgb(ColorR, ColorG, ColorB))
            MessageElBuffer(ID).Text = Message
            ' Новое сообщение
        Else
            MessageDBuffer.TryAdd(ID, Douration)
            MessageElBuffer.TryAdd(ID, New TextBlock With {
                .HorizontalAlignment = HorizontalAlignment.Center,
                .VerticalAlignment = VerticalAlignment.Center,
                .FontWeight = FontWeights.Bold,
                .FontFamily = New FontFamily("Times New Roman"),
                .FontSize = getVSize(16),
                .TextWrapping = TextWrapping.Wrap,
                .Foreground = New SolidColorBrush(Color.FromRgb(ColorR, ColorG, ColorB)),
                .Text = Message
            })
            StackMessages.Children.Add(MessageElBuffer(ID))
        End If
        ' Runs on every call, so each update collapses the "completed" label and replays the
        ' fade-in.
        Me.Show()
    End Sub
    ''' <summary>
    ''' An unknown ID is ignored. The emptiness check still runs, so removing anything while the
    ''' list is empty calls Hide again.
    ''' </summary>
    Public Sub RemoveMessage(ID As String)
        If MessageDBuffer.ContainsKey(ID) Then
            MessageDBuffer.TryRemove(ID, Nothing)
            StackMessages.Children.Remove(MessageElBuffer(ID))
            MessageElBuffer.TryRemove(ID, Nothing)
        End If

        If MessageDBuffer.Count = 0 Then
            Me.Hide()
        End If
    End Sub

    Public Sub Show()
        myComplitedText.Visibility = Visibility.Collapsed
        A_ShowUI(Me, 0.5)
        RotateStoryboard.Begin()
    End Sub
    Public Sub Hide()

        ' The "completed" label becomes visible as the fade starts. Opacity is set to 0 first, and
        ' the animation runs from the old opacity to 0 with FillBehavior.Stop. When it ends, the
        ' animated value drops away and the base value 0 stays. The Completed handler hides the
        ' element only if nothing, such as a later Show, has raised the opacity in the meantime.
        myComplitedText.Visibility = Visibility.Visible
        Dim hidedAnimation As New DoubleAnimation(Me.Opacity, 0, TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {
            .EasingFunction = New ExponentialEase
        }
        AddHandler hidedAnimation.Completed, Sub()
                                                 If Me.Opacity = 0 Then
                                                     Me.Visibility = Visibility.Hidden
                                                     RotateStoryboard.Stop()
                                                 End If
                                             End Sub

        Me.Opacity = 0
        Me.BeginAnimation(UIElement.OpacityProperty, hidedAnimation)
    End Sub

    ''' <summary>
    ''' Default indexer: element(ID) returns that message's text, or an empty string when the ID is
    ''' absent.
    ''' </summary>
    Default ReadOnly Property Text(ID As String) As String
        Get
            If MessageElBuffer.ContainsKey(ID) Then
                Return MessageElBuffer.Item(ID).Text
            Else
                Return ""
            End If
        End Get
    End Property


    ''' <summary>
    ''' Progress may be raised off the UI thread, so Dispatcher.Invoke runs SetMessage on the
    ''' element's thread. Each report resets the "Download" lifetime to 60 ticks, so the message
    ''' expires about a minute after progress stops arriving.
    ''' </summary>
    Private Sub OnFSWebPercentDownloadChanged(percent As Integer)
        Me.Dispatcher.Invoke(Sub()
                                 SetMessage("Download", "Загрузка файла " & percent & "%", 60, 210, 225, 255)
                             End Sub)
    End Sub
    Private Sub OnFSWebDownloadComplite()
        Me.Dispatcher.Invoke(Sub()
                                 RemoveMessage("Download")
                             End Sub)
    End Sub


    ''' <summary>
    ''' Each tick takes one from every lifetime, e.g. 60 becomes 59 after one second. A value at or
    ''' below zero triggers removal. ConcurrentDictionary allows removal while it is being
    ''' enumerated, so RemoveMessage can delete the entry during this loop.
    ''' </summary>
    Private Sub TimerUp_tick(sender As Object, e As EventArgs)
        For Each Item In MessageDBuffer
            MessageDBuffer(Item.Key) -= 1
            If MessageDBuffer(Item.Key) <= 0 Then
                Me.Dispatcher.Invoke(Sub()
                                         Call RemoveMessage(Item.Key)
                                     End Sub)
            End If
        Next
    End Sub


End Class
