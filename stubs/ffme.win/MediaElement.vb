' Stand-in for Unosquare.FFME (assembly ffme.win), which the NuGet registry here does not serve.
' Only what the client uses: a MediaElement whose awaitable Open(Uri), callable from any thread,
' hands playback on to WPF's own MediaElement on that player's Dispatcher, and
' Library.FFmpegDirectory, the folder setting the client keeps.
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls

Namespace Unosquare.FFME
    Public NotInheritable Class Library
        Private Sub New()
        End Sub

        Public Shared Property FFmpegDirectory As String = ""
    End Class

    Public Class MediaElement
        Inherits ContentControl

        Private ReadOnly Player As New System.Windows.Controls.MediaElement With {.LoadedBehavior = MediaState.Manual, .UnloadedBehavior = MediaState.Manual}

        Public Sub New()
            Content = Player
        End Sub

        Public Function Open(source As Uri) As Task(Of Boolean)
            If Not Player.Dispatcher.CheckAccess() Then Return Player.Dispatcher.Invoke(Function() Open(source))
            Dim done As New TaskCompletionSource(Of Boolean)
            Dim opened As RoutedEventHandler = Nothing
            Dim failed As EventHandler(Of ExceptionRoutedEventArgs) = Nothing
            opened = Sub(s, e)
                         RemoveHandler Player.MediaOpened, opened
                         RemoveHandler Player.MediaFailed, failed
                         done.TrySetResult(True)
                     End Sub
            failed = Sub(s, e)
                         RemoveHandler Player.MediaOpened, opened
                         RemoveHandler Player.MediaFailed, failed
                         done.TrySetResult(False)
                     End Sub
            AddHandler Player.MediaOpened, opened
            AddHandler Player.MediaFailed, failed
            Player.Source = source
            Player.Play()
            Return done.Task
        End Function
    End Class
End Namespace
