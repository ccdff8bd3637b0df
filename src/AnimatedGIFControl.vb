' Shows an animated GIF in a WPF Image by loading it as a GDI+ bitmap and turning the current
' frame into a WPF BitmapSource. SetGifImage must run before StartAnimate or StopAnimate, because
' both hand `_bitmap` to ImageAnimator. ImageAnimator raises frame changes off the UI thread, so
' OnFrameChanged queues FrameUpdatedCallback on the Dispatcher. That callback advances the frame
' and rebuilds Source. Unloading the control stops the animation.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging

Public Class AnimatedGIFControl
    Inherits Controls.Image
    Private _bitmap As System.Drawing.Bitmap
    Private _bitmapSource As BitmapSource
    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
    End Sub
    Sub SetGifImage(ByVal Path As String)
        ' Bitmap.FromFile keeps the file open for as long as the bitmap lives.
        _bitmap = System.Drawing.Bitmap.FromFile(Path)
        ' get a BitmapSource to display
        _bitmapSource = GetBitmapSource()
        ' Start the animation
        Source = _bitmapSource
    End Sub
    Private Sub AnimatedGIFControl_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        StopAnimate()
    End Sub
    Public Sub StartAnimate()
        ImageAnimator.Animate(_bitmap, AddressOf OnFrameChanged)
    End Sub
    Public Sub StopAnimate()
        ImageAnimator.StopAnimate(_bitmap, AddressOf OnFrameChanged)
    End Sub
    Private Sub OnFrameChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Source is owned by the UI thread, so the rebuild is queued on the Dispatcher instead of
        ' running on the animator's thread.
        Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Normal, New FrameUpdatedEventHandler(AddressOf FrameUpdatedCallback))
    End Sub
    Private Sub FrameUpdatedCallback()
        ' Moves the bitmap to its current frame, so the next GetHbitmap captures the new frame and
        ' not the old one.
        ImageAnimator.UpdateFrames()
        If _bitmapSource IsNot Nothing Then _bitmapSource.Freeze()
        _bitmapSource = GetBitmapSource()
        Source = _bitmapSource
        InvalidateVisual()
    End Sub
    ''' <summary>
    ''' Besides returning the new source, this also assigns it to `_bitmapSource`.
    ''' </summary>
    Private Shadows Function GetBitmapSource() As BitmapSource
        Dim handle As IntPtr = IntPtr.Zero
        Try
            handle = _bitmap.GetHbitmap()
            _bitmapSource = Imaging.CreateBitmapSourceFromHBitmap(
                handle, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
        Finally
            ' GetHbitmap creates a GDI handle that the caller owns. Releasing it in Finally frees
            ' it even if the conversion throws; otherwise every frame would leak one handle.
            If handle <> IntPtr.Zero Then DeleteObject(handle)
        End Try
        Return _bitmapSource
    End Function
    Delegate Sub FrameUpdatedEventHandler()

    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

End Class
