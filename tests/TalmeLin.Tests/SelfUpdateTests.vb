Imports System.IO
Imports System.Resources

''' <summary>
''' Self-update (STARTUP_UpdateAndClose): the updater the client carries as Files/VisioUpdater.data,
''' written out and started with the client's path, puts System\UPD\FS Visio.exe in its place and starts it.
''' </summary>
Public Class SelfUpdateTests
    <Fact>
    Public Sub EmbeddedUpdaterOfVersion1015ReplacesTheClientAndStartsIt()
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "System", "UPD"))
        Dim updater = Path.Combine(folder, "Visio Updater.exe")
        ' A WPF assembly keeps its files in the "<assembly>.g.resources" stream, under lower-case
        ' keys.
        Using reader As New ResourceReader(GetType(ClientVisio).Assembly.GetManifestResourceStream("TalmeLin.g.resources"))
            Dim kind As String = Nothing, data As Byte() = Nothing
            reader.GetResourceData("files/visioupdater.data", kind, data)
            ' For stream resources, GetResourceData prefixes the bytes with a 4-byte length, which
            ' is skipped here.
            File.WriteAllBytes(updater, data.Skip(4).ToArray())
        End Using
        Assert.Equal("1.0.1.5", Reflection.AssemblyName.GetAssemblyName(updater).Version.ToString())

        Dim marker = Path.Combine(folder, "started")
        Dim newClient = Path.Combine(folder, "System", "UPD", "FS Visio.exe")
        ' The new client is a shell script, so starting it is observable: it creates the marker
        ' file. chmod makes it executable.
        File.WriteAllText(newClient, "#!/bin/sh" & vbLf & "echo yes > '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x '" & newClient & "'").WaitForExit()
        Dim client = Path.Combine(folder, "client.exe")
        ' The old client's content differs from the new one's, so the later equality check proves
        ' that the copy happened.
        File.WriteAllText(client, "old")

        ' The client path is quoted so that a path with spaces stays one argument.
        Using run = Process.Start(New ProcessStartInfo(updater, """" & client & """") With {.UseShellExecute = False})
            Assert.True(run.WaitForExit(30000))
            Assert.Equal(0, run.ExitCode)
        End Using
        Assert.Equal(File.ReadAllText(newClient), File.ReadAllText(client))
        ' The restarted client runs on its own, so the marker is polled for up to 100 × 100 ms =
        ' 10 s.
        For wait = 1 To 100
            If File.Exists(marker) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(File.Exists(marker))
    End Sub
End Class
