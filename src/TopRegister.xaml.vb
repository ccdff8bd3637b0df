Imports System.Text.RegularExpressions

''' <summary>
''' Registration panel with two stages: fields for nick, login, password and its repeat, then an
''' activation-code field. Each field is checked live as the user types, and server calls run off
''' the UI thread.
''' </summary>
Public Class TopRegister

    ''' <summary>
    ''' Raised when the panel starts closing, before the fade-out begins, so listeners hear of it
    ''' while the panel is still attached.
    ''' </summary>
    Public Event Closing()

    ''' <summary>
    ''' Also called directly with Nothing from the worker threads' success and mail-failure paths.
    ''' It is always run through Dispatcher.Invoke, so it runs on the UI thread.
    ''' </summary>
    Private Sub CloseButton_Click(sender As Object) Handles CloseButton.Click
        RaiseEvent Closing()
        ' Fades opacity from its current value to 0 over 0.2 seconds. The panel is only removed
        ' from the tree after the fade completes.
        Dim dbAn As New Animation.DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
        AddHandler dbAn.Completed, Sub()
                                       ' Assumes the direct parent is a Grid; CType throws if it
                                       ' is another kind of panel. Removing the element from
                                       ' Children is what actually closes the registration panel.
                                       CType(Parent, Grid).Children.Remove(Me)
                                   End Sub
        Me.BeginAnimation(OpacityProperty, dbAn)
    End Sub

#Region "Проверки правильности заполнения всех полей "
    ''' <summary>
    ''' Set True only when the last check in Nick_TextChanged passes. RegisterButton_Click reads it
    ''' to decide whether the nick is usable.
    ''' </summary>
    Dim _NickStatus As Boolean = False
    ''' <summary>
    ''' Each change first resets the status, colour, indicator and error text. Then it runs the
    ''' checks in order, and the first one that fails throws an exception whose message goes to
    ''' ErrorBlock.
    ''' </summary>
    Private Sub Nick_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Nick.TextChanged
        ErrorBlock.Text = ""
        _NickStatus = False
        Nick.Background = Brushes.Gainsboro
        NickStat.Visibility = Visibility.Hidden
        ' Assigning the trimmed text raises TextChanged again. The nested run sees text that is
        ' already trimmed and assigns an equal value, so the nesting stops after one level.
        Nick.Text = Nick.Text.Trim
        ' An empty field leaves the status False with no error shown. The Register button then
        ' flags it instead.
        If String.IsNullOrEmpty(Nick.Text) Then Exit Sub
        Try
            If Nick.Text.Length < 3 Then Throw New Exception("Минимальная длинна ника - 3 символа")

            ' Requires the first character to be a Cyrillic or Latin letter. For example, "1abc"
            ' fails here and "_abc" also fails, although the message only mentions digits.
            Dim CheckNick As New Regex("(^[а-яА-ЯёЁ])|(^[a-zA-Z])")
            ' The whole nick must come from a single alphabet plus underscore and digits. For
            ' example, "Ivan_1" passes, but a nick mixing Latin and Cyrillic letters matches
            ' neither alternative.
            Dim ReCheck As New Regex("(^[а-яА-ЯёЁ_0-9]+$)|(^[a-zA-Z_0-9]+$)")
            ' In .NET, \W matches any non-word character. Cyrillic and Latin letters, digits and
            ' underscore are word characters, so this only catches punctuation, spaces and other
            ' symbols.
            Dim CheckSymbolAndEn As New Regex("\W")

            Dim Match As Match = CheckNick.Match(Nick.Text)
            If Match.Success = False Then Throw New Exception("Ник не должен начинаться с цифры!")

            Match = CheckSymbolAndEn.Match(Nick.Text)
            If Match.Success Then Throw New Exception("Запрещены символы в нике!")

            ' Runs after the \W check, so a failure here can only come from letters of both
            ' alphabets appearing in one nick.
            Match = ReCheck.Match(Nick.Text)
            If Match.Success = False Then Throw New Exception("Запрещено чередование раскладок в нике!")

            ' The comparison is on the lower-cased text, so any capitalisation of these two
            ' reserved names is rejected.
            If Nick.Text.ToLower = "администратор" Then Throw New Exception("Нельзя использовать ник ""Администратор""")
            If Nick.Text.ToLower = "модератор" Then Throw New Exception("Нельзя использовать ник ""Модератор""")


            ' Success state: a green brush and the "D" text on the indicator. The catch block
            ' below uses red and "E" for failure.
            NickStat.Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 70))
            NickStat.Text = "D"
            NickStat.Visibility = Visibility.Visible
            _NickStatus = True
        Catch ex As Exception
            ErrorBlock.Text = ex.Message
            Nick.Background = Brushes.Bisque
            NickStat.Foreground = Brushes.Red
            NickStat.Text = "E"
            NickStat.Visibility = Visibility.Visible
        End Try
    End Sub

    ''' <summary>
    ''' Set True only when the login passes the e-mail pattern. RegisterButton_Click reads it.
    ''' </summary>
    Dim _LoginStatus As Boolean = False
    Private Sub Login_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Login.TextChanged
        ErrorBlock.Text = ""
        _LoginStatus = False
        Login.Background = Brushes.Gainsboro
        EmailStat.Visibility = Visibility.Hidden
        ' Same trim-and-reassign pattern as the nick: the nested TextChanged sees text that is
        ' already trimmed and stops there.
        Login.Text = Login.Text.Trim
        If String.IsNullOrEmpty(Login.Text) Then Exit Sub

        Try
            ' Needs a local part with no @ or whitespace, then one @, then a domain of letters,
            ' digits or hyphens with at least one dot-separated label after it. A domain without a
            ' dot fails.
            Dim CheckEmail As New Regex("^[^@\s]+(@)[a-zA-Z0-9-]+(\.[a-zA-Z0-9-]+)+$")
            Dim Match As Match = CheckEmail.Match(Login.Text)
            If Match.Success = False Then Throw New Exception("Некорректный адрес электронной почты!")

            EmailStat.Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 70))
            EmailStat.Text = "D"
            EmailStat.Visibility = Visibility.Visible
            _LoginStatus = True
        Catch ex As Exception
            ErrorBlock.Text = ex.Message
            Login.Background = Brushes.Bisque
            EmailStat.Foreground = Brushes.Red
            EmailStat.Text = "E"
            EmailStat.Visibility = Visibility.Visible
        End Try
    End Sub

    ''' <summary>
    ''' Set True only when the password is long enough and the repeat matches it exactly.
    ''' </summary>
    Dim _PasswordStatus As Boolean = False
    ''' <summary>
    ''' Handles changes in both password boxes, so editing either one re-checks the pair. The repeat
    ''' box cannot turn valid on its own until it equals the first box.
    ''' </summary>
    Private Sub Password_PasswordChanged() Handles Password.PasswordChanged, PasswordRe.PasswordChanged
        ErrorBlock.Text = ""
        _PasswordStatus = False
        Password.Background = Brushes.Gainsboro
        PassStat.Visibility = Visibility.Hidden
        ' Only the first box is tested for emptiness. If it is empty, the repeat box keeps
        ' whatever background it had.
        If String.IsNullOrEmpty(Password.Password) Then Exit Sub

        ' The repeat box is marked as not yet confirmed before the checks run. It only goes back
        ' to Gainsboro when both checks pass.
        PasswordRe.Background = Brushes.Bisque
        Try
            If Password.Password.Length < 6 Then Throw New Exception("Минимальная длинна пароля - 6 символов")
            ' The comparison is ordinal and case-sensitive. A six-character password with an empty
            ' repeat box fails here, not on length.
            If PasswordRe.Password <> Password.Password Then Throw New Exception("Пароли не совпадают")

            PassStat.Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 70))
            PassStat.Text = "D"
            PassStat.Visibility = Visibility.Visible
            PasswordRe.Background = Brushes.Gainsboro
            _PasswordStatus = True
        Catch ex As Exception
            ErrorBlock.Text = ex.Message
            Password.Background = Brushes.Bisque
            PassStat.Foreground = Brushes.Red
            PassStat.Text = "E"
            PassStat.Visibility = Visibility.Visible
        End Try
    End Sub

    ''' <summary>
    ''' Set True only when the activation code is exactly six digits. ActivateButton_Click reads it.
    ''' </summary>
    Dim _CheckCodeStatus As Boolean = False
    Private Sub CheckCode_TextChanged(sender As Object, e As TextChangedEventArgs) Handles CheckCode.TextChanged
        ErrorBlock.Text = ""
        _CheckCodeStatus = False
        ' The neutral background for this field is a light green instead of Gainsboro, so the code
        ' field stays visually distinct while it is valid or empty.
        CheckCode.Background = New SolidColorBrush(Color.FromRgb(139, 255, 176))
        CodeStat.Visibility = Visibility.Hidden
        If String.IsNullOrEmpty(CheckCode.Text) Then Exit Sub

        Try
            ' Length is checked first. For example, "12345" fails with the length message before
            ' any digit test.
            If CheckCode.Text.Length <> 6 Then Throw New Exception("Длина кода проверки - 6 цифр")
            Dim S As String = CheckCode.Text
            Dim I As Integer = 0
            ' Both tests are needed. Integer.TryParse accepts a leading sign, so "-12345" parses,
            ' but the regex rejects it because it allows digits only. Any six digits, up to
            ' 999999, fit in an Integer.
            If Integer.TryParse(S, I) = False OrElse Regex.IsMatch(S, "^[0-9]+$") = False Then Throw New Exception("Код проверки должен быть числом!")

            CodeStat.Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 70))
            CodeStat.Text = "D"
            CodeStat.Visibility = Visibility.Visible
            _CheckCodeStatus = True
        Catch ex As Exception
            ErrorBlock.Text = ex.Message
            CheckCode.Background = Brushes.Bisque
            CodeStat.Foreground = Brushes.Red
            CodeStat.Text = "E"
            CodeStat.Visibility = Visibility.Visible
        End Try
    End Sub
#End Region

#Region "Логика регистрации"
    ''' <summary>
    ''' Enter in any first-stage field submits, but only while the Register button is enabled. That
    ''' button is disabled during a request, so repeated Enter presses cannot start a second
    ''' request.
    ''' </summary>
    Private Sub LoginNickAndPass_KeyDown(sender As Object, e As KeyEventArgs) Handles Login.KeyDown, Nick.KeyDown, Password.KeyDown, PasswordRe.KeyDown
        If e.Key = Key.Enter And RegisterButton.Enable Then RegisterButton_Click(RegisterButton)
    End Sub
    Private Sub Code_KeyDown(sender As Object, e As KeyEventArgs) Handles CheckCode.KeyDown
        If e.Key = Key.Enter And ActivateButton.Enable Then ActivateButton_Click(ActivateButton)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Every field that is not yet valid is marked, so the user sees all
    ''' problems at once, and the request only starts when all three statuses are True.
    ''' </summary>
    Private Sub RegisterButton_Click(sender As Object) Handles RegisterButton.Click
        If _NickStatus = False Then Nick.Background = Brushes.Bisque
        If _LoginStatus = False Then Login.Background = Brushes.Bisque
        If _PasswordStatus = False Then
            Password.Background = Brushes.Bisque
            PasswordRe.Background = Brushes.Bisque
        End If
        If _NickStatus = False Or _LoginStatus = False Or _PasswordStatus = False Then
            ErrorBlock.Text = "Информация в полях указана неверно. Правильно заполните поля"
            Exit Sub
        End If
        ErrorBlock.Text = ""
        '--- Запуск процесса регистрации
        LoadRegAnim.StartAnimation()
        ' Inputs are locked for the whole request. On success they stay locked, which keeps the
        ' login and password that activation later resends equal to what was registered.
        RegisterButton.Enable = False
        Nick.IsEnabled = False
        Login.IsEnabled = False
        EmailHide.IsEnabled = False
        Password.IsEnabled = False
        PasswordRe.IsEnabled = False
        DescrBlock.Text = "Проверка данных..."
        ' A fresh LoadUpdTCP per request: fields are filled into DataQuery before the worker
        ' thread starts, and the server reply is read from InDataHash. The plain password is not
        ' put into the query; only the value from GetSHA256Password is.
        Dim Sync As New LoadUpdTCP
        Sync.DataQuery.TryAdd("Ник", Nick.Text)
        Sync.DataQuery.TryAdd("Логин", Login.Text)
        Sync.DataQuery.TryAdd("Пароль", GetSHA256Password(Password.Password))
        Sync.DataQuery.TryAdd("Скрывать Email", EmailHide.IsChecked.ToString)
        ' The network call runs on a thread-pool thread so the UI keeps drawing the loading
        ' animation. Every control access from here must go through Dispatcher.Invoke, because the
        ' controls belong to the UI thread.
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       If Sync.SendQuery("PreRegister") = False Then Throw New Exception(Sync.ErrData)
                                                       ' Any of these reply keys turns into an exception
                                                       ' whose message is the server's text. The catch
                                                       ' block then shows that text in ErrorBlock and
                                                       ' unlocks the form.
                                                       If Sync.InDataHash.ContainsKey("Отказ") = True Then Throw New Exception(Sync.InDataHash("Отказ"))
                                                       If Sync.InDataHash.ContainsKey("Вход") = True Then Throw New Exception(Sync.InDataHash("Вход"))
                                                       If Sync.InDataHash.ContainsKey("Восстановление") = True Then Throw New Exception(Sync.InDataHash("Восстановление"))
                                                       ' This key means the account step could not deliver
                                                       ' the activation code. Instead of an inline error, a
                                                       ' global message is shown and the panel closes, so
                                                       ' the user does not reach the code stage.
                                                       If Sync.InDataHash.ContainsKey("XMail") = True Then
                                                           Console.WriteConsole("Ошибка 64: Ошибка получения кода активации учетной записи", MsgType.Error, 0)
                                                           Dispatcher.Invoke(Sub()
                                                                                 GlobalMessageEl.ShowMessage(Sync.InDataHash("XMail"), "Регистрация FS Visio", 2, 0, "", 0)
                                                                             End Sub)
                                                           Dispatcher.Invoke(Sub()
                                                                                 LoadRegAnim.StopAnimation()
                                                                             End Sub)
                                                           Dispatcher.Invoke(Sub()
                                                                                 CloseButton_Click(Nothing)
                                                                             End Sub)
                                                           Exit Sub
                                                       End If

                                                       ' Success moves the panel to its second stage. The
                                                       ' description changes, first-stage-only controls
                                                       ' collapse, and the code grid and Activate button
                                                       ' appear.
                                                       Dispatcher.Invoke(Sub()
                                                                             DescrBlock.Text = "Вы зарегистрированы! Для проверки введеных данных, на указанный электронный адрес выслан код подтверждения регистрации. Введите его в поле ниже и нажмите ""Активировать"""
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             RegisterButton.Visibility = Visibility.Collapsed
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             LoadRegAnim.StopAnimation()
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             PasswordRe.Visibility = Visibility.Collapsed
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             PasswordReDescr.Visibility = Visibility.Collapsed
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             EmailHide.Visibility = Visibility.Collapsed
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             CodeGrid.Visibility = Visibility.Visible
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ActivateButton.Visibility = Visibility.Visible
                                                                         End Sub)
                                                   Catch ex As Exception
                                                       ' If SendQuery itself failed, ErrData is non-empty
                                                       ' and no console entry is written here. An empty
                                                       ' ErrData means the failure came from a server reply
                                                       ' key or some other exception, which is logged.
                                                       If String.IsNullOrEmpty(Sync.ErrData) Then Console.WriteConsole("Ошибка 64: Ошибка проверки данных регистрации. Причина - " & ex.Message, MsgType.Error, 0)
                                                       Dispatcher.Invoke(Sub()
                                                                             ErrorBlock.Text = ex.Message
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             LoadRegAnim.StopAnimation()
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ' Restores the first stage so the user can correct
                                                                             ' the fields and try again. The status flags were
                                                                             ' not changed by the request, so the values still
                                                                             ' pass.
                                                                             RegisterButton.Enable = True
                                                                             Nick.IsEnabled = True
                                                                             Login.IsEnabled = True
                                                                             EmailHide.IsEnabled = True
                                                                             Password.IsEnabled = True
                                                                             PasswordRe.IsEnabled = True
                                                                             DescrBlock.Text = "Заполните поля ниже и нажмите ""Зарегистироваться"""
                                                                         End Sub)
                                                   End Try
                                               End Sub)
    End Sub

    ''' <summary>
    ''' Second stage: requires a valid six-digit code, then sends it together with the login and the
    ''' hashed password from the still-locked first-stage fields.
    ''' </summary>
    Private Sub ActivateButton_Click(sender As Object) Handles ActivateButton.Click
        If _CheckCodeStatus = False Then
            CheckCode.Background = Brushes.Bisque
            ErrorBlock.Text = "Проверочный код указан неверно. Правильно заполните поле"
            Exit Sub
        End If
        ErrorBlock.Text = ""
        '--- Запуск процесса активации
        LoadRegAnim.StartAnimation()
        ActivateButton.Enable = False
        CheckCode.IsEnabled = False
        DescrBlock.Text = "Активация учетной записи..."
        ' Another separate LoadUpdTCP instance, with the same pattern as registration: the query
        ' is filled on the UI thread and sent from a thread-pool thread.
        Dim Sync As New LoadUpdTCP
        Sync.DataQuery.TryAdd("Код", CheckCode.Text)
        Sync.DataQuery.TryAdd("Логин", Login.Text)
        Sync.DataQuery.TryAdd("Пароль", GetSHA256Password(Password.Password))
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       ' A transport failure throws with ErrData. A reply
                                                       ' carrying the refusal key throws with the server's
                                                       ' message.
                                                       If Sync.SendQuery("ActRegister") = False Then Throw New Exception(Sync.ErrData)
                                                       If Sync.InDataHash.ContainsKey("Отказ") = True Then Throw New Exception(Sync.InDataHash("Отказ"))

                                                       Dispatcher.Invoke(Sub()
                                                                             DescrBlock.Text = "Учетная запись подтверждена!"
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             LoadRegAnim.StopAnimation()
                                                                         End Sub)
                                                       ' Starts the 0.2-second fade and schedules removal
                                                       ' of the panel. The success message is shown after
                                                       ' it.
                                                       Dispatcher.Invoke(Sub()
                                                                             CloseButton_Click(Nothing)
                                                                         End Sub)
                                                       ' The wait runs on the worker thread and matches the
                                                       ' fade length, so the global success message appears
                                                       ' after the panel has disappeared.
                                                       Threading.Thread.Sleep(200)
                                                       Dispatcher.Invoke(Sub()
                                                                             GlobalMessageEl.ShowMessage("Вы успешно зарегистрировались и прошли проверку! Теперь можете войти под своим логином и паролем. " & vbNewLine & vbNewLine & "Запомните ваш логин и пароль! :)", "Регистрация FS Visio", 3, 0, "", 0)
                                                                         End Sub)
                                                   Catch ex As Exception
                                                       ' Same rule as registration: only failures that did
                                                       ' not come from SendQuery are logged.
                                                       If String.IsNullOrEmpty(Sync.ErrData) Then Console.WriteConsole("Ошибка 66: Ошибка проверки кода активации. Причина - " & ex.Message, MsgType.Error, 0)
                                                       Dispatcher.Invoke(Sub()
                                                                             ErrorBlock.Text = ex.Message
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             LoadRegAnim.StopAnimation()
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ' Unlocks only the code field and the Activate
                                                                             ' button, so the user can retype the code. The
                                                                             ' first-stage fields stay locked and collapsed.
                                                                             ActivateButton.Enable = True
                                                                             CheckCode.IsEnabled = True
                                                                             DescrBlock.Text = "На указанный электронный адрес выслан код подтверждения регистрации. Введите его в поле ниже и нажмите ""Активировать"""
                                                                         End Sub)
                                                   End Try
                                               End Sub)
    End Sub
#End Region

End Class
