' Shows a material's tags as comma-separated text in a TextBlock that, in edit mode, opens
' TagsEditWi on click. Init merges any required tags (StaticTags) into the given string and sets
' both Text and DefaultText. DefaultText is the committed value and Text the working one; SaveEdit
' commits, and Editor = False reverts to DefaultText. Razdel chooses the highlight colour used
' while editing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class El_EditTags
    Inherits TextBlock
    ''' <summary>
    ''' In edit mode 1 or 5 gives yellow, 2 or 6 light pink, 3 or 7 light steel blue, and anything
    ''' else lime green.
    ''' </summary>
    Private Razdel As Byte
    Private myColorDefault As Brush
    Public statEdit As Boolean = False
    Private StaticTag() As String
    Public DefaultText As String
    Public Sub Init(TagsString As String, LoadRazdel As Byte, Optional StaticTags As String() = Nothing)
        Razdel = LoadRazdel
        Foreground = myColorDefault
        TextWrapping = TextWrapping.Wrap
        ' Nothing becomes an empty array so the later Count checks work.
        If StaticTags Is Nothing Then StaticTag = {} Else StaticTag = StaticTags
        If String.IsNullOrEmpty(TagsString) And StaticTag.Count = 0 Then
            Text = "не добавлено тегов к материалу..."
            DefaultText = "не добавлено тегов к материалу..."
        Else
            If StaticTag.Count = 0 Then
                Text = TagsString
                DefaultText = TagsString
            Else
                If String.IsNullOrEmpty(TagsString) Then
                    Text = String.Join(", ", StaticTag)
                    DefaultText = String.Join(", ", StaticTag)
                Else
                    ' Required tags missing from TagsString are appended, for example "a, b" with
                    ' {"B","C"} gives "a, b, C". The check is a case-insensitive substring search,
                    ' so a tag found inside a longer word counts as present.
                    For Each mTag In StaticTags
                        If Not TagsString.ToLower.Contains(mTag.ToLower) Then TagsString += ", " + mTag
                    Next
                    Text = TagsString
                    DefaultText = TagsString
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' With required tags, True whenever Text differs from their plain join. Without them, True for
    ''' any non-blank text other than the placeholder.
    ''' </summary>
    Public Function IsUserTags() As Boolean
        If Text = "не добавлено тегов к материалу..." Then Return False
        If StaticTag.Count <> 0 Then
            Dim mUserTags = String.Join(", ", StaticTag)
            If Text <> mUserTags Then Return True Else Return False
        Else
            If String.IsNullOrWhiteSpace(Text) Then Return False Else Return True
        End If
    End Function
    Public Property Editor As Boolean
        Get
            Return statEdit
        End Get
        Set(ByVal value As Boolean)
            statEdit = value
            If value = True Then
                Select Case Razdel
                    Case 1, 5
                        Foreground = Brushes.Yellow
                    Case 2, 6
                        Foreground = Brushes.LightPink
                    Case 3, 7
                        Foreground = Brushes.LightSteelBlue
                    Case Else
                        Foreground = Brushes.LimeGreen
                End Select
                Cursor = Cursors.Hand
            Else
                Text = DefaultText
                Foreground = myColorDefault
                Cursor = Cursors.Arrow
            End If
        End Set
    End Property
    Public Sub SaveEdit()
        ' Empty text leaves DefaultText unchanged, so Editor = False then brings back the previous
        ' tags.
        If Not String.IsNullOrEmpty(Text) Then DefaultText = Text
        Editor = False
    End Sub
    Public Property ForegroundColor As Brush
        Get
            Return MyBase.Foreground
        End Get
        Set(ByVal value As Brush)
            myColorDefault = value
            MyBase.Foreground = value
        End Set
    End Property
    Private Sub tDataClick(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If Not statEdit Then Exit Sub
        Dim mTagsEdit = New TagsEditWi With {.Owner = My.Application.MainWindow}
        mTagsEdit.Init(Text, StaticTag)
        mTagsEdit.ShowDialog()
        ' An empty dialog result falls back to the placeholder, or to just the required tags when
        ' there are any.
        If String.IsNullOrEmpty(mTagsEdit.returnTags) Then
            If StaticTag.Count = 0 Then
                Text = "не добавлено тегов к материалу..."
            Else
                Text = ""
                ' Required tags are joined with ", ", so {"A","B"} gives "A, B".
                For Each mTag In StaticTag
                    If Text = "" Then Text = mTag Else Text += ", " & mTag
                Next
            End If
        Else
            Text = mTagsEdit.returnTags
        End If
    End Sub
End Class
