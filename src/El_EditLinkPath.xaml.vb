Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Shows a named link; in edit mode it also shows the path and a button that opens LinkEditWi to
''' pick a typed link or a file to upload.
''' </summary>
Public Class El_EditLinkPath
    Public statEdit As Boolean = False
    ''' <summary>
    ''' The file chosen for upload; it is only set when the dialog reports an upload, and
    ''' CheckFileAgain reads it.
    ''' </summary>
    Public LocalPath As String
    ''' <summary>
    ''' Keeps the upload choice from the last dialog that was not cancelled.
    ''' </summary>
    Public isAmethystFile As Boolean = False
    ''' <summary>
    ''' The values passed to Init; turning Editor off puts them back, which throws away any link
    ''' picked in the dialog.
    ''' </summary>
    Private myNameOfLink As String = ""
    Private myPathOfLink As String = ""
    ''' <summary>
    ''' Stores the original name and path so they can be restored later, and puts the path into the
    ''' tooltip, Tag and path field.
    ''' </summary>
    Public Sub Init(NameOfLink As String, PathOfLink As String)
        myNameOfLink = NameOfLink
        myPathOfLink = PathOfLink
        If String.IsNullOrEmpty(NameOfLink) Then
            LName.Text = "Скачать материал"
        Else
            LName.Text = NameOfLink
        End If
        ToolTip = PathOfLink
        Tag = PathOfLink
        LPath.Text = PathOfLink
    End Sub
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub ButtonAddLink_Click(sender As Object, e As RoutedEventArgs) Handles ButtonAddLink.Click
        Dim NewLink As New LinkEditWi With {.Owner = Application.Current.MainWindow}
        ' The two literals are treated as placeholder captions, so only real values are passed to
        ' the dialog to fill its fields.
        If LName.Text <> "Имя ссылки" Then NewLink.NameLink.Text = LName.Text
        If LPath.Text <> "Путь к файлу / странице" Then NewLink.Links.Text = LPath.Text
        NewLink.ShowDialog()
        ' An empty name after the dialog counts as a cancel, and the control, including
        ' isAmethystFile, is left as it was.
        If String.IsNullOrEmpty(NewLink.NameLink.Text) Then Exit Sub
        isAmethystFile = NewLink.isUpload
        If isAmethystFile Then
            LName.Text = NewLink.NameLink.Text
            ' For an upload the path field shows a fixed marker, and the real file path is kept in
            ' LocalPath.
            LPath.Text = "[Прямая ссылка]"
            LocalPath = NewLink.pathToUpload
        Else
            LName.Text = NewLink.NameLink.Text
            LPath.Text = NewLink.Links.Text
        End If
    End Sub
    ''' <summary>
    ''' Returns "" when the upload may go ahead, otherwise a message for the user; the file is
    ''' checked again because it may have moved or changed since it was chosen.
    ''' </summary>
    Public Function CheckFileAgain() As String
        If Not FileIO.FileSystem.FileExists(LocalPath) Then Return "Загружаемый файл куда-то делся! Найдите его и загрузите снова!"
        ' The size limit depends on the privilege level: 10 allows up to 512000 bytes, 30 up to
        ' 2048000 and 50 up to 10485760; any other level skips the size check. For example, level
        ' 30 with a 3000000-byte file returns the second message.
        Select Case getPrivilegies()
            Case 10
                If FileIO.FileSystem.GetFileInfo(LocalPath).Length > 512000 Then
                    Console.WriteConsole("Попытка сохранить файл большего размера", 1, 0)
                    Return "Пытаетесь загрузить файл большим размером, чем вам положено? :)" & vbCrLf &
                        "За это можно получить бан... Внимательнее!"
                End If
            Case 30
                If FileIO.FileSystem.GetFileInfo(LocalPath).Length > 2048000 Then
                    Console.WriteConsole("Попытка сохранить файл большего размера", 1, 0)
                    Return "Пытаетесь загрузить файл большим размером, чем вам положено? :)" & vbCrLf &
                        "Рискуем потерять права модера... Внимательнее!"
                End If
            Case 50
                If FileIO.FileSystem.GetFileInfo(LocalPath).Length > 10485760 Then
                    Console.WriteConsole("Попытка сохранить файл большего размера", 1, 0)
                    Return "Пытаетесь загрузить файл большим размером, чем вам положено? :)" & vbCrLf &
                        "Что тут вообще делает эта надпись??? Скопируй его просто туда!"
                End If
        End Select
        Return ""
    End Function
    Public Property Editor() As Boolean
        Set(value As Boolean)
            statEdit = value
            If value Then
                LName.Foreground = Brushes.BlanchedAlmond
                Cursor = Cursors.Arrow
                LPath.Visibility = Visibility.Visible
                ButtonAddLink.Visibility = Visibility.Visible
            Else
                LName.Text = myNameOfLink
                LPath.Text = myPathOfLink
                LName.Foreground = New SolidColorBrush(Color.FromRgb(190, 240, 210))
                Cursor = Cursors.Hand
                LPath.Visibility = Visibility.Hidden
                ButtonAddLink.Visibility = Visibility.Hidden
            End If
        End Set
        Get
            Return statEdit
        End Get
    End Property
    Public Property SizeScale As Double
        Get
            Return LName.FontSize
        End Get
        Set(value As Double)
            ' The button font is scaled from value + 1, and both text fields from value itself.
            ButtonAddLink.FontSize = ModFS.getVSize(value + 1)
            LName.FontSize = ModFS.getVSize(value)
            LPath.FontSize = ModFS.getVSize(value)
        End Set
    End Property
End Class
