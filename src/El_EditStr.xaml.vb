' A text field that switches between a read-only TextBlock (tData) and a TextBox (EditBox) through
' Editor, with SaveEdit committing the edited text. The placeholder lives in EditBox.Tag, shared
' by DefaultText and StringHint, and Text maps it to an empty string. Each change in EditBox runs
' the length checks, shows warnings in tError and raises Edit_TextChanged. Optional extras are a
' quick-pick menu filled by SetFastChoices and a button that puts " • " bullets before each line.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Public Class El_EditStr

    Event Edit_TextChanged(sender As Object, e As TextChangedEventArgs)
    Public statEdit As Boolean = False
    Public staterr As Boolean = False
    Public staterrShow As Boolean = False
    Dim FastChoiceContextMenu As ContextMenu
    ''' <summary>
    ''' Set while the bullet button rewrites the text, so its several assignments skip the checks
    ''' below; Edit_TextChanged is still raised for each of them.
    ''' </summary>
    Dim AutoWork As Boolean = False
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
    End Sub
    Private Sub EditBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles EditBox.TextChanged
        If AutoWork = False Then
            If staterrShow = True Then
                ' The maximum warning is cleared as soon as the text drops below MaxLength.
                If EditBox.Text.Length < EditBox.MaxLength Then
                    staterrShow = False
                    tError.Text = ""
                    tError.Visibility = Visibility.Collapsed
                End If
            End If
            ' MaxLength only limits typing, so text set in code or by a quick pick is cut here.
            ' MaxLength 0 (MaxLen not set) means no limit, as in TextBox.
            If EditBox.MaxLength > 0 And EditBox.Text.Length > EditBox.MaxLength Then EditBox.Text = EditBox.Text.Remove(EditBox.MaxLength)
            ' Example: with MaxLength 10, a 12-character text set from code is cut to 10 above,
            ' and reaching exactly 10 shows the warning once; staterrShow keeps it from being set
            ' again.
            If EditBox.MaxLength > 0 And EditBox.Text.Length = EditBox.MaxLength Then
                If staterrShow = False Then
                    staterrShow = True
                    tError.Text = "Максимальный размер текста в поле - " & EditBox.MaxLength & " символов."
                    tError.Visibility = Visibility.Visible
                End If
            End If
            ' Text shorter than MinLen, or left equal to MinEnterText, is marked wrong (staterr)
            ' until it is mended; the maximum warning above keeps its own flag.
            staterr = EditBox.Text.Length < MinLen Or (MinEnterText <> "" And EditBox.Text = MinEnterText)
            If staterr Then
                tError.Text = If(EditBox.Text.Length < MinLen, "Минимальный размер текста в поле - " & MinLen & " символов.", "Введите текст")
                tError.Visibility = Visibility.Visible
            ElseIf Not staterrShow Then
                tError.Visibility = Visibility.Collapsed
            End If
        End If
        RaiseEvent Edit_TextChanged(sender, e)
    End Sub
    Public Property Editor() As Boolean
        Get
            Return statEdit
        End Get
        Set(value As Boolean)
            ' IsEditable False turns every request into leaving edit mode.
            If Not IsEditable Then value = False
            statEdit = value
            ' While editing the box grows with its text; out of edit mode it keeps SavedHeight.
            If SavedHeight > 0 Then Height = If(value, Double.NaN, SavedHeight)
            If value = True Then
                ' An empty display starts the box with the placeholder, which GotFocus then
                ' clears.
                If String.IsNullOrEmpty(tData.Text) Then
                    EditBox.Text = EditBox.Tag.ToString
                Else
                    EditBox.Text = tData.Text
                End If
                EditBox.Visibility = Visibility.Visible
                tData.Visibility = Visibility.Collapsed
                ' The quick-pick button appears only after SetFastChoices has built a menu.
                If Not FastChoiceContextMenu Is Nothing Then FastSelect.Visibility = Visibility.Visible
                If AutoMarking And Not BlockMarking Then AutoMarkingButton.Visibility = Visibility.Visible
            Else
                EditBox.Visibility = Visibility.Collapsed
                tData.Visibility = Visibility.Visible
                FastSelect.Visibility = Visibility.Collapsed
                AutoMarkingButton.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property
    Public Sub SaveEdit()
        statEdit = False
        ' An empty box shows the placeholder and keeps the old DefaultText; otherwise the text
        ' goes through DefaultText, whose setter also stores it in the Tag and in tData.
        If String.IsNullOrEmpty(EditBox.Text) Then
            tData.Text = EditBox.Tag.ToString
        Else
            tData.Text = EditBox.Text
            DefaultText = EditBox.Text
        End If
        EditBox.Visibility = Visibility.Collapsed
        tData.Visibility = Visibility.Visible
        If SavedHeight > 0 Then Height = SavedHeight
    End Sub

    Private Sub EditBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles EditBox.GotFocus
        ' GotFocus and LostFocus swap the placeholder out while typing and put it back if the box
        ' is left empty.
        If EditBox.Text = DefaultText Then EditBox.Text = ""
    End Sub

    Private Sub EditBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles EditBox.LostFocus
        If String.IsNullOrEmpty(EditBox.Text) Then EditBox.Text = DefaultText
    End Sub

    Public Property Text() As String
        Get
            Dim Ft As String = ""
            If statEdit Then
                ' Text equal to the placeholder counts as no input and gives an empty string.
                If EditBox.Text.Trim = EditBox.Tag.ToString Then Return Ft
                Ft = EditBox.Text.Trim
            Else
                If tData.Text.Trim = EditBox.Tag.ToString Then Return Ft
                Ft = tData.Text.Trim
            End If
            ' Trim strips the leading space of a " • " bullet, so it is added back: " • a" is
            ' returned as " • a", not "• a".
            If Ft.StartsWith("• ") Then
                Ft = " " & Ft
            End If
            Return Ft
        End Get
        Set(value As String)
            ' Writes go to whichever part is visible, so in edit mode they pass through the
            ' TextChanged checks.
            If statEdit Then
                EditBox.Text = value
            Else
                tData.Text = value
            End If
        End Set
    End Property
    Public Property DefaultText() As String
        Get
            Return EditBox.Tag.ToString
        End Get
        Set(value As String)
            EditBox.Tag = value
            tData.Text = value
        End Set
    End Property
    Public Property SizeScale() As Double
        Get
            ' The getter returns the size after getVSize, not the value that was set, so
            ' TextFontSize may not read back what was written.
            Return tData.FontSize
        End Get
        Set(value As Double)
            tData.FontSize = getVSize(value)
            EditBox.FontSize = getVSize(value)
            tError.FontSize = getVSize(value)
        End Set
    End Property
    Public Property FontFamilyAll() As FontFamily
        Get
            Return tData.FontFamily
        End Get
        Set(value As FontFamily)
            tData.FontFamily = value
            EditBox.FontFamily = value
            tError.FontFamily = value
        End Set
    End Property
    Public Property MaxLenght() As Integer
        Get
            Return EditBox.MaxLength
        End Get
        Set(value As Integer)
            EditBox.MaxLength = value
        End Set
    End Property
    Public Property ColorDataText() As Media.Brush
        Get
            Return tData.Foreground
        End Get
        Set(value As Media.Brush)
            tData.Foreground = value
        End Set
    End Property
    Public Property AcceptsReturn() As Boolean
        Get
            Return EditBox.AcceptsReturn
        End Get
        Set(value As Boolean)
            EditBox.AcceptsReturn = value
        End Set
    End Property
    Public Property AutoMarking As Boolean
    ''' <summary>
    ''' True keeps the bullet button hidden even when AutoMarking is on.
    ''' </summary>
    Public Property BlockMarking As Boolean
    ''' <summary>
    ''' False keeps the field out of edit mode whatever Editor is set to.
    ''' </summary>
    Public Property IsEditable As Boolean = True
    ''' <summary>
    ''' Height outside edit mode; 0 leaves the height alone.
    ''' </summary>
    Public Property SavedHeight As Double
    Public Property MinLen As Integer
    ''' <summary>
    ''' Text that does not count as input, e.g. the default text left unchanged.
    ''' </summary>
    Public Property MinEnterText As String
    ''' <summary>
    ''' MaxLen, AllowsReturn and TextFontSize only forward to MaxLenght, AcceptsReturn and
    ''' SizeScale.
    ''' </summary>
    Public Property MaxLen As Integer
        Get
            Return MaxLenght
        End Get
        Set(value As Integer)
            MaxLenght = value
        End Set
    End Property
    Public Property AllowsReturn As Boolean
        Get
            Return AcceptsReturn
        End Get
        Set(value As Boolean)
            AcceptsReturn = value
        End Set
    End Property
    Public Property TextFontSize As Double
        Get
            Return SizeScale
        End Get
        Set(value As Double)
            SizeScale = value
        End Set
    End Property
    Public Property TextFontWeight As FontWeight
        Get
            Return tData.FontWeight
        End Get
        Set(value As FontWeight)
            tData.FontWeight = value
            EditBox.FontWeight = value
        End Set
    End Property
    Public Property TextWrapping As TextWrapping
        Get
            ' The getter reads only EditBox, while the setter applies the wrapping to both parts.
            Return EditBox.TextWrapping
        End Get
        Set(value As TextWrapping)
            tData.TextWrapping = value
            EditBox.TextWrapping = value
        End Set
    End Property
    ''' <summary>
    ''' The placeholder (kept in EditBox.Tag, like DefaultText) without changing the shown text.
    ''' </summary>
    Public Property StringHint As String
        Get
            Return EditBox.Tag.ToString
        End Get
        Set(value As String)
            EditBox.Tag = value
        End Set
    End Property
    Public Sub SetFastChoices(Choices() As String)
        ' An empty array leaves any earlier menu in place; otherwise a new menu replaces it.
        If Choices.Length > 0 Then
            FastChoiceContextMenu = New ContextMenu
            For Each Itm In Choices
                Dim R As New MenuItem With {
                    .Header = Itm
                }
                FastChoiceContextMenu.Items.Add(R)
                AddHandler R.Click, Sub(sender, e)
                                        ' A pick sets Text, so in edit mode it lands in EditBox
                                        ' and is length-checked there.
                                        Text = DirectCast(sender, MenuItem).Header.ToString
                                    End Sub
            Next
        End If
    End Sub
    Private Sub FastSelect_Click(sender As Object, e As RoutedEventArgs) Handles FastSelect.Click
        ' Only reachable while the button is shown, that is, after a menu was built.
        FastChoiceContextMenu.IsOpen = True
    End Sub

    Private Sub AutoReplaceVbCrLf_Click(sender As Object, e As RoutedEventArgs) Handles AutoMarkingButton.Click
        If EditBox.Text.Length > 0 Then
            AutoWork = True
            ' Placeholder text gets no bullet; otherwise the first line gets " • " unless it
            ' already starts with one.
            If Not EditBox.Text = DefaultText Then If Not EditBox.Text.StartsWith(" • ") Then EditBox.Text = " • " & EditBox.Text
            ' Example: "a", newline, "b" becomes " • a", newline, " • b"; pressing again doubles
            ' the markers after each newline, and the next Replace collapses " •  • " back to one.
            EditBox.Text = EditBox.Text.Replace(vbNewLine, vbNewLine & " • ")
            EditBox.Text = EditBox.Text.Replace(" •  • ", " • ")
            AutoWork = False
        End If
    End Sub

End Class
