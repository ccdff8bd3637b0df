''' <summary>
''' The key that names a server file in the file cache and the transfer queue (FileWorkTCP).
''' </summary>
Public Class FileCacheKeyTests
    <Fact>
    Public Sub FilesOfDifferentUsersAndMaterialsGetDifferentKeys()
        ' Joined with no separator, both would read "11123Logo".
        Dim first As New FileWorkTCP.TCPFile.LFData(1, 1, 12, 3, "Logo")
        Dim second As New FileWorkTCP.TCPFile.LFData(1, 1, 1, 23, "Logo")
        Assert.NotEqual(first.ID, second.ID)
    End Sub
End Class
