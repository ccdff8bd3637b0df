' Shows a text value that a modal dialog can replace while Editor is on. DefaultData is the
' committed value and Text is the shown one. SaveChanges commits a new value, while switching
' Editor off reverts Text to DefaultData.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class El_EditFileData
    Inherits TextBlock
    Sub New()
        statEdit = False
    End Sub
    Property DefaultData As String
        Get
            Return _DefaultData
        End Get
        Set(value As String)
            _DefaultData = value
            Text = _DefaultData
        End Set
    End Property
    Public Sub Init(DataString As String)
        ' Null or empty input keeps the previous DefaultData.
        If Not String.IsNullOrEmpty(DataString) Then DefaultData = DataString
        Text = DefaultData
    End Sub

    Private Sub tDataClick(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks are ignored unless Editor is on, and the dialog's NowData replaces only Text, not
        ' DefaultData.
        If Editor = False Then Exit Sub
        Dim FileDataEditDialog As New FileDataEditWi With {.Owner = My.Application.MainWindow}
        FileDataEditDialog.Init(Text)
        FileDataEditDialog.ShowDialog()
        Text = FileDataEditDialog.NowData
    End Sub
    Public statEdit As Boolean
    Property Editor As Boolean
        Get
            Return statEdit
        End Get
        Set(value As Boolean)
            statEdit = value
            If value Then
                Me.Foreground = Brushes.LightGoldenrodYellow
                Me.Cursor = System.Windows.Input.Cursors.Hand
            Else
                Me.Foreground = myColorDefault
                Me.Cursor = System.Windows.Input.Cursors.Arrow
                ' Leaving edit mode discards any dialog result that SaveChanges did not commit.
                Text = DefaultData
            End If
        End Set
    End Property
    Public Sub SaveChanges()
        ' Commits from Tag, not Text, and must come before turning Editor off, because that step
        ' resets Text to DefaultData.
        DefaultData = Tag.ToString
        Editor = False
    End Sub
    Private myColorDefault As Brush
    Property DefaultColor As Brush
        Get
            ' Returns the live foreground, which is the highlight brush while editing.
            Return Me.Foreground
        End Get
        Set(value As Brush)
            myColorDefault = value
            Me.Foreground = value
        End Set
    End Property
    Private _DefaultData As String

End Class
