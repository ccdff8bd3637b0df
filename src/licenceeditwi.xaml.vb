' Lets the user pick one of four licence types with buttons and returns the pick in returnType.
' Init seeds the current value, and each button click stores its caption, disables that button and
' re-enables the rest, so the disabled button marks the current choice. SetDescr then shows
' matching explanatory text. The exit button or the Enter key closes the window and substitutes a
' default when nothing was chosen.
Imports System.Windows
Imports System.Windows.Controls

Public Class LicenceEditWi
    Inherits Window

    ''' <summary>
    ''' Result of the window: set by Init, replaced by each button click, and defaulted on exit when
    ''' still null or empty.
    ''' </summary>
    Public returnType As String

    Public Sub Init(nowType As String)
        returnType = nowType
        ' With an empty value no button is disabled and no description is shown, so all four stay
        ' clickable.
        If nowType = "" Then Exit Sub
        If returnType = Fr.Content.ToString Then Fr.IsEnabled = False
        If returnType = Sh.Content.ToString Then Sh.IsEnabled = False
        If returnType = Os.Content.ToString Then Os.IsEnabled = False
        If returnType = Co.Content.ToString Then Co.IsEnabled = False
        SetDescr()
    End Sub

    Private Sub ExitSelect_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ExitSelect.Click
        ' The default is applied only on this path (also reached through Enter), so returnType is
        ' never empty after closing this way.
        If String.IsNullOrEmpty(returnType) Then returnType = "Не указано"
        Close()
    End Sub

    Private Sub ButType_Click(sender As Object, e As Windows.RoutedEventArgs) Handles Sh.Click, Fr.Click, Os.Click, Co.Click
        ' The caption is compared with each button's caption. For example, clicking Sh leaves only
        ' Sh disabled and Fr, Os and Co enabled.
        returnType = CType(sender, Button).Content.ToString()
        If CType(sender, Button).Content.ToString() = Fr.Content.ToString Then
            Fr.IsEnabled = False
            Sh.IsEnabled = True
            Os.IsEnabled = True
            Co.IsEnabled = True
        End If
        If CType(sender, Button).Content.ToString() = Sh.Content.ToString Then
            Fr.IsEnabled = True
            Sh.IsEnabled = False
            Os.IsEnabled = True
            Co.IsEnabled = True
        End If
        If CType(sender, Button).Content.ToString() = Os.Content.ToString Then
            Fr.IsEnabled = True
            Sh.IsEnabled = True
            Os.IsEnabled = False
            Co.IsEnabled = True
        End If
        If CType(sender, Button).Content.ToString() = Co.Content.ToString Then
            Fr.IsEnabled = True
            Sh.IsEnabled = True
            Os.IsEnabled = True
            Co.IsEnabled = False
        End If
        SetDescr()
    End Sub

    Private Sub SetDescr()
        ' Matching is by exact literal text, so a returnType equal to none of the four cases
        ' leaves Descr holding its previous text.
        Select Case returnType
            Case "Freeware"
                Descr.Text = "Свободно распространяемые (БЕСПЛАТНЫЕ) полнофункциональные программы. Приобретать подобные программы не нужно." & vbNewLine & vbNewLine & "Они, как правило, распространяются через среду Интернет или в качестве дополнения с платными коммерческими продуктами."
            Case "Shareware"
                Descr.Text = "Условно-бесплатное программное обеспечение -  пользователю бесплатно предоставляется программное обеспечение неполного функционала, то есть с некоторыми ограничениями, действующими до тех пор, пока не будет произведена оплата за полнофункциональный продукт." & vbNewLine & "Ограничения могут быть:" & vbNewLine & vbNewLine & " - функциональными, т.е. пользователю доступны не все функциональные возможности – это так называемые демо-версии (demo);" & vbNewLine & " - временными, т.е. без оплаты продукт в полном функционале работает какое-то календарное время или определенное количество запусков – так называемые пробные версии (trial)."
            Case "Open Source"
                Descr.Text = "Программное обеспечение распространяется на бесплатной основе вместе с исходным кодом. Однако автор уже не отказывается от своих прав." & vbNewLine & vbNewLine & "Существует международная система требований к лицензии на программный продукт, который называется The Open Source Definition (OSD)." & vbNewLine & vbNewLine & "Модифицированное любым соавтором обеспечение должно распространяться на тех же условиях, что и исходный продукт – то есть модифицированное ПО нельзя перевести в платное и коммерческое."
            Case "Commercial"
                Descr.Text = "Коммерческое программное обеспечение, т.е. программное обеспечение, всегда распространяемое только за плату. Оплата должна быть произведена авансом или сразу после получения копии на лицензионном диске или дискете в фирменной упаковке."
        End Select
    End Sub

    Private Sub TimeEditWi_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Enter Then
            ' Both arguments are Nothing because the exit handler does not use them.
            ExitSelect_Click(Nothing, Nothing)
        End If
    End Sub
End Class
