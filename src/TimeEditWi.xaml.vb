' Dialog for editing a duration as days, hours, minutes and seconds. Init spreads a seconds count
' across the four boxes. Each box edit filters out non-numeric text, updates the Russian unit word
' beside it and moves focus onward after two characters. Confirming converts the boxes back to one
' seconds total in returnTime and then closes the window, and Enter acts like the confirm button.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class TimeEditWi

    'Объявляем возвращаемое значение
    Public returnTime As Integer

    Public Sub New()
        InitializeComponent()
        AddHandler myDays.TextChanged, AddressOf myDays_TextChanged
        AddHandler myHours.TextChanged, AddressOf myHours_TextChanged
        AddHandler myMinuts.TextChanged, AddressOf myMinuts_TextChanged
        AddHandler mySeconds.TextChanged, AddressOf mySeconds_TextChanged
    End Sub

    Private Sub TimeEditWi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        myDays.Focus()
    End Sub

    Public Sub Init(nowTimeSeconds As Integer)
        ' Zero leaves all boxes blank; blanks are read back as 0 on confirm.
        If nowTimeSeconds = 0 Then Exit Sub
        Try
            ' TimeSpan normalises the seconds: 90061 becomes 1 day, 1 hour, 1 minute and 1 second.
            Dim TS As New TimeSpan(0, 0, 0, nowTimeSeconds)
            myDays.Text = TS.Days.ToString
            myHours.Text = TS.Hours.ToString
            myMinuts.Text = TS.Minutes.ToString
            mySeconds.Text = TS.Seconds.ToString
        Catch ex As Exception
            Console.WriteConsole("Ошибка 98: Не удалось установить время в окне редактора. Причина - " & ex.Message, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 98: Не удалось установить время в окне редактора.", "Ошибка FS Visio", 1, 0, "", 0))
        End Try
    End Sub

    Private Sub ExitSelect_Click(sender As Object, e As RoutedEventArgs) Handles ExitSelect.Click
        ' returnTime starts at zero and collects the seconds part, and the other parts are added
        ' to it afterwards.
        returnTime = 0
        Dim days As Integer = 0, hours As Integer = 0, minuts As Integer = 0, seconds As Integer = 0
        If String.IsNullOrEmpty(myDays.Text) Then myDays.Text = "0"
        If String.IsNullOrEmpty(myHours.Text) Then myHours.Text = "0"
        If String.IsNullOrEmpty(myMinuts.Text) Then myMinuts.Text = "0"
        If String.IsNullOrEmpty(mySeconds.Text) Then mySeconds.Text = "0"

        'Приводим к секундам
        If CInt(myDays.Text) <> 0 Then days = CInt(myDays.Text) * 24 * 60 * 60
        If CInt(myHours.Text) <> 0 Then hours = CInt(myHours.Text) * 60 * 60
        If CInt(myMinuts.Text) <> 0 Then minuts = CInt(myMinuts.Text) * 60
        If CInt(mySeconds.Text) <> 0 Then returnTime = CInt(mySeconds.Text)

        ' Example: 1 day, 2 hours, 3 minutes and 4 seconds give 86400 + 7200 + 180 + 4 = 93784.
        returnTime = returnTime + minuts + hours + days

        Close()
    End Sub

    Private Sub myDays_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not IsNumeric(myDays.Text) Then
            myDays.Text = ""
        Else
            ' Only the last two digits decide the word form, and Mod 100 keeps the value inside
            ' the Byte parameter; 121 days is passed as 21.
            myDaysDescr.Text = getDescrTimeFromNumber(CInt(myDays.Text) Mod 100, 1)
        End If
        ' Reaching two characters advances focus to hours; a trailing space is trimmed first so
        ' the box keeps only digits.
        If myDays.Text.Count = 2 Then
            If myDays.Text(myDays.Text.Count - 1) = " " Then myDays.Text = myDays.Text.Trim()
            myHours.Focus()
        End If
    End Sub

    Private Sub myHours_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not IsNumeric(myHours.Text) Then
            myHours.Text = ""
        Else
            myHoursDescr.Text = getDescrTimeFromNumber(myHours.Text, 2)
        End If
        If myHours.Text.Count = 2 Then
            If myHours.Text(myHours.Text.Count - 1) = " " Then myHours.Text = myHours.Text.Trim()
            myMinuts.Focus()
        End If
    End Sub

    Private Sub myMinuts_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not IsNumeric(myMinuts.Text) Then
            myMinuts.Text = ""
        Else
            myMinutsDescr.Text = getDescrTimeFromNumber(myMinuts.Text, 3)
        End If
        If myMinuts.Text.Count = 2 Then
            If myMinuts.Text(myMinuts.Text.Count - 1) = " " Then myMinuts.Text = myMinuts.Text.Trim()
            mySeconds.Focus()
        End If
    End Sub

    Private Sub mySeconds_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not IsNumeric(mySeconds.Text) Then
            mySeconds.Text = ""
        Else
            mySecondsDescr.Text = getDescrTimeFromNumber(mySeconds.Text, 4)
        End If
        If mySeconds.Text.Count = 2 Then
            If mySeconds.Text(mySeconds.Text.Count - 1) = " " Then mySeconds.Text = mySeconds.Text.Trim()
            ' Seconds is the last box, so instead of moving focus it selects its own text for
            ' overwriting.
            mySeconds.SelectAll()
        End If
    End Sub

    Private Sub myDays_GotFocus(sender As Object, e As RoutedEventArgs) Handles myDays.GotFocus, myHours.GotFocus, myMinuts.GotFocus, mySeconds.GotFocus
        ' Selecting on focus lets typing replace the old value, which pairs with the auto-advance
        ' in the TextChanged handlers.
        CType(sender, Controls.TextBox).SelectAll()
    End Sub

    '<summary>
    ' Тип - число, 1 - дни, 2 - часы, 3 - минуты, остальное - секунды
    '</summary>
    Private Function getDescrTimeFromNumber(Number As Byte, Type As Integer) As String
        Dim myText As String = ""
        ' Picks the Russian plural form: 1 takes the singular, 2–4 the few form, and 0 and 5–20
        ' the many form.
        Select Case Number
            Case 0
                Select Case Type
                    Case 1
                        myText = "дней"
                    Case 2
                        myText = "часов"
                    Case 3
                        myText = "минут"
                    Case Else
                        myText = "секунд"
                End Select
            Case 1
                Select Case Type
                    Case 1
                        myText = "день"
                    Case 2
                        myText = "час"
                    Case 3
                        myText = "минута"
                    Case Else
                        myText = "секунда"
                End Select
            Case 2 To 4
                Select Case Type
                    Case 1
                        myText = "дня"
                    Case 2
                        myText = "часа"
                    Case 3
                        myText = "минуты"
                    Case Else
                        myText = "секунды"
                End Select
            Case 5 To 20
                ' 5–20 share the form of 0, which is why 11–14 land here rather than on their last
                ' digit.
                myText = getDescrTimeFromNumber(0, Type)
            Case Else
                ' Above 20 the last digit decides: 21 maps to 1, 23 to 3, and 25 to 5 and then to
                ' 0.
                myText = getDescrTimeFromNumber(Number Mod 10, Type)
        End Select
        Return myText
    End Function

    Private Sub TimeEditWi_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Enter anywhere in the window runs the same confirm path, with no sender or event args.
        If e.Key = Input.Key.Enter Then ExitSelect_Click(Nothing, Nothing)
    End Sub

End Class
