Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Edits a local save name and folder. The caller reads the text boxes after closing.
''' </summary>
Public Class LocalSavePathWi
    ''' <summary>
    ''' Original values that Escape restores, so a caller reading the boxes after closing sees them
    ''' unchanged.
    ''' </summary>
    Private OldDataName As String
    Private OldFolderName As String
    Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Call before showing, since Escape copies these stored values back into the boxes.
    ''' </summary>
    Sub init(DataN As String, FolderN As String)
        OldDataName = DataN
        DataName.Text = DataN
        OldFolderName = FolderN
        FolderName.Text = FolderN
    End Sub

    Private Sub SizeEditWi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        DataName.Focus()
    End Sub

    Private Sub ExitSelect_Click(sender As Object, e As RoutedEventArgs) Handles ApplyChanges.Click
        Close()
    End Sub

    Private Sub SizeEditWi_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Return closes like the apply button and keeps the typed text.
        If e.Key = Key.Return Then
            Close()
        ElseIf e.Key = Key.Escape Then
            ' Put the originals back before closing to cancel the edit.
            DataName.Text = OldDataName
            FolderName.Text = OldFolderName
            Close()
        End If
    End Sub
End Class
