' Dialog for entering a link's name and path, or for choosing a local file to upload instead of a
' typed path. The per-file size limit is set on load from ModUserClient.getPrivilegies(). A file
' comes from drag-and-drop or an open-file dialog and is checked by GetFilePath, which fills both
' fields and sets isUpload and pathToUpload. Any later edit to the path box clears those two
' fields again. Cancelling through Escape or meClose empties both text fields before closing.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports Path = System.IO.Path

Public Class LinkEditWi
    ''' <summary>
    ''' Set only by GetFilePath. When true, pathToUpload holds the local file chosen for upload.
    ''' </summary>
    Public isUpload As Boolean = False
    Public pathToUpload As String
    ''' <summary>
    ''' Size limit in bytes. The default of 1 stays for any privilege level other than 10, 30 or 50,
    ''' so every file larger than 1 byte is then rejected.
    ''' </summary>
    Private AccessSizeFile As Integer = 1
    Private Sub LinkEditWi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        NameLink.Focus()
        Select Case ModUserClient.getPrivilegies()
            Case 10
                AccessSizeFile = 2048000     '2000 кб
            Case 30
                AccessSizeFile = 5120000    '5000 кб
            Case 50
                AccessSizeFile = 20480000      '20000 кб
        End Select

    End Sub

    Private Sub meAddMenu_Click(sender As Object, e As RoutedEventArgs) Handles meAddM.Click
        If String.IsNullOrEmpty(NameLink.Text) Then
            ModFS.GlobalMessageEl.ShowMessage("Не заполнено поле 'Название ссылки'", "Добавление ссылок", 2, 0, "", 0)
        Else
            ' A path is required only when no file was selected. An accepted file already puts
            ' placeholder text in Links.
            If String.IsNullOrEmpty(Links.Text) AndAlso Not (isUpload) Then
                ModFS.GlobalMessageEl.ShowMessage("Не заполнено поле 'Путь ссылки'", "Добавление ссылок", 2, 0, "", 0)
            Else
                Me.Close()
            End If
        End If
    End Sub
    Private Sub LinkEditWi_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            Case Key.Escape
                NameLink.Text = ""
                Links.Text = ""
                Me.Close()
            ' Enter closes right away, without the empty-field checks of meAddMenu_Click.
            Case Key.Enter
                Me.Close()
            Case Key.F1
                ' F1 appends a server placeholder token. This edit fires Links_TextChanged, which
                ' drops any selected upload.
                Links.Text += "$FTPSERVER$/"
        End Select
    End Sub

    Private Sub meClose_Click(sender As Object, e As RoutedEventArgs) Handles meClose.Click
        NameLink.Text = ""
        Links.Text = ""
        Me.Close()
    End Sub

    Private Sub NameOrLink_Drop(sender As Object, e As DragEventArgs) Handles Me.Drop
        Try
            Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            ' Only the first dropped file is used. Non-file drops or an empty array end up in the
            ' catch block.
            GetFilePath(files(0))
        Catch ex As Exception
            TalmeLin.Console.WriteConsole("Ошибка 72: Действие автоматического подсчета размера и добавления ссылки до конца не выполнено. Причина - " & ex.Message, 1, 0)
            TalmeLin.GlobalMessageEl.ShowMessage("Ошибка 72: Действие автоматического подсчета размера и добавления ссылки до конца не выполнено.", "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    Private Sub meAddFile_Click(sender As Object, e As RoutedEventArgs) Handles meAddFile.Click
        Try
            Dim FilePathAdd As New Microsoft.Win32.OpenFileDialog()
            ' The limit is shown in megabytes, for example 2048000 / 1048576 ≈ 1.95 for privilege
            ' 10.
            FilePathAdd.Filter = "Файл не больше " & AccessSizeFile / (1024 * 1024) & "мб.|*.*"
            FilePathAdd.Multiselect = False
            Dim result? As Boolean = FilePathAdd.ShowDialog()
            If result = True Then
                GetFilePath(FilePathAdd.FileName)
            End If
            meAddM.Focus()
        Catch ex As Exception
            TalmeLin.Console.WriteConsole("Ошибка 72: Действие автоматического подсчета размера и добавления ссылки до конца не выполнено. Причина - " & ex.Message, 1, 0)
            TalmeLin.GlobalMessageEl.ShowMessage("Ошибка 72: Действие автоматического подсчета размера и добавления ссылки до конца не выполнено.", "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    Private Sub GetFilePath(PathTo As String)
        ' Files over the limit or under 10 bytes are refused, and the fields stay unchanged.
        If My.Computer.FileSystem.GetFileInfo(PathTo).Length > AccessSizeFile Then
            ModFS.GlobalMessageEl.ShowMessage("Размер файла для загрузки на сервер не должен превышать " & AccessSizeFile / (1024 * 1000) & "мб.", "Добавление файла / ссылки", 2, 0, "", 0)
            Exit Sub
        End If
        If My.Computer.FileSystem.GetFileInfo(PathTo).Length < 10 Then
            ModFS.GlobalMessageEl.ShowMessage("Размер файла слишком мал для загрузки на сервер.", "Добавление файла / ссылки", 2, 0, "", 0)
            Exit Sub
        End If

        ' Links.Text is set before the upload flags because the change raises Links_TextChanged,
        ' which clears them. Setting them afterwards keeps the selection.
        Links.Text = "[Прямая ссылка]"
        ' The name is built from the extension plus a size string, for example "Скачать .pdf
        ' [...]".
        NameLink.Text = "Скачать " & My.Computer.FileSystem.GetFileInfo(PathTo).Extension & " [" & ModFS.getStringFromByte(Math.Round(My.Computer.FileSystem.GetFileInfo(PathTo).Length), 1, 2, 2, 3, 4) & "]"
        pathToUpload = PathTo
        isUpload = True
    End Sub

    Private Sub Links_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Links.TextChanged
        ' Any edit to the path, including the F1 token, cancels a previously chosen upload file.
        pathToUpload = ""
        isUpload = False
    End Sub
End Class
