Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Shows a text value that can be changed through a dialog while Editor is on; Text holds the value
''' on screen, which may not be saved yet, and DefaultText holds the committed value that
''' SaveChanges writes and that turning Editor off restores.
''' </summary>
Public Class El_EditLicence
    Inherits TextBlock
    ''' <summary>
    ''' Backing field for Editor; set it through Editor so that the brush, cursor and shown text
    ''' change with it.
    ''' </summary>
    Public statEdit As Boolean = False
    Private myColorDefault As Brush
    Public DefaultText As String
    ''' <summary>
    ''' A null or empty argument shows the "Не указано" placeholder, and TextData later turns that
    ''' placeholder back into an empty string.
    ''' </summary>
    Public Sub Init(TypeString As String)
        If String.IsNullOrEmpty(TypeString) Then
            Text = "Не указано"
            DefaultText = "Не указано"
        Else
            Text = TypeString
            DefaultText = TypeString
        End If
    End Sub
    Private Sub tDataClick(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks are ignored unless the control is in edit mode.
        If Not Editor Then Exit Sub
        Dim n As New LicenceEditWi With {.Owner = Application.Current.MainWindow}
        n.Init(TextData)
        n.ShowDialog()
        ' Editor is on at this point, so TextData only changes Text and the dialog result stays
        ' pending until SaveChanges.
        TextData = n.returnType
    End Sub
    Public Property Editor() As Boolean
        Set(value As Boolean)
            statEdit = value
            If value Then
                Foreground = New SolidColorBrush(Color.FromRgb(168, 208, 255))
                Cursor = Cursors.Hand
            Else
                ' myColorDefault only gets a value through DefaultColor, so set DefaultColor
                ' before Editor is first turned off.
                Foreground = myColorDefault
                Cursor = Cursors.Arrow
                Text = DefaultText
            End If
        End Set
        Get
            Return statEdit
        End Get
    End Property
    ''' <summary>
    ''' DefaultText must be copied before Editor is set to False, because leaving edit mode copies
    ''' DefaultText back into Text.
    ''' </summary>
    Public Sub SaveChanges()
        DefaultText = Text
        Editor = False
    End Sub
    Public Property TextData As String
        Set(value As String)
            If statEdit Then
                Text = value
            Else
                Text = value
                DefaultText = value
            End If
        End Set
        Get
            ' Callers never get the placeholder itself: while editing it is checked against Text,
            ' otherwise against the committed DefaultText, and in both cases it becomes "".
            If statEdit Then
                If Text = "Не указано" Then Return ""
                Return Text
            Else
                If DefaultText = "Не указано" Then Return ""
                Return DefaultText
            End If
        End Get
    End Property
    Public Property DefaultColor As Brush
        Set(value As Brush)
            myColorDefault = value
            Foreground = value
        End Set
        Get
            Return Foreground
        End Get
    End Property
End Class
