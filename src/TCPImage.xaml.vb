' Shows one picture inside a WPF control, either downloaded over TCP or read from a local file,
' optionally decoded to a reduced width. When click zoom is enabled, a click switches between that
' reduced width and the picture's own width. LoadImage starts a download, and its completion
' handler passes the local file to SetImage(String). SetImage(String) decodes the file, sizes the
' control and records PathToPic and ImageResize. Those two fields, plus ImageResizeOld, are the
' shared state that the click handler and Show_FullSize/Show_SmallSize read to reload the same
' file at the other width. Editor and BorderVisible switch the border rectangle and the edit
' overlay.
Imports System.IO, System.Windows.Media.Imaging, WpfAnimatedGif, System.Windows, System.Windows.Input, System.Windows.Media
Partial Public Class TCPImage
    Private _BorderVisible As Boolean
    Private _ZoomToClick As Boolean 'если true - то можно увеличивать размер картинки, по клику на неё (вызывать Me_MouseLeftButtonDown(Nothing, Nothing)), если Fasle - то нет
    Public PathToPic As String 'путь в запущенном клиенте к изображнию, которое отображено. Если изображение не менялось, то будет "", нужна это если пользователь кликнул на увеличенную картинку, а потом сделал ShowImage, чтобы отобразило картинку такого же размера, а не увеличило её.
    Public ImageResize As Integer 'если 0, то нет ресайза, иначе - это ширина в пикселях
    Public ImageResizeOld As Integer 'если 0, то нет ресайза, иначе - это ширина в пикселях, последний отображённый, не максимальный
    Private _Editor As Boolean
    Public Sub New()
        InitializeComponent()
        loadDescr.FontSize = getVSize(loadDescr.FontSize)
    End Sub
    Public Sub LoadImage(NumR As Byte, NumP As Byte, IDMaterial As Integer, UsrID As Integer, NFile As String, Optional Resize As Integer = 0)
        Dim ClientTCP As New FileWorkTCP.TCPFile(loadDescr)
        ' On completion nothing is shown when the status is LoadCompleteEquals or ErrorExec.
        ' Otherwise the text is cleared and the downloaded local file is shown at the width held
        ' in ImageResize when the event fires.
        AddHandler ClientTCP.LoadCompleted, Sub(sender)

                                                If ClientTCP.NowStatus = FileWorkTCP.TypeEvent.LoadCompleteEquals Or sender.NowStatus = FileWorkTCP.TypeEvent.ErrorExec Then Exit Sub

                                                ' The handler is not assumed to run on the UI
                                                ' thread, so the text block is changed through the
                                                ' dispatcher.
                                                Me.Dispatcher.Invoke(Sub() loadDescr.Text = "")
                                                SetImage(ClientTCP.FData.LocalPathFile, ImageResize)

                                            End Sub

        ' ImageResize is set before Load starts, so the completion handler reads this call's
        ' width.
        ImageResize = Resize
        ' PathToPic is cleared so the early exit in SetImage cannot match. That exit needs both
        ' path and width to be equal, and the handler passes a width equal to ImageResize, so
        ' without this reset a repeated load of the same file would be skipped.
        PathToPic = "" 'сбрасываем, если будет ошибка - чтобы увелич размер не делал
        ClientTCP.Load(BufferTCPFiles, NumR, NumP, UsrID, IDMaterial, NFile, True)

    End Sub
    ''' <summary>
    ''' Sets the source directly on the calling thread and records neither PathToPic nor
    ''' ImageResize, so click zoom does not apply. The width limit goes on myImage, not on the
    ''' control.
    ''' </summary>
    Public Sub SetImage(Uri As Uri, Optional ResizeWidth As Integer = 0)
        myImage.Source = New BitmapImage(Uri)
        If ResizeWidth <> 0 Then myImage.MaxWidth = ResizeWidth
    End Sub
    Public Sub SetImage(PathTo As String, Optional Resize As Integer = 0)
        Try


            ' The same file at the same width is not decoded again.
            If (PathTo = PathToPic And Resize = ImageResize) Then Exit Sub 'если пользователь запустил пустышку (проверяем, нужно ли её менять на ту же) 

            ' A missing file goes to the Catch block: the message appears in loadDescr, and
            ' PathToPic and ImageResize keep their old values.
            If Not FileIO.FileSystem.FileExists(PathTo) Then Throw New Exception("Не найден файл")

            ' GIFs are built and handed to WpfAnimatedGif entirely on the UI thread. Other formats
            ' are decoded on the calling thread and frozen before being handed over.
            If FileIO.FileSystem.GetFileInfo(PathTo).Extension.ToLower = ".gif" Then
                Dim bitmap As BitmapImage = Nothing
                Me.Dispatcher.Invoke(Sub()
                                         bitmap = New BitmapImage()
                                         bitmap.BeginInit()
                                         ' OnLoad reads the whole image during EndInit, so nothing
                                         ' depends on the source staying open afterwards.
                                         bitmap.CacheOption = BitmapCacheOption.OnLoad
                                         bitmap.UriSource = New Uri(PathTo)
                                         ' Only the width is set, so WPF scales the decoded height
                                         ' in proportion.
                                         If Resize <> 0 Then bitmap.DecodePixelWidth = Resize
                                         bitmap.EndInit()


                                     End Sub)
                ' Height is capped at the real pixel height when there is no resize, otherwise at
                ' 1.5 times the width. For example, Resize 200 gives MaxHeight 303 whatever the
                ' picture's height, and MaxWidth 203 because PixelWidth is then 200.
                If Resize = 0 Then Me.Dispatcher.Invoke(Sub() MaxHeight = bitmap.PixelHeight + 3) Else Me.Dispatcher.Invoke(Sub() MaxHeight = Resize * 1.5 + 3)
                Me.Dispatcher.Invoke(Sub()
                                         MaxWidth = bitmap.PixelWidth + 3
                                         ImageBehavior.SetAnimatedSource(myImage, bitmap)
                                     End Sub)

            Else

                Dim bitmap As New BitmapImage()
                Using fs = New FileStream(PathTo, FileMode.Open, FileAccess.Read, FileShare.Read)
                    bitmap.BeginInit()
                    bitmap.CacheOption = BitmapCacheOption.OnLoad
                    bitmap.StreamSource = fs
                    If Resize <> 0 Then bitmap.DecodePixelWidth = Resize
                    bitmap.EndInit()
                End Using
                ' Freezing lets the bitmap built on this thread be assigned inside the dispatcher
                ' call.
                bitmap.Freeze()
                If Resize = 0 Then
                    Me.Dispatcher.Invoke(Sub() MaxHeight = bitmap.PixelHeight + 3)
                Else
                    Me.Dispatcher.Invoke(Sub() MaxHeight = Resize * 1.5 + 3)
                End If
                Me.Dispatcher.Invoke(Sub()
                                         MaxWidth = bitmap.PixelWidth + 3
                                         myImage.Source = bitmap
                                     End Sub)


            End If

            ' The state is recorded only after a successful display, so the zoom methods never
            ' reload a file that failed.
            PathToPic = PathTo
            ImageResize = Resize

        Catch ex As Exception
            Me.Dispatcher.Invoke(Sub() loadDescr.Text = ex.Message)
            Console.WriteConsole("Ошибка 24: Не удалось отобразить изображение. " & ex.Message, 1, 0)
        End Try
    End Sub

#Region "Клик по картинке"
    ''' <summary>
    ''' Works only with zoom enabled, a recorded picture and a reduced width. It saves that width in
    ''' ImageResizeOld and reloads the picture at its own width.
    ''' </summary>
    Public Sub Show_FullSize()
        If _ZoomToClick = True And Not String.IsNullOrEmpty(PathToPic) Then
            If ImageResize <> 0 Then
                ImageResizeOld = ImageResize
                SetImage(PathToPic)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Restores the width saved by the last enlargement. If ImageResizeOld is still 0, SetImage
    ''' receives width 0 while ImageResize is 0, and the early exit leaves the picture as it is.
    ''' </summary>
    Public Sub Show_SmallSize()
        If _ZoomToClick = True And Not String.IsNullOrEmpty(PathToPic) Then
            If ImageResize = 0 Then
                SetImage(PathToPic, ImageResizeOld)
            End If
        End If

    End Sub
#End Region

#Region "Отображение рамки"
    Private Sub Me_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        If BorderVisible Then borderImg.Stroke = Brushes.Gray
    End Sub
    Public Sub Me_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        If BorderVisible Then borderImg.Stroke = Brushes.WhiteSmoke

    End Sub

#End Region

    ''' <summary>
    ''' Toggles the two zoom states. A reduced picture is enlarged after its width is saved, and an
    ''' enlarged one returns to ImageResizeOld.
    ''' </summary>
    Public Sub Me_MouseLeftButtonDown(sender As Object, e As MouseEventArgs) Handles Me.MouseLeftButtonDown
        If _ZoomToClick = True And Not String.IsNullOrEmpty(PathToPic) Then
            If ImageResize <> 0 Then
                ImageResizeOld = ImageResize
                SetImage(PathToPic, 0)
            Else
                SetImage(PathToPic, ImageResizeOld)
            End If
        End If
    End Sub
    ''' <summary>
    ''' True shows the border in LightSeaGreen and the edit overlay. False returns the border to
    ''' gray, empties the overlay and restores myImage.
    ''' </summary>
    Public Property Editor As Boolean
        Get
            Return _Editor
        End Get
        Set(value As Boolean)
            _Editor = value
            If value Then
                borderImg.Visibility = Visibility.Visible
                borderImg.Stroke = Brushes.LightSeaGreen

                editImage.Visibility = Visibility.Visible
            Else
                borderImg.Stroke = Brushes.Gray
                editImage.Source = Nothing
                editImage.Visibility = Visibility.Collapsed
                editImage.ToolTip = Nothing
                myImage.Visibility = Visibility.Visible
                ' The border is hidden again only when borderImg carries a Tag.
                If Not borderImg.Tag Is Nothing Then borderImg.Visibility = Visibility.Hidden
            End If

        End Set
    End Property

    ''' <summary>
    ''' Also gates the hover colours set in MouseEnter and MouseLeave. Hidden keeps the border's
    ''' layout space.
    ''' </summary>
    Public Property BorderVisible As Boolean
        Get
            Return _BorderVisible
        End Get
        Set(value As Boolean)
            _BorderVisible = value
            If value = False Then
                borderImg.Visibility = Visibility.Hidden
            Else
                borderImg.Visibility = Visibility.Visible
            End If

        End Set
    End Property
    Public Property CanZoomToClick As Boolean 'если true - то можно увеличивать размер картинки, по клику на неё (вызывать Me_MouseLeftButtonDown(Nothing, Nothing)), если Fasle - то нет

        Get
            Return _ZoomToClick
        End Get
        Set(value As Boolean)
            _ZoomToClick = value
            ' The hand cursor marks the picture as clickable only while zoom is on.
            If value Then Me.Cursor = Cursors.Hand Else Me.Cursor = Cursors.Arrow

        End Set
    End Property
    Public Property Stretch As Media.Stretch
        Get
            Return myImage.Stretch
        End Get
        Set(value As Media.Stretch)
            myImage.Stretch = value
        End Set
    End Property
    ''' <summary>
    ''' True shows the picture at its own size (no stretching to the box); False fits it in, keeping
    ''' its proportions.
    ''' </summary>
    Public Property NoScale As Boolean
        Get
            Return myImage.Stretch = Media.Stretch.None
        End Get
        Set(value As Boolean)
            ' Setting False always picks Uniform, so a Fill stretch set through the Stretch
            ' property also reads back as False.
            myImage.Stretch = If(value, Media.Stretch.None, Media.Stretch.Uniform)
        End Set
    End Property

End Class
