' Lets the user edit a comma-separated tag list while a fixed set of static tags is always kept.
' Init must run before closing, because both the exit handler and Escape read StaticTag. On exit
' the result starts with the static tags joined by ", ". Each non-blank typed entry is then
' trimmed, cut to 50 characters, lower-cased and appended, unless it matches a static tag. Escape
' returns only the static tags.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Логика взаимодействия для TagsEditWi.xaml
''' </summary>
Public Class TagsEditWi
    Public returnTags As String
    Dim StaticTag As String()

    Public Sub Init(SelectedTags As String, StaticTags As String())
        TagsBox.Text = SelectedTags
        StaticTag = StaticTags
    End Sub

    Private Sub ExitSelect_Click(sender As Object, e As RoutedEventArgs) Handles ExitSelect.Click
        Dim needDeleteComma As Boolean = False
        ' With no static tags, every appended entry still gets a leading ", ", which is stripped
        ' after the loop.
        If StaticTag.Count > 0 Then
            returnTags = String.Join(", ", StaticTag)
        Else
            needDeleteComma = True
            returnTags = ""
        End If
        If Not String.IsNullOrEmpty(TagsBox.Text) Then
            Dim arText As String() = Nothing
            arText = TagsBox.Text.Split(","c)
            For Each s In arText
                If s.Trim.Length > 0 Then
                    If Not String.IsNullOrWhiteSpace(s) Then
                        s = s.Trim
                        If s.Length > 50 Then
                            s = s.Substring(0, 50)
                        End If
                        ' The match uses the trimmed, truncated text before lower-casing and is
                        ' case-sensitive.
                        If Not StaticTag.Contains(s) Then
                            returnTags &= ", " & s.ToLower
                        End If
                    End If
                End If
            Next
            ' Example: no static tags and the text "a, b" build ", a, b", which becomes "a, b".
            If needDeleteComma AndAlso returnTags.Length >= 2 Then
                returnTags = returnTags.Remove(0, 2)
            End If
        End If
        Me.Close()
    End Sub

    Private Sub SizeEditWi_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter Then
            ' Отработка нажатия Enter
            ExitSelect_Click(Nothing, Nothing)
        ElseIf e.Key = Key.Escape Then
            ' Отработка нажатия Escape (отмена)
            If StaticTag.Count > 0 Then
                returnTags = String.Join(", ", StaticTag)
            Else
                returnTags = ""
            End If
            Me.Close()
        End If
    End Sub

End Class
