' Wraps an EditEl_Str in a bordered element that shows a value either as read-only display text or
' in an editable text box, with a placeholder and a length limit. The Editor property switches
' between the two views, and Text reads or writes whichever view is active. Text changes go
' through a handler that trims text to the length limit and shows a message, then forwards the
' change as Edit_TextChanged. Optional quick-choice menu items and a bullet-marking button both
' write into the same text box.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Public Class EditEl_NumberData
    Inherits Common_EditEl
    Public Event Edit_TextChanged(sender As Object, e As TextChangedEventArgs)
    Private WithEvents VisualEl As EditEl_Str
    Private FastChoiceContextMenu As ContextMenu
    Public Sub New()
        MyBase.New()
        VisualEl = New EditEl_Str()
        ' Moves the inherited display and error blocks into the edit element's layout so that both
        ' views share one container, with the error message in the row below.
        VisualEl.MainParent.Children.Add(VisibleData)
        Grid.SetRow(ErrorsData, 1)
        VisualEl.MainParent.Children.Add(ErrorsData)
        '****** Привязка шрифта к TextBox'у
        Dim binding2 As New Data.Binding()
        binding2.Source = VisibleData
        binding2.Path = New PropertyPath("FontFamily")
        VisualEl.EditBox.SetBinding(TextBlock.FontFamilyProperty, binding2)
        binding2 = New Data.Binding()
        binding2.Source = VisibleData
        binding2.Path = New PropertyPath("FontSize")
        VisualEl.EditBox.SetBinding(TextBlock.FontSizeProperty, binding2)
        '****** Привязка шрифта к TextBox'у
        AddHandler VisualEl.EditBox.TextChanged, AddressOf EditBox_TextChanged
        AddHandler VisualEl.EditBox.GotFocus, AddressOf EditBox_GotFocus
        AddHandler VisualEl.EditBox.LostFocus, AddressOf EditBox_LostFocus
        AddHandler VisualEl.FastSelect.Click, AddressOf FastSelect_Click
        AddHandler VisualEl.AutoMarking.Click, AddressOf AutoReplaceVbCrLf_Click
        Me.Child = VisualEl
        Me.BorderBrush = Brushes.DarkCyan
    End Sub
    Private ShowErrorStatus As Boolean = False
    ''' <summary>
    ''' Set only while the bullet-marking button rewrites the text, so that the length checks are
    ''' skipped for those changes.
    ''' </summary>
    Private AutoWork As Boolean = False
    Private Sub EditBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not AutoWork Then
            If ShowErrorStatus AndAlso VisualEl.EditBox.Text.Length < VisualEl.EditBox.MaxLength Then
                ShowErrorStatus = False
                ErrorsData.Text = ""
                ErrorsData.Visibility = Visibility.Collapsed
            End If
            ' MaxLength limits only typed input, so text set in code can be longer. Assigning the
            ' shortened text runs this handler again, and that nested run shows the message. For
            ' example, with MaxLength 10, a 12-character value is cut to 10 characters.
            If VisualEl.EditBox.MaxLength > 0 AndAlso VisualEl.EditBox.Text.Length > VisualEl.EditBox.MaxLength Then VisualEl.EditBox.Text = VisualEl.EditBox.Text.Remove(VisualEl.EditBox.MaxLength)
            If VisualEl.EditBox.MaxLength > 0 AndAlso VisualEl.EditBox.Text.Length = VisualEl.EditBox.MaxLength AndAlso Not ShowErrorStatus Then
                ShowErrorStatus = True
                ErrorsData.Text = "Максимальный размер текста в поле - " & VisualEl.EditBox.MaxLength & " символов."
                ErrorsData.Visibility = Visibility.Visible
            End If
        End If
        RaiseEvent Edit_TextChanged(sender, e)
    End Sub

    Public Property Editor As Boolean
        Get
            Return EditStatus
        End Get
        Set(value As Boolean)
            EditStatus = value
            If value Then
                ' An empty display value is loaded into the editor as the default placeholder
                ' text.
                If String.IsNullOrEmpty(VisibleData.Text) Then VisualEl.EditBox.Text = _DefaultText Else VisualEl.EditBox.Text = VisibleData.Text
                VisualEl.EditBox.Visibility = Visibility.Visible
                VisibleData.Visibility = Visibility.Collapsed
                ' The quick-choice button appears only after SetFastChoices has built a menu, and
                ' the marking button only when AutoMarking is set.
                If FastChoiceContextMenu IsNot Nothing Then VisualEl.FastSelect.Visibility = Visibility.Visible
                If AutoMarking Then VisualEl.AutoMarking.Visibility = Visibility.Visible
            Else
                VisualEl.EditBox.Visibility = Visibility.Collapsed
                VisibleData.Visibility = Visibility.Visible
                VisualEl.FastSelect.Visibility = Visibility.Collapsed
                VisualEl.AutoMarking.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property
    Private Sub EditBox_GotFocus(sender As Object, e As RoutedEventArgs)
        ' Clears the placeholder on focus, and the LostFocus handler restores it when the box is
        ' left empty.
        If VisualEl.EditBox.Text = DefaultText Then
            VisualEl.EditBox.Text = ""
        End If
    End Sub
    Private Sub EditBox_LostFocus(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrEmpty(VisualEl.EditBox.Text) Then
            VisualEl.EditBox.Text = DefaultText
        End If
    End Sub
    Public Overloads Property Text As String
        Get
            Dim result As String = ""
            If EditStatus Then
                ' The placeholder counts as no value, so it is returned as an empty string.
                If VisualEl.EditBox.Text.Trim() = DefaultText Then
                    Return result
                Else
                    result = VisualEl.EditBox.Text.Trim()
                End If
            Else
                If VisibleData.Text.Trim() = DefaultText Then
                    Return result
                Else
                    result = VisibleData.Text.Trim()
                End If
            End If
            ' Gives every bullet one leading space. Untrimmed " • x" becomes "  • x" after the
            ' first Replace and " • x" after the second.
            result = result.Replace("• ", " • ").Replace("  • ", " • ")
            Return result
        End Get
        Set(value As String)
            If EditStatus Then
                VisualEl.EditBox.Text = value
            Else
                VisibleData.Text = value
                ' OldText is updated only on the display path, not on edit-box writes.
                OldText = value
            End If
        End Set
    End Property
    Public Property MaxLenght As Integer
        Get
            Return VisualEl.EditBox.MaxLength
        End Get
        Set(value As Integer)
            VisualEl.EditBox.MaxLength = value
        End Set
    End Property
    Public Property AcceptsReturn As Boolean
        Get
            Return VisualEl.EditBox.AcceptsReturn
        End Get
        Set(value As Boolean)
            VisualEl.EditBox.AcceptsReturn = value
        End Set
    End Property
    Public Property AutoMarking As Boolean
    Public Sub SetFastChoices(Choices() As String)
        ' An empty array leaves no menu, so the quick-choice button stays hidden. A later call
        ' replaces any earlier menu.
        If Choices.Length > 0 Then
            FastChoiceContextMenu = New ContextMenu()
            Dim menu As MenuItem
            For Each el As String In Choices
                menu = New MenuItem()
                menu.Header = el
                FastChoiceContextMenu.Items.Add(menu)
                AddHandler menu.Click, Sub(sender As Object, e As RoutedEventArgs)
                                           ' Writes through the Text property, so the choice goes
                                           ' to whichever view is active.
                                           Me.Text = DirectCast(sender, MenuItem).Header.ToString()
                                       End Sub
            Next
        End If
    End Sub
    Private Sub FastSelect_Click(sender As Object, e As RoutedEventArgs)
        FastChoiceContextMenu.IsOpen = True
    End Sub
    Private Sub AutoReplaceVbCrLf_Click(sender As Object, e As RoutedEventArgs)
        If VisualEl.EditBox.Text.Length > 0 Then
            AutoWork = True
            If VisualEl.EditBox.Text <> DefaultText AndAlso Not VisualEl.EditBox.Text.StartsWith(" • ") Then VisualEl.EditBox.Text = " • " & VisualEl.EditBox.Text
            ' Puts " • " after each line break and then merges doubled bullets, so marking is
            ' repeatable. "a" & vbCrLf & "b" becomes " • a" & vbCrLf & " • b", and running it
            ' again leaves that unchanged.
            VisualEl.EditBox.Text = VisualEl.EditBox.Text.Replace(vbCrLf, vbCrLf & " • ")
            VisualEl.EditBox.Text = VisualEl.EditBox.Text.Replace(" •  • ", " • ")
            AutoWork = False
        End If

    End Sub
End Class
