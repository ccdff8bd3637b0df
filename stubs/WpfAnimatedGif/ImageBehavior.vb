' Stand-in for the WpfAnimatedGif library, which the NuGet registry here does not serve.
' Only the member the client calls: ImageBehavior.SetAnimatedSource shows the source and,
' for a GIF of several frames, plays its frames with their own delays.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging

<Assembly: XmlnsDefinition("http://wpfanimatedgif.codeplex.com", "WpfAnimatedGif")>

Namespace WpfAnimatedGif
    Public NotInheritable Class ImageBehavior
        Private Sub New()
        End Sub

        Public Shared Sub SetAnimatedSource(img As Image, value As ImageSource)
            img.BeginAnimation(Image.SourceProperty, Nothing)
            img.Source = value
            Dim decoder = GetGifDecoder(TryCast(value, BitmapImage))
            If decoder Is Nothing OrElse decoder.Frames.Count < 2 Then Return
            ' This stub loops every multi-frame GIF forever. WpfAnimatedGif by default follows the
            ' repeat count stored in the GIF itself.
            Dim anim As New ObjectAnimationUsingKeyFrames With {.RepeatBehavior = RepeatBehavior.Forever}
            Dim time = TimeSpan.Zero
            For Each frame In decoder.Frames
                anim.KeyFrames.Add(New DiscreteObjectKeyFrame(frame, KeyTime.FromTimeSpan(time)))
                time += GetDelay(frame)
            Next
            anim.Duration = time
            img.BeginAnimation(Image.SourceProperty, anim)
        End Sub

        Private Shared Function GetGifDecoder(bi As BitmapImage) As GifBitmapDecoder
            If bi Is Nothing OrElse bi.UriSource Is Nothing Then Return Nothing
            Try
                Dim uri = If(bi.UriSource.IsAbsoluteUri, bi.UriSource, New Uri(bi.BaseUri, bi.UriSource))
                Return TryCast(BitmapDecoder.Create(uri, BitmapCreateOptions.None, BitmapCacheOption.OnLoad), GifBitmapDecoder)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Shared Function GetDelay(frame As BitmapFrame) As TimeSpan
            Dim delay As Integer = 10
            Try
                Dim meta = TryCast(frame.Metadata, BitmapMetadata)
                If meta IsNot Nothing AndAlso meta.ContainsQuery("/grctlext/Delay") Then delay = Math.Max(2, CInt(meta.GetQuery("/grctlext/Delay")))
            Catch ex As Exception
            End Try
            Return TimeSpan.FromMilliseconds(delay * 10)
        End Function
    End Class
End Namespace
