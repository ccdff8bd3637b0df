' Three WPF controls styled with gradients and eased animations. BallsPanel is a rounded dark card
' with a spinning icon and wrapped text, and it can animate its height to fit the text and fade in
' or out. TopMenuEl is a menu whose item captions share one pulsing colour brush. WebImageEl shows
' an image cached under PathOfTempFiles and downloaded from ServerFS on a miss. LoadImage stores
' the path parts in fields and queues work on the thread pool, and the download handlers, the
' bitmap loader and the zoom click all rebuild the file path from those same fields, reaching the
' UI through Dispatcher.Invoke.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Input
Imports System.Threading
Imports System.Net
Imports System.Security.Cryptography
Imports System.ComponentModel
''' <summary>
''' Card built in code: children are added in order, so the rectangle is drawn behind the icon and
''' the text.
''' </summary>
Public Class BallsPanel
    Inherits Grid

    Private myRect As Rectangle
    Private myImage As Image
    Private myText As TextBlock

    Public Sub New()
        ' The fill darkens from the top and bottom edges toward a flat band in the middle, and the
        ' stroke fades from white at the top to black at the bottom.
        myRect = New Rectangle With
            {
                .RadiusX = 10, .RadiusY = 10
            }
        myRect.Fill = New LinearGradientBrush With
            {
                .EndPoint = New Point(0.5, 1),
                .StartPoint = New Point(0.5, 0),
                .GradientStops = New GradientStopCollection From {New GradientStop(Color.FromRgb(&H34, &H34, &H34), 0),
                                                                  New GradientStop(Color.FromRgb(&H1A, &H1A, &H1A), 0.25),
                                                                  New GradientStop(Color.FromRgb(&H1A, &H1A, &H1A), 0.75),
                                                                  New GradientStop(Color.FromRgb(&H34, &H34, &H34), 1)}
            }
        myRect.Stroke = New LinearGradientBrush With
            {
                .EndPoint = New Point(0.5, 1),
                .StartPoint = New Point(0.5, 0),
                .GradientStops = New GradientStopCollection From {New GradientStop(Colors.White, 0),
                                                                  New GradientStop(Colors.Black, 1)}
            }

        Me.Children.Add(myRect)

        ' The icon sits 10 px from the left and is 40 px wide, so it ends at x = 50; the text's
        ' left margin of 70 leaves a 20 px gap after it.
        myImage = New Image With {
                .Width = 40,
                .Height = getVSize(40),
            .HorizontalAlignment = Windows.HorizontalAlignment.Left,
                .VerticalAlignment = Windows.VerticalAlignment.Center,
                .Stretch = Stretch.Fill,
                .Margin = New Thickness(10, 10, 0, 10),
                .Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Design/Download.png", UriKind.Relative))
            }

        Me.Children.Add(myImage)

        myText = New TextBlock With {
                .HorizontalAlignment = Windows.HorizontalAlignment.Center,
                .VerticalAlignment = Windows.VerticalAlignment.Center,
                .FontWeight = FontWeights.Bold,
                .FontFamily = New FontFamily("Times New Roman"),
                .FontSize = getVSize(18),
                .TextWrapping = Windows.TextWrapping.Wrap,
                .Margin = New Thickness(70, 10, 10, 10),
                .Foreground = New SolidColorBrush(Color.FromRgb(&HEB, &HFF, &HF0))
            }
        ' No column definitions are added, so the Grid treats column 1 as its last (only) column
        ' and the text shares the cell with the icon, kept apart by its margin.
        Grid.SetColumn(myText, 1)
        Me.Children.Add(myText)

        ' Spins the icon endlessly, one full turn every 2 s, about its own centre because the
        ' origin is set to (0.5, 0.5).
        Dim rt As New RotateTransform()
        Dim da As New DoubleAnimation() With
            {
                .From = 0.0,
                .[To] = 360.0,
                .Duration = TimeSpan.FromSeconds(2),
                .RepeatBehavior = RepeatBehavior.Forever
            }

        myImage.RenderTransformOrigin = New Point(0.5, 0.5)
        myImage.RenderTransform = rt
        rt.BeginAnimation(RotateTransform.AngleProperty, da)
    End Sub

    Public Property Text() As String
        Get
            Return myText.Text
        End Get
        Set(ByVal value As String)
            myText.Text = value
        End Set
    End Property


    ''' <summary>
    ''' Animates the panel's height to the text's current ActualHeight plus its 10 px top and bottom
    ''' margins, e.g. 40 px of text gives 60. It is not hooked to any event here, so callers must
    ''' call it after changing Text.
    ''' </summary>
    Public Sub Text_SizeChanged()
        Dim animation As DoubleAnimation = New DoubleAnimation With {
            .[To] = myText.ActualHeight + 20,
            .EasingFunction = New ExponentialEase,
            .Duration = TimeSpan.FromSeconds(1)
        }

        Me.BeginAnimation(Grid.HeightProperty, animation)

    End Sub

    ''' <summary>
    ''' Only To is set, so the fade starts from the current opacity, and the default fill behaviour
    ''' holds 1 after it ends. It is safe to call mid-Hide.
    ''' </summary>
    Public Sub Show()
        Dim animation1 As DoubleAnimation = New DoubleAnimation With {
            .[To] = 1,
            .EasingFunction = New ExponentialEase,
            .Duration = TimeSpan.FromSeconds(1)
        }
        Me.BeginAnimation(Grid.OpacityProperty, animation1)
    End Sub

    ''' <summary>
    ''' Same as Show but toward 0; the panel stays in layout and still takes hit tests, since only
    ''' opacity changes.
    ''' </summary>
    Public Sub Hide()
        Dim animation1 As DoubleAnimation = New DoubleAnimation With {
            .[To] = 0,
            .EasingFunction = New ExponentialEase,
            .Duration = TimeSpan.FromSeconds(1)
        }
        Me.BeginAnimation(Grid.OpacityProperty, animation1)
    End Sub
End Class

''' <summary>
''' Menu with a grey-to-black vertical background whose item captions pulse in a colour picked by
''' GlobalColor.
''' </summary>
Public Class TopMenuEl
    Inherits Menu

    Public Sub New()
        Dim Bg As LinearGradientBrush = New LinearGradientBrush(New GradientStopCollection From {
            New GradientStop(Color.FromRgb(&H79, &H79, &H79), 0),
            New GradientStop(Colors.Black, 1)})
        Bg.EndPoint = New Point(0.5, 1)
        Bg.StartPoint = New Point(0.5, 0)
        Me.Background = Bg
    End Sub

    ''' <summary>
    ''' Must run after the items are added, because only items present now get the brush. Values 1
    ''' to 5 pick the start colour, and any other value sets neither end. With AutoReverse each
    ''' colour-to-grey-and-back cycle lasts 2 s.
    ''' </summary>
    Public Sub Init()
        Dim cAnimTitle As New ColorAnimation

        Select Case GlobalColor
            Case 1
                cAnimTitle.[To] = Colors.LightGray
                cAnimTitle.From = Colors.OrangeRed
            Case 2
                cAnimTitle.[To] = Colors.LightGray
                cAnimTitle.From = Colors.Gold
            Case 3
                cAnimTitle.[To] = Colors.LightGray
                cAnimTitle.From = Colors.Lime
            Case 4
                cAnimTitle.[To] = Colors.LightGray
                cAnimTitle.From = Colors.DarkTurquoise
            Case 5
                cAnimTitle.[To] = Colors.LightGray
                cAnimTitle.From = Color.FromRgb(&HAA, &H64, &HFF)
        End Select

        cAnimTitle.Duration = TimeSpan.FromSeconds(1)
        cAnimTitle.AutoReverse = True
        cAnimTitle.EasingFunction = New SineEase()
        cAnimTitle.RepeatBehavior = RepeatBehavior.Forever
        ' One brush is shared by every item, so a single animation drives all captions in step.
        Dim titleBrush As New SolidColorBrush
        titleBrush.BeginAnimation(SolidColorBrush.ColorProperty, cAnimTitle)
        ' Each entry in Items is cast to MenuItem.
        For Each e As MenuItem In Me.Items
            e.Foreground = titleBrush
        Next
    End Sub
