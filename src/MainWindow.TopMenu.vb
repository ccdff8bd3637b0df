Partial Public Class MainWindow

#Region "Верхнее меню"
    Private Sub TopMenu_OficialSite_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_OficialSite.Click
        ' Starts the default handler for the address with the shell; nothing here waits for it or
        ' checks its result.
        System.Diagnostics.Process.Start("http://fileshelf.example")
    End Sub

    Private Sub TopMenu_OficialGroup_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_OficialGroup.Click
        System.Diagnostics.Process.Start(TELEGRAM_GROUP_LINK)
    End Sub

    Private Sub TopMenu_HelpUs_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_HelpUs.Click
        ' Owner = Me keeps the help dialog on top of the main window, and ShowDialog blocks this
        ' handler until the dialog closes.
        Dim HelpWin As New HelpUsWi With {.Owner = Me}
        HelpWin.ShowDialog()
    End Sub

    ''' <summary>
    ''' Boards are comment threads of ForumAmethyst: the ID goes to the server as "Тип" (material
    ''' comments use "MFS"), TypeText picks the heading (1 guest book, 2 order table, 3 proposals,
    ''' 4 problem help).
    ''' </summary>
    Private Sub OpenForum(ID As String, TypeText As Byte)
        ' Unlike the help dialog, forum windows are shown modelessly, so each menu click opens
        ' another independent window. Init runs before Show.
        Dim ForumWin As New ForumWi With {.Owner = Me}
        ForumWin.Init(ID, TypeText)
        ForumWin.Show()
    End Sub

    Private Sub TopMenu_GuestBook_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_GuestBook.Click
        OpenForum("GFS", 1)
    End Sub

    ' Order tables carry the section number: 1 music, 4 video, 5 soft, 6 pictures, 7 games
    Private Sub TopMenu_TableMusic_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_TableMusic.Click
        OpenForum("TFS1", 2)
    End Sub

    Private Sub TopMenu_TableVideo_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_TableVideo.Click
        OpenForum("TFS4", 2)
    End Sub

    Private Sub TopMenu_TableSoft_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_TableSoft.Click
        OpenForum("TFS5", 2)
    End Sub

    Private Sub TopMenu_TablePicture_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_TablePicture.Click
        OpenForum("TFS6", 2)
    End Sub

    Private Sub TopMenu_TableGames_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_TableGames.Click
        OpenForum("TFS7", 2)
    End Sub

    Private Sub TopMenu_ProjectUp_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_ProjectUp.Click
        OpenForum("PFS", 3)
    End Sub

    Private Sub TopMenu_Problem_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_Problem.Click
        OpenForum("HFS", 4)
    End Sub

    Private Sub TopMenu_Feedback_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_Feedback.Click
        BeginLoadOptionPR("Информация", "Обратная связь")
    End Sub

    ''' <summary>
    ''' Deletes the downloaded files the cache index points at, then empties the index.
    ''' </summary>
    Private Sub TopMenu_ClearCacheDataBD_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_ClearCacheDataBD.Click
        ' ShowMessage returns the answer as 0 for ok/yes, 1 for no and 2 for cancel. Any answer
        ' other than 0 cancels, and closing the box without a button counts as no.
        If GlobalMessageEl.ShowMessage("Удалить из кэша все загруженные файлы?", "Очистка кэша", 2, 2, "", 0) <> 0 Then Exit Sub
        Dim Deleted As Integer = 0
        Try
            For r As Byte = 1 To 9
                For pr As Byte = 0 To 9
                    Dim PRPath = PathOfTempFiles & getNameRorPR(r) & "\" & getNameRorPR(r, pr) & "\"
                    If getNameRorPR(r, pr) = "" OrElse Not System.IO.Directory.Exists(PRPath) Then Continue For
                    For Each f In System.IO.Directory.GetFiles(PRPath, "*", System.IO.SearchOption.AllDirectories)
                        ' Below the sub-section folder: UserID\[MaterialID\]Name (FileWorkTCP.GetPath_FromFileData)
                        Dim p = f.Substring(PRPath.Length).Split("\"c)
                        ' Example: for PRPath\12\3\Logo.png, p is {"12", "3", "Logo.png"}, so UID
                        ' is 12 and MID is 3. A file lying directly in PRPath gives UID 0 and MID
                        ' 0. A non-numeric folder name gives 0 through Val.
                        Dim UID As Integer = If(p.Length > 1, Val(p(0)), 0)
                        Dim MID As Integer = If(p.Length > 2, Val(p(1)), 0)
                        ' A file is deleted only if rebuilding its path from the parsed numbers
                        ' and its bare name gives exactly the same path. Files that are not laid
                        ' out that way survive.
                        If FileWorkTCP.GetPath_FromFileData(r, pr, UID, MID, System.IO.Path.GetFileNameWithoutExtension(f)) = f Then
                            System.IO.File.Delete(f)
                            Deleted += 1
                        End If
                    Next
                Next
            Next
            ' The index is emptied and saved only after the whole walk succeeds. If a delete
            ' throws, control jumps to the Catch, and the index still lists the remaining and the
            ' already deleted files.
            CacheFiles.Clear()
            SaveCacheData()
            GlobalMessageEl.ShowMessage("Кэш очищен. Удалено файлов - " & Deleted, "Очистка кэша", 3, 0, "", 0)
        Catch ex As Exception
            ' Deleted holds the count reached before the exception, so the user sees how far the
            ' walk got.
            GlobalMessageEl.ShowMessage("Кэш очищен не полностью (удалено файлов - " & Deleted & "). Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Local data: the cache index file and the section folders of downloaded files.
    ''' </summary>
    Private Sub TopMenu_ClearBD_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_ClearBD.Click
        If GlobalMessageEl.ShowMessage("Удалить все локальные данные клиента (кэш и папки разделов с загруженными файлами)?", "Очистка базы данных", 2, 2, "", 0) <> 0 Then Exit Sub
        Try
            ' The in-memory index is dropped and its file deleted rather than rewritten, so there
            ' is nothing to save afterwards.
            CacheFiles.Clear()
            If System.IO.File.Exists(PathOfTempFiles & "Cache.dat") Then System.IO.File.Delete(PathOfTempFiles & "Cache.dat")
            For r As Byte = 1 To 9
                ' Each section folder is removed recursively, with everything in it, not only the
                ' files the cache index knows about.
                If getNameRorPR(r) <> "" AndAlso System.IO.Directory.Exists(PathOfTempFiles & getNameRorPR(r)) Then System.IO.Directory.Delete(PathOfTempFiles & getNameRorPR(r), True)
            Next
            GlobalMessageEl.ShowMessage("Локальные данные клиента удалены.", "Очистка базы данных", 3, 0, "", 0)
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Локальные данные удалены не полностью. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Local parameters stay, the rest go back to their defaults (ModFS.ResetParameters).
    ''' </summary>
    Private Sub TopMenu_ClearSystemSetting_Click(sender As Object, e As RoutedEventArgs) Handles TopMenu_ClearSystemSetting.Click
        If GlobalMessageEl.ShowMessage("Вернуть все настройки клиента к значениям по умолчанию?", "Сброс настроек", 2, 2, "", 0) <> 0 Then Exit Sub
        ' ResetParameters must run before SaveUserParameters, so that the defaults are what gets
        ' written.
        ResetParameters()
        SaveUserParameters()
        GlobalMessageEl.ShowMessage("Настройки клиента сброшены к значениям по умолчанию. Часть из них вступит в силу после перезапуска клиента.", "Сброс настроек", 3, 0, "", 0)
    End Sub
#End Region

End Class
