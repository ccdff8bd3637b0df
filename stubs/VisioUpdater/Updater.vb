' Stand-in for the separate updater program "Visio Updater.exe", which is not in this repository.
' The client (STARTUP_UpdateAndClose) writes it out beside System\UPD\FS Visio.exe, the new client it
' downloaded, and starts it with its own path. It waits until that file can be replaced (the client has
' exited), copies the new client over it, starts the client again and ends.
Imports System.IO
Imports System.Threading

Module Updater
    Sub Main(args As String())
        Dim client As String = args(0)
        Dim update As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "System", "UPD", "FS Visio.exe")
        For attempt = 1 To 600
            Try
                Using lock As New FileStream(client, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
                Exit For
            Catch ex As IOException
                Thread.Sleep(100)
            End Try
        Next
        File.Copy(update, client, True)
        Process.Start(client)
    End Sub
End Module