End Class

''' <summary>
''' Image tile with a 3 px border, a status text and click-to-zoom. Images are loaded from a local
''' cache or downloaded first.
''' </summary>
Public Class WebImageEl
    Inherits Grid
    Public Event LoadComplete(ByVal status As Boolean)
    Public Event ResizeComplete(ByVal status As Boolean)
    Private myBorder As Rectangle
    Private myImage As AnimatedGIFControl
    Private myText As TextBlock

    ''' <summary>
    ''' Set once a decoded image has been shown. Zoom clicks are ignored until then.
    ''' </summary>
    Private myImageLoadComplete As Boolean
    Private myBitmapImage As BitmapImage
    Private myZoomToClick As Boolean
    ''' <summary>
    ''' True while the image is shown at full decoded size; false while it is shown at the requested
    ''' resize width.
    ''' </summary>
    Private myZoomStatus As Boolean
    ''' <summary>
    ''' The download is started from a thread-pool thread, so WebClient raises its events off the UI
    ''' thread, and the text change is marshalled with Dispatcher.Invoke.
    ''' </summary>
    Private Sub WDClient_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles WDClient.DownloadProgressChanged
        Dispatcher.Invoke(
            Sub()
                myText.Text = "Загрузка... " & e.ProgressPercentage & "%"
            End Sub
            )
    End Sub

    ''' <summary>
    ''' Treats a file of 10 bytes or less, or a missing file, as a failed download. In that case it
    ''' shows a fallback message and queues LoadImageFromAMETHYST_OneWay. Otherwise it hides the
    ''' status text and shows the file as a GIF or a bitmap according to pathExtension.
    ''' </summary>
    Private Sub WDClient_DownloadFileCompleted(sender As Object, e As ComponentModel.AsyncCompletedEventArgs) Handles WDClient.DownloadFileCompleted
        Dim pathFull = PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension
        If FileIO.FileSystem.FileExists(pathFull) AndAlso FileIO.FileSystem.GetFileInfo(pathFull).Length > 10 Then
            Dispatcher.Invoke(
                Sub()
                    myText.Visibility = Windows.Visibility.Collapsed
                End Sub
                )
            myImageLoadComplete = True
            If pathExtension = ".gif" Then
                Dispatcher.Invoke(
                    Sub()
                        myImage.SetGifImage(PathOfTempFiles & "/" & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension)
                    End Sub
                    )
                ' For Int16, Nothing is 0, so the width is forced only when a resize width was
                ' given.
                If Not imageResize = Nothing Then
                    Dispatcher.Invoke(
                        Sub()
                            myImage.Width = imageResize
                        End Sub
                        )
                End If
                myImage.StartAnimate()
            Else
                ' GetBitmap runs here on the worker thread. Its frozen result may then be assigned
                ' on the UI thread.
                myBitmapImage = GetBitmap(PathOfTempFiles & "/" & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension, imageResize)
                Dispatcher.Invoke(
                    Sub()
                        myImage.Source = myBitmapImage
                    End Sub
                    )
            End If

        Else
            Dispatcher.Invoke(
                Sub()
                    myText.Text = "Альтернативная загрузка..."
                End Sub
                )
            ThreadPool.QueueUserWorkItem(AddressOf LoadImageFromAMETHYST_OneWay)
        End If
    End Sub

    Private WithEvents WDClient As WebClient
    ''' <summary>
    ''' Exposes the border rectangle so callers can restyle or show it; it is hidden unless the
    ''' constructor was told otherwise.
    ''' </summary>
    Public Property elBorder() As Rectangle
        Get
            Return myBorder
        End Get
        Set(ByVal value As Rectangle)
            myBorder = value
        End Set
    End Property

    ''' <summary>
    ''' Also switches the cursor to a hand so the tile looks clickable when zoom is on.
    ''' </summary>
    Public Property CanZoomToClick() As Boolean
        Get
            Return myZoomToClick
        End Get
        Set(ByVal value As Boolean)
            myZoomToClick = value
            If value Then
                Me.Cursor = Cursors.Hand
            Else
                Me.Cursor = Cursors.Arrow
            End If
        End Set
    End Property
    ''' <summary>
    ''' The image gets a 3 px margin to sit inside the 3 px border stroke; GetBitmap adds 6 to the
    ''' pixel size for the same reason.
    ''' </summary>
    Public Sub New(Optional ByVal borderVisible As Boolean = False)
        myZoomToClick = False
        myImageLoadComplete = False
        myZoomStatus = False
        myBorder = New Rectangle With {.StrokeThickness = 3}
        myBorder.Stroke = Brushes.WhiteSmoke
        Me.Children.Add(myBorder)
        If Not borderVisible Then
            myBorder.Visibility = Windows.Visibility.Hidden
        End If

        myImage = New AnimatedGIFControl With {
            .Margin = New Thickness(3, 3, 3, 3),
            .Stretch = Stretch.Uniform
        }

        Me.Children.Add(myImage)

        myText = New TextBlock With {
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(10, 10, 10, 10),
            .Foreground = Brushes.LightGray,
            .FontSize = getVSize(16),
            .FontFamily = New FontFamily("Times New Roman"),
            .VerticalAlignment = VerticalAlignment.Center,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .FontWeight = FontWeights.Bold
        }
        Me.Children.Add(myText)

    End Sub


    ''' <summary>
    ''' Path parts of the current image. LoadImage overwrites them, and the completion handler and
    ''' zoom click read them later, so they describe whichever image was requested last.
    ''' </summary>
    Dim pathRazdel As String
    Dim pathPodrazdel As String
    Dim pathOther As String
    Dim pathNameImage As String
    Dim pathExtension As String
    Dim imageResize As Int16
    Dim codePic As String
    ''' <summary>
    ''' Returns at once; the cache lookup and any download run on a pool thread. ResizeWidth 0 means
    ''' decode at full size, and Extension must include the dot, e.g. ".gif".
    ''' </summary>
    Public Sub LoadImage(ByVal Razdel As String, Podrazdel As String, ByVal OtherPath As String, ByVal NameImage As String, Optional ByVal ResizeWidth As Int16 = 0, Optional ByVal Extension As String = ".jpg")
        pathRazdel = Razdel
        pathPodrazdel = Podrazdel
        pathOther = OtherPath
        pathNameImage = NameImage
        imageResize = ResizeWidth
        pathExtension = Extension

        ThreadPool.QueueUserWorkItem(AddressOf LoadImage_OneWay)
    End Sub

    ''' <summary>
    ''' Cache-first loading, with separate branches for GIF and other formats. A cached file larger
    ''' than 10 bytes is shown directly. If it fails to produce a Source, it is deleted and
    ''' downloaded again. If it is absent, its folder is created and it is downloaded. Any exception
    ''' leaves only an error message in the status text.
    ''' </summary>
    Public Sub LoadImage_OneWay()
        If pathExtension = ".gif" Then
            Dim proverka = False
            Dim gifload = False
            Try
                If FileIO.FileSystem.FileExists(PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension) AndAlso FileIO.FileSystem.GetFileInfo(PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension).Length > 10 Then
                    Dispatcher.Invoke(
                        Sub()
                            myImage.SetGifImage(PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension)
                        End Sub
                        )
                    If Not imageResize = Nothing Then
                        Dispatcher.Invoke(
                            Sub()
                                myImage.Width = imageResize
                            End Sub
                            )
                    End If
                    ' The Source check must run on the UI thread. Dispatcher.Invoke is
                    ' synchronous, so gifload is set before the test below.
                    Dispatcher.Invoke(
                        Sub()
                            If Not myImage.Source Is Nothing Then
                                gifload = True
                                myImageLoadComplete = True
                            End If
                        End Sub
                        )
                    If gifload Then
                        myImage.StartAnimate()
                        Exit Sub
                    Else
                        proverka = True
                    End If
                Else
                    FileIO.FileSystem.CreateDirectory(PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/")
                End If

                If proverka Then
                    ' Runs a collection before deleting the cached file.
                    GC.Collect()
                    FileIO.FileSystem.DeleteFile(PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension)
                End If
                ' A new WebClient per load; its completion arrives in
                ' WDClient_DownloadFileCompleted, which shows the file.
                WDClient = New WebClient
                WDClient.Headers.Add("user-agent", WebClientHeader)
                WDClient.DownloadFileAsync(New Uri(ServerFS & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension), PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension)

            Catch ex As Exception
                Dispatcher.Invoke(Sub() myText.Text = "Изображение не загружено")
            End Try
        Else
            Dim proverka = False
            Dim imageload = False
            Try
                If FileIO.FileSystem.FileExists(PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension) AndAlso FileIO.FileSystem.GetFileInfo(PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension).Length > 10 Then
                    ' For non-GIF files the bitmap is decoded on this pool thread, and only the
                    ' Source assignment goes to the UI thread.
                    myBitmapImage = GetBitmap(PathOfTempFiles & "/" & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension, imageResize)
                    Dispatcher.Invoke(
                        Sub()
                            myImage.Source = myBitmapImage
                        End Sub
                        )
                    Dispatcher.Invoke(
                        Sub()
                            If Not myImage.Source Is Nothing Then
                                imageload = True
                                myImageLoadComplete = True
                            End If
                        End Sub
                        )
                    ' A decode that threw yields Nothing from GetBitmap, so imageload stays false
                    ' and the file is deleted and downloaded again.
                    If imageload Then
                        Exit Sub
                    Else
                        proverka = True
                    End If
                Else
                    FileIO.FileSystem.CreateDirectory(PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/")
                End If

                If proverka Then
                    GC.Collect()
                    FileIO.FileSystem.DeleteFile(PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension)
                End If
                WDClient = New WebClient
                WDClient.Headers.Add("user-agent", WebClientHeader)
                WDClient.DownloadFileAsync(New Uri(ServerFS & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension), PathOfTempFiles & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension)

            Catch ex As Exception
                Dispatcher.Invoke(Sub() myText.Text = "Изображение не загружено")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' OnLoad reads the whole file during EndInit, so no handle is held afterwards and the file can
    ''' later be deleted. Freeze lets a bitmap made on a pool thread be used on the UI thread.
    ''' DecodePixelWidth keeps the aspect ratio, e.g. a 1600×1200 file with width 400 decodes to
    ''' 400×300. The tile is then capped at 406×306. Any failure returns Nothing.
    ''' </summary>
    Private Function GetBitmap(ByVal Path As String, Optional ByVal ResizeWidth As Int16 = 0) As BitmapImage
        Try
            Dim src = New BitmapImage
            src.BeginInit()
            src.UriSource = New Uri(Path, UriKind.RelativeOrAbsolute)
            src.CacheOption = BitmapCacheOption.OnLoad
            If Not ResizeWidth = 0 Then
                src.DecodePixelWidth = ResizeWidth
            End If
            src.EndInit()
            src.Freeze()

            Dispatcher.Invoke(
                Sub()
                    Me.MaxWidth = src.PixelWidth + 6
                End Sub
                )

            Dispatcher.Invoke(
                Sub()
                    Me.MaxHeight = src.PixelHeight + 6
                End Sub
                )

            Return src
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub LoadImageFromAMETHYST_OneWay(ByVal obj As Object)

    End Sub

    ''' <summary>
    ''' Shows an image from a URI without the cache, and turns zoom off because the path fields do
    ''' not describe this image.
    ''' </summary>
    Public Sub SetImage(ByVal Uri As Uri)
        myImage.Source = New BitmapImage(Uri)
        CanZoomToClick = False
    End Sub

    ''' <summary>
    ''' Passes a file path straight to the GIF control; zoom and load state are left unchanged.
    ''' </summary>
    Public Sub SetImage(ByVal Path As String)
        myImage.SetGifImage(Path)
    End Sub

    Public Sub SetNothing()
        myImage.Source = Nothing
    End Sub

    ''' <summary>
    ''' Hover darkens the border, which shows only if the border is visible.
    ''' </summary>
    Private Sub Me_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        myBorder.Stroke = Brushes.Gray
    End Sub

    Public Sub Me_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        myBorder.Stroke = Brushes.WhiteSmoke
    End Sub

    ''' <summary>
    ''' Toggles between the requested width and full size by decoding the cached file again. The
    ''' first click after a load goes to full size, since myZoomStatus starts false. GetBitmap also
    ''' resets MaxWidth and MaxHeight, so the tile grows or shrinks with the image.
    ''' </summary>
    Public Sub Me_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If myZoomToClick And myImageLoadComplete Then
            If myImageLoadComplete Then
                If myZoomStatus Then
                    myImage.Source = GetBitmap(PathOfTempFiles & "/" & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension, imageResize)
                Else
                    myImage.Source = GetBitmap(PathOfTempFiles & "/" & pathRazdel & "/" & pathPodrazdel & "/" & pathOther & "/" & pathNameImage & pathExtension, 0)
                End If
                myZoomStatus = Not myZoomStatus
            End If
        End If
    End Sub

End Class
