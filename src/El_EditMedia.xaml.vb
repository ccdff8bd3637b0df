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
    ''' Stores the item's identifiers and shows its poster. When ImgCount is 0 it shows a built-in
    ''' placeholder; otherwise it shows the first image, named NameImg plus "0" (e.g. "Logo0").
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
            ' Dispatcher.Invoke runs the update on the control's thread and waits for it, so Init
            ' may be called from another thread.
            Dispatcher.Invoke(Sub()
                                  Poster.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), DecoderSize)
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Poster.LoadImage(Razdel, Podrazdel, MaterialID, UserID, NameImg + "0", DecoderSize)
                              End Sub)
        End If
    End Sub

    Private Sub El_EditMedia_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown


    End Sub
End Class
