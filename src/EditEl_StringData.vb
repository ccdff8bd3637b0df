' Builds a single-line or multi-line string editor that switches between a read-only TextBlock and
' the EditBox of an EditEl_Str through Editor. EditStatus decides which of the two Text reads and
' writes. DefaultText acts as a placeholder: it is swapped out on focus, restored when the box is
' left empty, and returned as an empty string by Text. TextChanged enforces MaxLength and shows a
' message at the limit. Optional extras are a quick-choice menu filled by SetFastChoices and a
' button that prefixes each line with a bullet.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Public Class EditEl_StringData
    Inherits Common_EditEl
    Public Event Edit_TextChanged(sender As Object, e As TextChangedEventArgs)
    Private WithEvents VisualEl As EditEl_Str
    Private FastChoiceContextMenu As ContextMenu
    ''' <summary>
    ''' ShowErrorStatus records whether the limit message is showing, so it is set and cleared once.
    ''' AutoWork is true only while the bullet button rewrites the text, so length handling is
    ''' skipped then.
    ''' </summary>
    Private ShowErrorStatus As Boolean = False, AutoWork As Boolean = False
    Sub New()
        VisualEl = New EditEl_Str()
        VisualEl.MainParent.Children.Add(VisibleData)
        ' Puts the error block in row 1 of MainParent, below the display text.
        Grid.SetRow(ErrorsData, 1)
        VisualEl.MainParent.Children.Add(ErrorsData)
        Dim myBinding As Binding

        ' These bindings make the EditBox follow the display block's font family and size, so the
        ' inherited FontFamily and FontSize style both views.
        myBinding = New Binding()
        myBinding.Source = VisibleData
        myBinding.Path = New PropertyPath("FontFamily")
        VisualEl.EditBox.SetBinding(TextBlock.FontFamilyProperty, myBinding)
        myBinding = New Binding()
        myBinding.Source = VisibleData
        myBinding.Path = New PropertyPath("FontSize")
        VisualEl.EditBox.SetBinding(TextBlock.FontSizeProperty, myBinding)

        AddHandler VisualEl.EditBox.TextChanged, AddressOf EditBox_TextChanged
        AddHandler VisualEl.EditBox.GotFocus, AddressOf EditBox_GotFocus
        AddHandler VisualEl.EditBox.LostFocus, AddressOf EditBox_LostFocus
        AddHandler VisualEl.FastSelect.Click, AddressOf FastSelect_Click
        AddHandler VisualEl.AutoMarking.Click, AddressOf AutoReplaceVbCrLf_Click

        Child = VisualEl
        BorderBrush = Brushes.DarkCyan

    End Sub
    ''' <summary>
    ''' With MaxLength 10, pasting 12 characters truncates to 10. That assignment re-raises
    ''' TextChanged, so the nested call shows the message and Edit_TextChanged fires for both
    ''' changes. Deleting back to 9 characters hides the message again. A MaxLength of 0 disables
    ''' every check.
    ''' </summary>
    Private Sub EditBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not AutoWork Then
            If ShowErrorStatus AndAlso VisualEl.EditBox.Text.Length < VisualEl.EditBox.MaxLength Then
                ShowErrorStatus = False
                ErrorsData.Text = ""
                ErrorsData.Visibility = Visibility.Hidden
            End If
            If VisualEl.EditBox.MaxLength > 0 AndAlso VisualEl.EditBox.Text.Length > VisualEl.EditBox.MaxLength Then
                VisualEl.EditBox.Text = VisualEl.EditBox.Text.Remove(VisualEl.EditBox.MaxLength)
            End If
            If VisualEl.EditBox.MaxLength > 0 AndAlso VisualEl.EditBox.Text.Length = VisualEl.EditBox.MaxLength AndAlso Not ShowErrorStatus Then
                ShowErrorStatus = True
                ErrorsData.Text = "Максимальный размер текста в поле - " & VisualEl.EditBox.MaxLength & " символов."
                ErrorsData.Visibility = Visibility.Visible
            End If
        End If
        ' Raised even while AutoWork suppresses the length handling.
        RaiseEvent Edit_TextChanged(sender, e)
    End Sub
    Public Property Editor As Boolean
        Get
            Return EditStatus
        End Get
        Set(value As Boolean)
            EditStatus = value
            ' Entering edit mode copies the display text into the box, or the placeholder if the
            ' display is empty. Leaving edit mode only swaps visibility, so VisibleData keeps its
            ' earlier text.
            If value Then
                If String.IsNullOrEmpty(VisibleData.Text) Then
                    VisualEl.EditBox.Text = _DefaultText
                Else
                    VisualEl.EditBox.Text = VisibleData.Text
                End If
                VisualEl.EditBox.Visibility = Visibility.Visible
                VisibleData.Visibility = Visibility.Hidden
                ' FastSelect appears only once SetFastChoices has built a menu.
                If FastChoiceContextMenu IsNot Nothing Then
                    VisualEl.FastSelect.Visibility = Visibility.Visible
                End If
                If AutoMarking Then
                    VisualEl.AutoMarking.Visibility = Visibility.Visible
                End If
            Else
                VisualEl.EditBox.Visibility = Visibility.Hidden
                VisibleData.Visibility = Visibility.Visible
                VisualEl.FastSelect.Visibility = Visibility.Hidden
                VisualEl.AutoMarking.Visibility = Visibility.Hidden
            End If
        End Set
    End Property
    Private Sub EditBox_GotFocus(sender As Object, e As RoutedEventArgs)
        If VisualEl.EditBox.Text = DefaultText Then
            VisualEl.EditBox.Text = ""
        End If
    End Sub
    Private Sub EditBox_LostFocus(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrEmpty(VisualEl.EditBox.Text) Then
            VisualEl.EditBox.Text = DefaultText
        End If
    End Sub

    Public Property Text As String
        Get
            Dim buf As String = ""
            ' Text that matches the placeholder after trimming comes back as "". The bullet
            ' replaces then respace markers: the box text " • one" trims to "• one" and is
            ' returned as " • one".
            If EditStatus Then
                If VisualEl.EditBox.Text.Trim = DefaultText Then Return buf
                buf = VisualEl.EditBox.Text.Trim
            Else
                If VisibleData.Text.Trim = DefaultText Then Return buf
                buf = VisibleData.Text.Trim
            End If
            buf = buf.Replace("• ", " • ").Replace("  • ", " • ")
            Return buf
        End Get
        Set(value As String)
            ' In edit mode only the box changes; otherwise the display text changes and OldText
            ' records it.
            If EditStatus Then
                VisualEl.EditBox.Text = value
            Else
                VisibleData.Text = value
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

    ''' <summary>
    ''' An empty array leaves any earlier menu in place, and a new call replaces the menu. Each item
    ''' writes its header through the Text setter, so in edit mode it lands in the box.
    ''' </summary>
    Public Sub SetFastChoices(Choices() As String)
        If Choices.Length > 0 Then
            FastChoiceContextMenu = New ContextMenu()
            Dim choiceItem As MenuItem
            For Each item In Choices
                choiceItem = New MenuItem()
                choiceItem.Header = item
                FastChoiceContextMenu.Items.Add(choiceItem)
                AddHandler choiceItem.Click, Sub(sender, e)
                                           Text = DirectCast(sender, MenuItem).Header.ToString
                                       End Sub
            Next

        End If
    End Sub

    Private Sub FastSelect_Click(sender As Object, e As RoutedEventArgs)
        FastChoiceContextMenu.IsOpen = True
    End Sub

    ''' <summary>
    ''' "a" &amp; vbCrLf &amp; "b" becomes " • a" &amp; vbCrLf &amp; " • b". Text that already
    ''' starts with bullets gains doubled markers after the line-break replace, which the last
    ''' replace collapses. AutoWork skips truncation, so the result can exceed MaxLength.
    ''' </summary>
    Private Sub AutoReplaceVbCrLf_Click(sender As Object, e As RoutedEventArgs)
        If VisualEl.EditBox.Text.Length > 0 Then
            AutoWork = True
            If VisualEl.EditBox.Text <> DefaultText AndAlso Not VisualEl.EditBox.Text.StartsWith(" • ") Then
                VisualEl.EditBox.Text = " • " & VisualEl.EditBox.Text
            End If
            VisualEl.EditBox.Text = VisualEl.EditBox.Text.Replace(vbCrLf, vbCrLf & " • ")
            VisualEl.EditBox.Text = VisualEl.EditBox.Text.Replace(" •  • ", " • ")
            AutoWork = False
        End If
    End Sub

End Class
