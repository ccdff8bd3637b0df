' Edits a whole number, or a range when allowed, using a display TextBlock tData and an input
' EditBox; Editor swaps which one is visible, and SaveEdit copies the input back to tData.
' EditBox_TextChanged checks every change against MinNumber..MaxNumber and the EmptyOn, ZeroString
' and RangeOn flags. A failed check does not reject the text; it sets staterr and shows the
' message in tError. DefaultText is kept in EditBox.Tag and means "not set", and "--" means zero
' when ZeroString is on. The Text getter maps both back to "0" or "".
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class El_EditNumber
    Public statEdit As Boolean = False
    ''' <summary>
    ''' Public so outside code can see whether tError currently shows a validation message; it is
    ''' cleared on the next text that passes.
    ''' </summary>
    Public staterr As Boolean = False
    Public Property MaxNumber As Integer
    Public Property MinNumber As Integer
    ''' <summary>
    ''' Lets an empty box pass validation.
    ''' </summary>
    Public Property EmptyOn As Boolean
    ''' <summary>
    ''' Makes Text report "0" instead of "" when the value equals DefaultText.
    ''' </summary>
    Public Property ZeroIfEmpty As Boolean
    ''' <summary>
    ''' Allows "--" as input and shows "--" in place of "0".
    ''' </summary>
    Public Property ZeroString As Boolean
    ''' <summary>
    ''' Allows input of the form "a-b".
    ''' </summary>
    Public Property RangeOn As Boolean
    ''' <summary>
    ''' Height outside edit mode; 0 leaves the height alone.
    ''' </summary>
    Public Property SavedHeight As Double

    ''' <summary>
    ''' Each failing rule throws an ArgumentException whose message ends up in tError. Any other
    ''' exception, such as an overflow from CInt on a very long number, lands in the same Catch and
    ''' shows its own message.
    ''' </summary>
    Private Sub EditBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles EditBox.TextChanged
        Try
            ' A plain number has no "-", so negative input falls to the else branch. With 1..100,
            ' "50" passes and "150" throws the range message.
            If IsNumeric(EditBox.Text) And Not EditBox.Text.Contains("-") Then
                If CInt(EditBox.Text) < MinNumber Or CInt(EditBox.Text) > MaxNumber Then
                    Throw New ArgumentException("Число должно быть в диапазоне от " & MinNumber & " до " & MaxNumber)
                End If
            Else
                If String.IsNullOrEmpty(EditBox.Text) Then
                    If Not EmptyOn Then
                        Throw New ArgumentException("Введите число от " & MinNumber & " до " & MaxNumber)
                    End If
                Else
                    If EditBox.Text = "--" Then
                        If Not ZeroString Then
                            Throw New ArgumentException("Введите число от " & MinNumber & " до " & MaxNumber)
                        End If
                    Else
                        If RangeOn Then
                            ' "10-20" splits into "10" and "20" and passes when both are in range.
                            ' "10-" passes the first two checks, but the empty second part then
                            ' raises the second-number message until typing continues; LostFocus
                            ' trims it back to "10". "-5" has an empty first part and gets the
                            ' range message.
                            Dim myNumSplite = EditBox.Text.Split("-"c)
                            If myNumSplite.Length <> 2 Then
                                Throw New ArgumentException("Введите число от " & MinNumber & " до " & MaxNumber)
                            Else
                                If Not IsNumeric(myNumSplite(0)) Or (Not IsNumeric(myNumSplite(1)) And Not String.IsNullOrEmpty(myNumSplite(1))) Then
                                    Throw New ArgumentException("Введите диапазон от " & MinNumber & " до " & MaxNumber)
                                ElseIf (Not IsNumeric(myNumSplite(0)) OrElse CInt(myNumSplite(0)) < MinNumber) Or CInt(myNumSplite(0)) > MaxNumber Then
                                    Throw New ArgumentException("Первое число диапазона должно быть от " & MinNumber & " до " & MaxNumber)
                                ElseIf Not IsNumeric(myNumSplite(1)) OrElse (CInt(myNumSplite(1)) < MinNumber Or CInt(myNumSplite(1)) > MaxNumber) Then
                                    Throw New ArgumentException("Второе число диапазона должно быть от " & MinNumber & " до " & MaxNumber)
                                End If
                            End If
                        Else
                            Throw New ArgumentException("Введите число от " & MinNumber & " до " & MaxNumber)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            staterr = True
            tError.Text = ex.Message
            tError.Visibility = Visibility.Visible
            Exit Sub
        End Try
        ' The error display is reset only after all checks pass.
        If staterr Then
            staterr = False
            tError.Text = ""
            tError.Visibility = Visibility.Hidden
        End If
    End Sub
    Public Property Editor As Boolean
        Get
            Return statEdit
        End Get
        Set(ByVal value As Boolean)
            statEdit = value
            ' While editing the box grows with its text; out of edit mode it keeps SavedHeight.
            If SavedHeight > 0 Then Height = If(value, Double.NaN, SavedHeight)
            If value = True Then
                ' An empty display, such as after StartDefault = False, seeds the box with
                ' DefaultText from Tag.
                If String.IsNullOrEmpty(tData.Text) Then
                    EditBox.Text = EditBox.Tag.ToString
                Else
                    EditBox.Text = tData.Text
                End If
                EditBox.Visibility = Visibility.Visible
                tData.Visibility = Visibility.Hidden
            Else
                EditBox.Visibility = Visibility.Hidden
                tData.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    ''' <summary>
    ''' Commits without going through the Editor setter; an empty box commits DefaultText.
    ''' </summary>
    Public Sub SaveEdit()
        statEdit = False
        If String.IsNullOrEmpty(EditBox.Text) Then
            tData.Text = EditBox.Tag.ToString
        Else
            tData.Text = EditBox.Text
        End If
        EditBox.Visibility = Visibility.Hidden
        tData.Visibility = Visibility.Visible
        If SavedHeight > 0 Then Height = SavedHeight
    End Sub
    Private Sub EditBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles EditBox.GotFocus
        ' Clears the default or zero marker so typing starts fresh; LostFocus restores it if
        ' nothing is entered.
        If EditBox.Text = DefaultText Or EditBox.Text = "--" Then EditBox.Text = ""
    End Sub
    Private Sub EditBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles EditBox.LostFocus
        ' Empty input gets "--" back when DefaultText is "0" and ZeroString is on, otherwise
        ' DefaultText. An open range like "10-" is cut to "10".
        If String.IsNullOrEmpty(EditBox.Text) Then
            If DefaultText = "0" And ZeroString Then
                EditBox.Text = "--"
            Else
                EditBox.Text = DefaultText
            End If
        Else
            If RangeOn Then
                Dim myNumSplite = EditBox.Text.Split("-"c)
                If myNumSplite.Length = 2 AndAlso String.IsNullOrEmpty(myNumSplite(1)) Then EditBox.Text = myNumSplite(0)
            End If
        End If
    End Sub
    Public Property Text As String
        Get
            ' A value equal to DefaultText means unset. For example, with DefaultText "1700", a
            ' display of "1700" returns "" (or "0" with ZeroIfEmpty), and "--" returns "0".
            If statEdit Then
                If EditBox.Text = EditBox.Tag.ToString Then
                    If ZeroIfEmpty Then
                        Return "0"
                    Else
                        Return ""
                    End If
                Else
                    If EditBox.Text = "--" Then
                        Return "0"
                    Else
                        Return EditBox.Text
                    End If
                End If
            Else
                If tData.Text = EditBox.Tag.ToString Then
                    If ZeroIfEmpty Then
                        Return "0"
                    Else
                        Return ""
                    End If
                Else
                    If tData.Text = "--" Then
                        Return "0"
                    Else
                        Return tData.Text
                    End If
                End If
            End If
        End Get
        Set(ByVal value As String)
            ' In edit mode the raw value goes into EditBox with no "--" mapping; only the display
            ' side turns "0" into "--".
            If statEdit Then
                EditBox.Text = value
            Else
                If value = "0" And ZeroString Then
                    tData.Text = "--"
                Else
                    tData.Text = value
                End If
            End If
        End Set
    End Property
    Public Property DefaultText As String
        Get
            Return EditBox.Tag.ToString
        End Get
        Set(ByVal value As String)
            ' The Tag is what the focus handlers and the Text getter compare against. Setting it
            ' also overwrites the display, replacing any value set earlier.
            EditBox.Tag = value
            If value = "0" And ZeroString Then
                tData.Text = "--"
            Else
                tData.Text = value
            End If
        End Set
    End Property
    Public Property SizeScale As Double
        Get
            Return tData.FontSize
        End Get
        Set(ByVal value As Double)
            ' All three texts get the same scaled size; the getter returns tData's scaled size.
            tData.FontSize = ModFS.getVSize(value)
            EditBox.FontSize = ModFS.getVSize(value)
            tError.FontSize = ModFS.getVSize(value)
        End Set
    End Property
    Public Property FontFamilyAll As FontFamily
        Get
            Return tData.FontFamily
        End Get
        Set(ByVal value As FontFamily)
            tData.FontFamily = value
            EditBox.FontFamily = value
            tError.FontFamily = value
        End Set
    End Property
    Public Property TextFontSize As Double
        Get
            Return SizeScale
        End Get
        Set(ByVal value As Double)
            SizeScale = value
        End Set
    End Property
    ''' <summary>
    ''' DefaultText is the value shown for "not set" (e.g. 1700), so the hint goes to the tooltip.
    ''' </summary>
    Public Property StringHint As String
        Get
            Return CStr(ToolTip)
        End Get
        Set(ByVal value As String)
            ToolTip = value
        End Set
    End Property
    ''' <summary>
    ''' True (the usual case) shows DefaultText from the start; False clears the display so the
    ''' field starts empty. Set after DefaultText.
    ''' </summary>
    Public Property StartDefault As Boolean
        Get
            Return _StartDefault
        End Get
        Set(ByVal value As Boolean)
            _StartDefault = value
            If Not value Then tData.Text = ""
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, so the display keeps DefaultText unless this is turned off.
    ''' </summary>
    Private _StartDefault As Boolean = True
    Public Property ColorDataText As Brush
        Get
            Return tData.Foreground
        End Get
        Set(ByVal value As Brush)
            tData.Foreground = value
        End Set
    End Property
End Class
