' Dialog for editing a pixel resolution as width and height. Init takes the current text, parses
' it on a thread-pool thread and pushes the numbers into the two boxes through the Dispatcher.
' Each box edit relabels the size with a resolution tag once both boxes hold numbers. Confirming
' builds the result string into returnPixelSize and closes the window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Public Class SizePixelEditWi

    'Объявляем возвращаемое значение
    Public returnPixelSize As String

    Public Sub New()
        InitializeComponent()
        AddHandler myX.TextChanged, AddressOf myX_TextChanged
        AddHandler myY.TextChanged, AddressOf myY_TextChanged
    End Sub

    Public Sub Init(nowPixelSize As String)
        ' Split with no arguments breaks on whitespace, so "1920 x 1080 [1080p]" becomes four
        ' tokens, which are handed to the worker as its state object.
        System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf Init_Thread), nowPixelSize.Split)
    End Sub

    Private Sub Init_Thread(sender As Object)
        Try
            Dim myArrOut As String() = sender
            Dim addY As Boolean = False

            For i = 0 To myArrOut.Length - 1
                If IsNumeric(myArrOut(i)) Then
                    ' The first numeric token goes to X. After that addY stays True, so every
                    ' later numeric token overwrites Y; the tokens above give X=1920 and Y=1080.
                    If addY Then
                        ' Controls belong to the UI thread, so writes from the worker go through
                        ' Dispatcher.Invoke; each write raises TextChanged and refreshes the tag.
                        Dispatcher.Invoke(Sub() myY.Text = myArrOut(i))
                    Else
                        Dispatcher.Invoke(Sub() myX.Text = myArrOut(i))
                        addY = Not addY
                    End If
                End If
            Next
        Catch ex As Exception
            Console.WriteConsole("Ошибка 96: Не удалось установить разрешение в окне редактора. Причина - " & ex.Message, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 96: Не удалось установить разрешение в окне редактора.", "Ошибка FS Visio", 1, 0, "", 0))
        End Try
    End Sub

    Private Sub ExitSelect_Click(sender As Object, e As RoutedEventArgs) Handles ExitSelect.Click
        returnPixelSize = ""
        If String.IsNullOrEmpty(myX.Text) Then myX.Text = "0"
        If String.IsNullOrEmpty(myY.Text) Then myY.Text = "0"

        If myX.Text <> "0" AndAlso myY.Text <> "0" Then
            returnPixelSize = myX.Text & " x " & myY.Text
            If Not String.IsNullOrEmpty(myPixelName.Text) Then returnPixelSize += " " & myPixelName.Text
        End If

        If String.IsNullOrEmpty(returnPixelSize) Then returnPixelSize = "Не указано"
        Close()
    End Sub

    Private Sub myX_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not IsNumeric(myX.Text) Then
            myX.Text = ""
        ElseIf IsNumeric(myY.Text) Then
            myPixelName.Text = getNameSizeFromNumber(myX.Text, myY.Text)
        End If
    End Sub

    Private Sub myY_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not IsNumeric(myY.Text) Then
            myY.Text = ""
        ElseIf IsNumeric(myX.Text) Then
            myPixelName.Text = getNameSizeFromNumber(myX.Text, myY.Text)
        End If
    End Sub

    Private Function getNameSizeFromNumber(X As Integer, Y As Integer) As String
        ' Only the listed widths get a tag, each within its own height range.
        Select Case X
            Case 1280
                If Y > 530 AndAlso Y <= 800 Then Return "[720p]"
            Case 1920
                If Y >= 800 AndAlso Y <= 1200 Then Return "[1080p]"
            Case 2048
                If Y >= 800 AndAlso Y <= 1200 Then Return "[2K]"
            Case 3840
                If Y >= 1900 AndAlso Y <= 2400 Then Return "[Ultra HD]"
            Case 4096
                If Y >= 1900 AndAlso Y <= 2400 Then Return "[4K]"
        End Select
        Return ""
    End Function

End Class
