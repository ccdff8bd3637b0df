' Fetches a media file through a TCPFile loader and opens it in the Media element once loading
' finishes. Each button click moves Nz to its next value in a cycle and reloads the file using the
' stored properties.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports TalmeLin.FileWorkTCP

Public Class El_VideoPleer
    Public Property Rz As Byte
    Public Property Pz As Byte
    Public Property Uz As Integer
    Public Property Mz As Integer
    Public Property Nz As String

    Private Sub El_VideoPleer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
        Catch ex As Exception
        End Try
    End Sub

    Public Sub LoadImage(R As Byte, P As Byte, M As Integer, U As Integer, NFile As String)

        Dim videoFile = New TCPFile(loadDescr)
        ' The handler is attached before Load runs, so a completion raised during Load still
        ' reaches it.
        AddHandler videoFile.LoadCompleted, Async Sub(sender As TCPFile)
                                           ' Media is opened on a completed load, fresh or
                                           ' already cached, or on ErrorExec status.
                                           If videoFile.NowStatus = TypeEvent.LoadCompleteEquals Or videoFile.NowStatus = TypeEvent.LoadComplete Or sender.NowStatus = TypeEvent.ErrorExec Then
                                               ' Marshalled through the Dispatcher so the text
                                               ' change runs on the UI thread.
                                               Me.Dispatcher.Invoke(Sub() Me.loadDescr.Text = "")

                                               Await Media.Open(New Uri(videoFile.FData.LocalPathFile))

                                           End If
                                       End Sub
        videoFile.Load(BufferTCPFiles, R, P, U, M, NFile, True)
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' VidM becomes Vid0, Vid0 becomes Vid1, and any other value, including Nothing, becomes
        ' VidM.
        If Nz = "VidM" Then Nz = "Vid0" Else If Nz = "Vid0" Then Nz = "Vid1" Else : Nz = "VidM"

        ' Arguments follow the LoadImage order M then U; Load receives them as U then M.
        LoadImage(Rz, Pz, Mz, Uz, Nz)
    End Sub
End Class
