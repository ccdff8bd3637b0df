' Shows a poster image for a material and, when a video link is set, swaps the poster for
' MediaPlayer on a click. Init stores the identifiers and picks the poster: a bundled placeholder
' when there are no images, otherwise the first image loaded through Poster.LoadImage.
Imports System.Windows

Public Class El_EditMedia

    Public _MDClass As MaterialDirector
    Public Property MDClass As MaterialDirector
        Set(value As MaterialDirector)
            _MDClass = value
        End Set
        Get
            Return _MDClass
        End Get
    End Property

    Public Razdel As Byte
    Public Podrazdel As Byte
    Public ImageCount As Byte
    Public UserID As Integer
    Public MaterialID As Integer
    Public LinkVideo As String
    Public PrefixImage As String
    Public DecoderSize As Integer
    Dim tmpStatus As Boolean = False

    Public Sub New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Dispatcher.Invoke runs each poster load synchronously on the control's UI thread, so Init
    ''' may be called from another thread. The loaded image name is NameImg with "0" appended,
    ''' giving "Logo0" with the default prefix.
    ''' </summary>
    Public Sub Init(ByVal R As Byte, ByVal PR As Byte, ByVal U As Integer, ByVal M As Integer, ByVal LinkToPlay As String, ByVal ImgCount As Byte, ByVal SizePrew As Integer, Optional ByVal NameImg As String = "Logo")

        Razdel = R
        Podrazdel = PR
        UserID = U
        MaterialID = M
        DecoderSize = SizePrew
        PrefixImage = NameImg
        LinkVideo = LinkToPlay
        If ImgCount = 0 Then
            Dispatcher.Invoke(Sub()
                                  Poster.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), DecoderSize)
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Poster.LoadImage(Razdel, Podrazdel, MaterialID, UserID, NameImg + "0", DecoderSize)
                              End Sub)
        End If
    End Sub

    ''' <summary>
    ''' A click on the poster plays the template's video (LinkVideo) on MediaPlayer; a click while it
    ''' plays stops it and shows the poster again. tmpStatus is True while the video plays.
    ''' </summary>
    Private Sub El_EditMedia_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If String.IsNullOrEmpty(LinkVideo) Then Exit Sub
        tmpStatus = Not tmpStatus
        If tmpStatus Then
            ' The link may be relative or absolute. The source is reassigned on each start, and
            ' Stop below rewinds, so every start plays from the beginning.
            MediaPlayer.Source = New Uri(LinkVideo, UriKind.RelativeOrAbsolute)
            MediaPlayer.Visibility = Visibility.Visible
            Poster.Visibility = Visibility.Hidden
            MediaPlayer.Play()
        Else
            MediaPlayer.Stop()
            MediaPlayer.Visibility = Visibility.Hidden
            Poster.Visibility = Visibility.Visible
        End If
    End Sub
End Class
