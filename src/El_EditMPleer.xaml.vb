' Shows a player count, stored as a number from 0 to 255, either as a read-only label in tData or,
' in edit mode, in EditBox. TextMPleerFromNum and NumMPleerFromText convert between the number and
' its text label. The value 255 means unknown and is the fallback for anything unreadable. While
' editing, gaining focus swaps the label for its bare number, and losing focus turns the number
' back into a label. Every text change is validated, and any message is shown in tError.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class El_EditMPleer
    ''' <summary>
    ''' True while EditBox is shown; Players reads and writes whichever element is active.
    ''' </summary>
    Public statEdit As Boolean = False
    ''' <summary>
    ''' Set while tError shows a message, so the next valid text hides it.
    ''' </summary>
    Public staterr As Boolean = False

    Private _DefaultText As String
    Public Property DefaultText As String
        Set(value As String)
            _DefaultText = value
            tData.Text = value
        End Set
        Get
            Return _DefaultText
        End Get
    End Property

    ''' <summary>
    ''' Accepts a number from 0 to 255, DefaultText, a recognised label other than the unknown one,
    ''' or empty text when EmptyOn is set. Anything else throws, and the Catch shows that
    ''' exception's message, including an overflow from CInt on a very large number.
    ''' </summary>
    Private Sub EditBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles EditBox.TextChanged

        Try
            If IsNumeric(EditBox.Text) Then
                If CInt(EditBox.Text) < 0 Or CInt(EditBox.Text) > 255 Then
                    Throw New ArgumentException("Число должно быть в диапазоне от 0 до 255")
                End If
            Else
                If String.IsNullOrEmpty(EditBox.Text) Then
                    If EmptyOn = False Then
                        Throw New ArgumentException("Введите число от 0 до 255")
                    End If
                Else
                    If EditBox.Text <> DefaultText Then
                        ' A typed label passes only if it maps to something other than 255, so the
                        ' unknown label itself is rejected here.
                        If NumMPleerFromText(EditBox.Text) = 255 Then
                            Throw New ArgumentException("Введите число от 0 до 255")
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

        If staterr = True Then
            staterr = False
            tError.Text = ""
            tError.Visibility = Visibility.Collapsed
        End If
    End Sub

    Public Property Editor As Boolean
        Set(value As Boolean)
            statEdit = value
            ' Entering edit mode copies the shown label, or DefaultText when the label is empty.
            ' Leaving it only swaps visibility and copies nothing back to tData.
            If value Then
                If String.IsNullOrEmpty(tData.Text) Then
                    EditBox.Text = DefaultText
                Else
                    EditBox.Text = tData.Text
                End If
                EditBox.Visibility = Visibility.Visible
                tData.Visibility = Visibility.Collapsed
            Else
                EditBox.Visibility = Visibility.Collapsed
                tData.Visibility = Visibility.Visible
            End If
        End Set
        Get
            Return statEdit
        End Get
    End Property

    Private Sub EditBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles EditBox.GotFocus
        ' Clears the placeholder so that typing starts from empty. Any other label becomes its
        ' number, so "Да" becomes "1"; the change also runs the TextChanged validation.
        If EditBox.Text = DefaultText Then
            EditBox.Text = ""
        Else
            EditBox.Text = NumMPleerFromText(EditBox.Text).ToString
        End If
    End Sub

    Private Sub EditBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles EditBox.LostFocus
        If String.IsNullOrEmpty(EditBox.Text) Then
            EditBox.Text = DefaultText
            Exit Sub
        End If
        If IsNumeric(EditBox.Text) = False Then
            EditBox.Text = DefaultText
            Exit Sub
        End If
        ' IsNumeric accepts decimals that Integer.TryParse rejects, so "3.5" falls back to 255 and
        ' shows the unknown label.
        Dim num As Integer = 255
        If Not Integer.TryParse(EditBox.Text, num) Then num = 255
        EditBox.Text = TextMPleerFromNum(num)
    End Sub

    Public Property Players As Integer
        Set(value As Integer)
            If statEdit Then
                EditBox.Text = TextMPleerFromNum(value)
            Else
                tData.Text = TextMPleerFromNum(value)
            End If

        End Set
        Get
            If statEdit Then
                Return NumMPleerFromText(EditBox.Text)
            Else
                Return NumMPleerFromText(tData.Text)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Case order matters. 255 is tested before Is &gt; 199, so 200 to 254, and also values above
    ''' 255, give the multiplayer label. Values 2 to 199 give the number with the suffix, so 4 gives
    ''' "4х". Negatives fall to Case Else.
    ''' </summary>
    Private Function TextMPleerFromNum(ByVal Num As Integer) As String
        Select Case Num
            Case 255
                Return "Неизвестно"
            Case Is > 199
                Return "Многопользовательская"
            Case Is > 1
                Return Num & "х"
            Case 1
                Return "Да"
            Case 0
                Return "Нет"
            Case Else
                Return "Неизвестно"
        End Select
    End Function

    ''' <summary>
    ''' The multiplayer label always returns 200, so any value from 200 to 254 reads back as 200.
    ''' Text with the suffix is parsed after the suffix is removed; anything unparseable or outside
    ''' 0 to 255 returns 255.
    ''' </summary>
    Private Function NumMPleerFromText(ByVal Text As String) As Integer

        Select Case Text
            Case "Неизвестно"
                Return 255
            Case "Многопользовательская"
                Return 200
            Case "Да"
                Return 1
            Case "Нет"
                Return 0
            Case Else
                If Text.Contains("х") Then
                    Dim out As Integer
                    If Integer.TryParse(Text.Replace("х", ""), out) Then
                        If out < 256 AndAlso out >= 0 Then
                            Return out
                        Else
                            Return 255
                        End If
                    Else
                        Return 255
                    End If
                Else
                    Return 255
                End If
        End Select
    End Function

    Public Property SizeScale As Double
        Set(value As Double)
            ' The getter returns the scaled font size from tData, not the value passed to the
            ' setter.
            tData.FontSize = getVSize(value)
            EditBox.FontSize = getVSize(value)
            tError.FontSize = getVSize(value)
        End Set
        Get
            Return tData.FontSize
        End Get
    End Property

    Public Property FontFamilyAll As FontFamily
        Set(value As FontFamily)
            tData.FontFamily = value
            EditBox.FontFamily = value
            tError.FontFamily = value
        End Set
        Get
            Return tData.FontFamily
        End Get
    End Property

    Public Property EmptyOn As Boolean

    Public Property ColorDataText As Brush
        Set(value As Brush)
            tData.Foreground = value
        End Set
        Get
            Return tData.Foreground
        End Get
    End Property

End Class
