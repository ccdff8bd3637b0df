' A clickable grid that stacks an invisible animated GIF over a static PNG. Entering the control
' fades the GIF in and starts it playing. Leaving fades it out and stops it, so at rest only the
' static picture shows.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class CenterFSEl
    Inherits Grid

    ''' <summary>
    ''' Starts fully transparent; only the hover handlers raise its opacity.
    ''' </summary>
    Public myAnimateImage As AnimatedGIFControl = New AnimatedGIFControl With {.Opacity = 0}
    Private myStaticImage As Image

    Public Sub New()
        myStaticImage = New Image With {.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Index/CenterFS_Off.png", UriKind.Relative))}
        Children.Add(myStaticImage)

        ' STARTUP extracts the animation to this file before the main window is built.
        myAnimateImage.SetGifImage(PathOfTempFiles & "System\Img\CenterFS.gif")
        ' Added after the static image, so it is drawn over it.
        Children.Add(myAnimateImage)

        Me.Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub CenterFSEl_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        A_ShowUI(myAnimateImage, 0.3, -1)
        myAnimateImage.StartAnimate()
    End Sub
    Private Sub CenterFSEl_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        A_HideUI(myAnimateImage, 0.3, Windows.Visibility.Visible, -1)
        myAnimateImage.StopAnimate()
    End Sub
    Private Sub CenterFSEl_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown

    End Sub

End Class
