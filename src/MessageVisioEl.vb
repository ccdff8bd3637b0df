' Shows a modal message dialog laid over a given grid, with a title, message, up to three buttons
' and an optional input field, and returns the button chosen. The blur on the main window stays on
' while the dialog is open. The result and any typed answer are also kept in lastResult and
' lastAnswer. UIElFromPoint must be assigned before the first call, because the window's position
' and size come from it.
Imports System.Threading
Imports System.Windows.Media

Public Class MessageVisioEl
    Public lastResult As Byte = 0
    Public lastAnswer As String = ""
    Private waitEvent As AutoResetEvent = New AutoResetEvent(False)
    Public UIElFromPoint As System.Windows.Controls.Grid

    ''' <summary>
    ''' Вызвать диалог сообщения
    ''' </summary>
    ''' <param name="Message">Сообщение</param>
    ''' <param name="Title">Титульный заголовок</param>
    ''' <param name="TopColor">Цвет титула  0-normal 1-red 2-Yellow 3-Green</param>
    ''' <param name="Type">0-Ok 1-OkCancel 2-YesNo 3-YesNoCancel</param>
    ''' <param name="AnswerTitle">Заполнение -> добавляем поле ввода</param>
    ''' <param name="MessageColor"> 0-white 1-red 2-Yellow 3-Green 4-Blue 5-Purplish-red 6-Saffron 7-Seafoam 8-Sky 9-Purple </param>
    ''' <returns>Возврат: 0-ok/yes 1-no 2-cancel</returns>
    Public Function ShowMessage(ByVal Message As String, Optional ByVal Title As String = "Информация FS Visio", Optional ByVal TopColor As Byte = 0, Optional ByVal Type As Byte = 0, Optional ByVal AnswerTitle As String = "", Optional ByVal MessageColor As Byte = 0) As Byte

        Dim wwin As New MessageVisioWi With {.Owner = My.Application.MainWindow}
        ' The screen origin in the grid's coordinates, negated, gives the grid's top-left on
        ' screen. Example at 96 DPI with no transforms: a grid at screen (100, 50) gives (-100,
        ' -50), so Left is 100 and Top is 50.
        Dim fromSc = UIElFromPoint.PointFromScreen(New System.Windows.Point)
        wwin.Left = fromSc.X * -1
        wwin.Top = fromSc.Y * -1
        wwin.Height = UIElFromPoint.ActualHeight
        wwin.Width = UIElFromPoint.ActualWidth

        wwin.Opacity = 0

        '_____________MESSAGE______________
        wwin.Descr.Text = Message
        ' Colours 5 to 8 reuse those of 1 to 4, 9 has its own, and values above 9 keep the
        ' designed foreground.
        Select Case MessageColor
            Case 0
                wwin.Descr.Foreground = Brushes.WhiteSmoke
            Case 1, 5
                wwin.Descr.Foreground = New SolidColorBrush(Color.FromRgb(255, 192, 192))
            Case 2, 6
                wwin.Descr.Foreground = New SolidColorBrush(Color.FromRgb(255, 255, 192))
            Case 3, 7
                wwin.Descr.Foreground = New SolidColorBrush(Color.FromRgb(192, 255, 215))
            Case 4, 8
                wwin.Descr.Foreground = New SolidColorBrush(Color.FromRgb(192, 255, 255))
            Case 9
                wwin.Descr.Foreground = New SolidColorBrush(Color.FromRgb(255, 192, 255))
        End Select
        '______________ACTION______________
        Select Case Type
            ' Cancel is hidden for Types 0 and 2, and No for Types 0 and 1. A Type above 3 leaves
            ' the buttons as the window defines them.
            Case 0
                wwin.ActionOk.Content = "ОК"
                wwin.ActionOk.Visibility = System.Windows.Visibility.Visible
                wwin.ActionNo.Visibility = System.Windows.Visibility.Hidden
                wwin.ActionCancel.Visibility = System.Windows.Visibility.Hidden
            Case 1
                wwin.ActionOk.Content = "ОК"
                wwin.ActionOk.Visibility = System.Windows.Visibility.Visible
                wwin.ActionNo.Visibility = System.Windows.Visibility.Hidden
                wwin.ActionCancel.Visibility = System.Windows.Visibility.Visible
            Case 2
                wwin.ActionOk.Content = "ДА"
                wwin.ActionOk.Visibility = System.Windows.Visibility.Visible
                wwin.ActionNo.Visibility = System.Windows.Visibility.Visible
                wwin.ActionCancel.Visibility = System.Windows.Visibility.Hidden
            Case 3
                wwin.ActionOk.Content = "ДА"
                wwin.ActionOk.Visibility = System.Windows.Visibility.Visible
                wwin.ActionNo.Visibility = System.Windows.Visibility.Visible
                wwin.ActionCancel.Visibility = System.Windows.Visibility.Visible
        End Select
        wwin.TitleMsg.Text = Title
        '_______________Цвет___________________


        Select Case TopColor
            ' The middle two cases compare against VarMessageBox.Icon members. Unmatched values
            ' keep the title's designed foreground.
            Case 0
                wwin.TitleMsg.Foreground = Brushes.WhiteSmoke
            Case VarMessageBox.Icon.Error
                wwin.TitleMsg.Foreground = New SolidColorBrush(Color.FromRgb(255, 192, 192))
            Case VarMessageBox.Icon.Warning
                wwin.TitleMsg.Foreground = New SolidColorBrush(Color.FromRgb(255, 255, 192))
            Case 3
                wwin.TitleMsg.Foreground = New SolidColorBrush(Color.FromRgb(192, 255, 215))
        End Select


        ' The input field appears only for a non-empty AnswerTitle, and focus is requested before
        ' the window opens.
        If Not String.IsNullOrEmpty(AnswerTitle) Then
            wwin.TitleAnswer.Visibility = System.Windows.Visibility.Visible
            wwin.TitleAnswer.Text = AnswerTitle
            wwin.Answer.Visibility = System.Windows.Visibility.Visible
            wwin.Answer.Focus()
        End If
        ModFS.GlobalMainWindow.MessageBlurGrid.Show(TimeSpan.FromSeconds(0.3))
        ' The handler is attached to this call's own window, so handlers do not build up across
        ' calls.
        AddHandler wwin.NowClosing, Sub() ModFS.GlobalMainWindow.MessageBlurGrid.Hide(TimeSpan.FromSeconds(0.2))
        ' ShowDialog blocks until the window closes, so the values below are read only after the
        ' user answers.
        wwin.ShowDialog()

        Me.lastResult = wwin.nowResult
        ' Read even when no input field was shown; it then holds whatever the hidden box contains.
        Me.lastAnswer = wwin.Answer.Text
        Return Me.lastResult
    End Function
End Class
