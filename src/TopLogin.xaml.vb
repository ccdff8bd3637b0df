Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Login overlay with three flows: signing in with an email login and password, activating an
''' account with a six-digit code when the server asks for it, and a three-stage password recovery.
''' Each input's change handler checks the value locally, shows a D or E mark and sets a private
''' status flag. The button handlers will not proceed until the relevant flags are True. Accepted
''' input is packed into a LoadUpdTCP query and sent on a thread-pool thread, and every control
''' access from that thread goes through Dispatcher.Invoke. On success the overlay fades out,
''' removes itself from its parent Grid and passes the query object to
''' GlobalMainWindow.UPanel.OnLogOk.
''' </summary>
Public Class TopLogin
    ''' <summary>
    ''' Raised as soon as closing begins, before the 0.2-second fade starts.
    ''' </summary>
    Public Event Closing()
    ''' <summary>
    ''' Handles both close buttons and is also invoked with Nothing after a successful login or
    ''' activation, so sender is never read.
    ''' </summary>
    Private Sub CloseButton_Click(sender As Object) Handles CloseButton.Click, CloseButton2.Click
        RaiseEvent Closing()
        Dim NewDoubleAnim As New Animation.DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
        ' Removal waits for Completed so the fade stays visible; the CType cast requires the
        ' overlay's parent to be a Grid.
        AddHandler NewDoubleAnim.Completed, Sub() CType(Me.Parent, Grid).Children.Remove(Me)
        Me.BeginAnimation(OpacityProperty, NewDoubleAnim)
    End Sub

#Region "Вкладка вход"
    ''' <summary>
    ''' True only while Login holds an address that matched the pattern below; JoinButton_Click
    ''' relies on it instead of checking the text again.
    ''' </summary>
    Private _LoginStatus As Boolean = False
    Private Sub Login_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Login.TextChanged
        ' All resets run first, so an empty field exits with the flag False and the mark hidden.
        ' ErrorBlock is shared, so typing in one field clears a message left by another.
        ErrorBlock.Text = ""
        _LoginStatus = False
        Login.Background = Brushes.Gainsboro
        EmailStat.Visibility = Visibility.Hidden
        ' Writing the trimmed text back keeps surrounding spaces out of the login, and the check
        ' below runs on the trimmed value.
        Login.Text = Login.Text.Trim
        If String.IsNullOrEmpty(Login.Text) Then Exit Sub
        'Анализ ввода логина (эл. почты)
        Try
            Dim TestMail As New Text.RegularExpressions.Regex("^[^@\s]+(@)[a-zA-Z0-9-]+(\.[a-zA-Z0-9-]+)+$")
            Dim MailResult = TestMail.Match(Login.Text)
            ' Failure is signalled by throwing, so the Catch block is the single error-display
            ' path and its message goes to ErrorBlock.
            If Not MailResult.Success Then Throw New Exception("Некорректный адрес электронной почты!")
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
    ''' Set only when the password has at least six characters; length is the only local rule here.
    ''' </summary>
    Private _PasswordStatus As Boolean = False
    Private Sub Password_PasswordChanged() Handles Password.PasswordChanged
        ErrorBlock.Text = ""
        _PasswordStatus = False
        Password.Background = Brushes.Gainsboro
        PassStat.Visibility = Visibility.Hidden
        If String.IsNullOrEmpty(Password.Password) Then Exit Sub
        'Анализ ввода пароля
        Try
            ' Example: "12345" (5 characters) throws and shows the message, while "123456" passes.
            If Password.Password.Length < 6 Then Throw New Exception("Минимальная длинна пароля - 6 символов")
            PassStat.Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 70))
            PassStat.Text = "D"
            PassStat.Visibility = Visibility.Visible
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
    ''' Gates ActivateButton_Click; set only for exactly six ASCII digits.
    ''' </summary>
    Private _CheckCodeStatus As Boolean = False
    Private Sub CheckCode_TextChanged(sender As Object, e As TextChangedEventArgs) Handles CheckCode.TextChanged
        ErrorBlock.Text = ""
        _CheckCodeStatus = False
        ' The reset colour for this field is a light green rather than the Gainsboro used by the
        ' login fields.
        CheckCode.Background = New SolidColorBrush(Color.FromRgb(139, 255, 176))
        CodeStat.Visibility = Visibility.Hidden
        If String.IsNullOrEmpty(CheckCode.Text) Then Exit Sub
        'Анализ ввода кода проверки
        Try
            If CheckCode.Text.Length <> 6 Then Throw New Exception("Длина кода проверки - 6 цифр")
            Dim TestCheckCodeRes As Integer
            ' Both tests are needed: "-12345" has six characters and parses as an Integer but
            ' fails the digits-only pattern. Any six-digit string fits in an Integer.
            If Not Integer.TryParse(CheckCode.Text, TestCheckCodeRes) OrElse Not Text.RegularExpressions.Regex.IsMatch(CheckCode.Text, "^[0-9]+$") Then Throw New Exception("Код проверки должен быть числом!")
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

    ''' <summary>
    ''' Enter in either field acts like clicking JoinButton, but only while its Enable property is
    ''' True, so a request already in flight is not started again.
    ''' </summary>
    Private Sub LoginAndPass_KeyDown(sender As Object, e As KeyEventArgs) Handles Login.KeyDown, Password.KeyDown
        If e.Key = Key.Enter And JoinButton.Enable Then JoinButton_Click(JoinButton)
    End Sub
    ''' <summary>
    ''' Same Enter shortcut for the activation code field, gated on ActivateButton.Enable.
    ''' </summary>
    Private Sub Code_KeyDown(sender As Object, e As KeyEventArgs) Handles CheckCode.KeyDown
        If e.Key = Key.Enter And ActivateButton.Enable Then ActivateButton_Click(ActivateButton)
    End Sub

    ''' <summary>
    ''' Also reached from the Enter shortcut. After the local checks it disables the inputs and
    ''' sends the login and processed password under the query name "Login". The response either
    ''' refuses, asks for activation, or accepts.
    ''' </summary>
    Private Sub JoinButton_Click(sender As Object) Handles JoinButton.Click
        ' Each field is highlighted separately before the combined check, so the user sees every
        ' invalid field at once.
        If _LoginStatus = False Then Login.Background = Brushes.Bisque
        If _PasswordStatus = False Then Password.Background = Brushes.Bisque
        If _LoginStatus = False Or _PasswordStatus = False Then
            ErrorBlock.Text = "Информация в полях указана неверно. Правильно заполните поля"
            Exit Sub
        End If
        ErrorBlock.Text = ""
        LoadAnim.StartAnimation()
        ' Disabling the button and inputs keeps the values fixed while the background request
        ' runs; only the Catch path below enables them again.
        JoinButton.Enable = False
        Login.IsEnabled = False
        SaveJoinData.IsEnabled = False
        Password.IsEnabled = False
        DescrBlock.Text = "Проверка данных..."
        'Выполняем подключение
        Dim jTCP As New LoadUpdTCP
        jTCP.DataQuery.TryAdd("Логин", Login.Text)
        ' The password is sent only after passing through GetSHA256Password, not as typed; the
        ' activation and recovery queries do the same.
        jTCP.DataQuery.TryAdd("Пароль", GetSHA256Password(Password.Password))
        ThreadPool.QueueUserWorkItem(
        Sub()
            ' Runs on a pool thread, so each control read or write is marshalled with
            ' Dispatcher.Invoke, which waits until the UI thread has run it.
            Try
                ' A transport failure shows up as SendQuery returning False with the reason in
                ' ErrData. A refusal arrives as an "Отказ" key, and its value becomes the shown
                ' message.
                If Not jTCP.SendQuery("Login") Then Throw New Exception(jTCP.ErrData)
                If jTCP.InDataHash.ContainsKey("Отказ") Then Throw New Exception(jTCP.InDataHash("Отказ"))
                ' An "Активация" key means the account still needs its emailed code, and an
                ' "XMail" key alongside it is treated as an error message. Otherwise the UI
                ' switches to code entry, and Login and Password stay disabled because
                ' ActivateButton_Click sends both again.
                If jTCP.InDataHash.ContainsKey("Активация") Then
                    If jTCP.InDataHash.ContainsKey("XMail") Then Throw New Exception(jTCP.InDataHash("XMail"))
                    Me.Dispatcher.Invoke(Sub() JoinButton.Visibility = Visibility.Hidden)
                    Me.Dispatcher.Invoke(Sub() ForgotButton.Visibility = Visibility.Hidden)
                    Me.Dispatcher.Invoke(Sub() ActivateButton.Visibility = Visibility.Visible)
                    Me.Dispatcher.Invoke(Sub() CodeGrid.Visibility = Visibility.Visible)
                    Me.Dispatcher.Invoke(Sub() DescrBlock.Text = "На указанный электронный адрес выслан код подтверждения регистрации. Введите его в поле ниже и нажмите ""Активировать""")
                    Me.Dispatcher.Invoke(Sub() LoadAnim.StopAnimation())
                Else
                    Me.Dispatcher.Invoke(Sub() DescrBlock.Text = "Авторизация успешна!")
                    ' IsChecked is a nullable Boolean read on the UI thread; comparing it with
                    ' True treats Nothing as not checked.
                    Dim saveChecked As Boolean? = Nothing
                    Me.Dispatcher.Invoke(Sub() saveChecked = SaveJoinData.IsChecked)
                    ' When saving is requested, the login and the GetSHA256Password result are
                    ' stored with SetParameter under last_login and last_pass; the typed password
                    ' text is not stored.
                    If saveChecked = True Then
                        Dim SL As String = ""
                        Me.Dispatcher.Invoke(Sub() SL = Login.Text)
                        SetParameter("last_login", SL)
                        Me.Dispatcher.Invoke(Sub() SL = Password.Password)
                        SetParameter("last_pass", GetSHA256Password(SL))
                    End If
                    Me.Dispatcher.Invoke(Sub() LoadAnim.StopAnimation())
                    ' Order matters: the overlay starts fading and raises Closing before OnLogOk
                    ' receives jTCP with the server's response data.
                    Me.Dispatcher.Invoke(Sub() CloseButton_Click(Nothing))
                    Me.Dispatcher.Invoke(Sub() GlobalMainWindow.UPanel.OnLogOk(jTCP))
                End If
            Catch ex As Exception
                ' Logs only when ErrData is empty. That means the exception came from a refusal,
                ' an XMail message or an unexpected error, rather than a transport failure already
                ' reported by SendQuery.
                If String.IsNullOrEmpty(jTCP.ErrData) Then Console.WriteConsole("Ошибка 8: Ошибка при выполнении авторизации. Причина - " & ex.Message, 1, 0)
                Me.Dispatcher.Invoke(Sub() ErrorBlock.Text = ex.Message)
                Me.Dispatcher.Invoke(Sub() LoadAnim.StopAnimation())
                ' Restores the state from before the click so the user can correct the fields and
                ' retry.
                Me.Dispatcher.Invoke(Sub()
                                         JoinButton.Enable = True
                                         Login.IsEnabled = True
                                         SaveJoinData.IsEnabled = True
                                         Password.IsEnabled = True
                                         DescrBlock.Text = "Для входа введите логин и пароль"
                                     End Sub)
            End Try
        End Sub
        )
    End Sub
    ''' <summary>
    ''' Sends the code together with the login and processed password, again under the "Login" query
    ''' name. Success follows the same save-and-close path as a direct login. Login and Password
    ''' remain disabled from the earlier attempt, so the values sent are the ones that triggered
    ''' activation.
    ''' </summary>
    Private Sub ActivateButton_Click(sender As Object) Handles ActivateButton.Click
        If _CheckCodeStatus = False Then
            CheckCode.Background = Brushes.Bisque
            ErrorBlock.Text = "Проверочный код указан неверно. Правильно заполните поле"
            Exit Sub
        End If
        ErrorBlock.Text = ""
        LoadAnim.StartAnimation()
        ActivateButton.Enable = False
        CheckCode.IsEnabled = False
        DescrBlock.Text = "Активация учетной записи..."
        'Выполняем подключение
        Dim jTCP As New LoadUpdTCP
        jTCP.DataQuery.TryAdd("Код", CheckCode.Text)
        jTCP.DataQuery.TryAdd("Логин", Login.Text)
        jTCP.DataQuery.TryAdd("Пароль", GetSHA256Password(Password.Password))
        ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                If Not jTCP.SendQuery("Login") Then Throw New Exception(jTCP.ErrData)
                If jTCP.InDataHash.ContainsKey("Отказ") Then Throw New Exception(jTCP.InDataHash("Отказ"))
                Me.Dispatcher.Invoke(Sub() DescrBlock.Text = "Авторизация успешна!")
                Dim saveChecked As Boolean? = Nothing
                Me.Dispatcher.Invoke(Sub() saveChecked = SaveJoinData.IsChecked)
                If saveChecked = True Then
                    Dim SL As String = ""
                    Me.Dispatcher.Invoke(Sub() SL = Login.Text)
                    SetParameter("last_login", SL)
                    Me.Dispatcher.Invoke(Sub() SL = Password.Password)
                    SetParameter("last_pass", GetSHA256Password(SL))
                End If
                Me.Dispatcher.Invoke(Sub() LoadAnim.StopAnimation())
                Me.Dispatcher.Invoke(Sub() CloseButton_Click(Nothing))
                Me.Dispatcher.Invoke(Sub() GlobalMainWindow.UPanel.OnLogOk(jTCP))
            Catch ex As Exception
                ' On failure only the code field and ActivateButton come back, leaving the user on
                ' the activation step.
                If String.IsNullOrEmpty(jTCP.ErrData) Then Console.WriteConsole("Ошибка 66: Ошибка проверки кода активации. Причина - " & ex.Message, 1, 0)
                Me.Dispatcher.Invoke(Sub() ErrorBlock.Text = ex.Message)
                Me.Dispatcher.Invoke(Sub() LoadAnim.StopAnimation())
                Me.Dispatcher.Invoke(Sub()
                                         ActivateButton.Enable = True
                                         CheckCode.IsEnabled = True
                                         DescrBlock.Text = "На указанный электронный адрес выслан код подтверждения регистрации. Введите его в поле ниже и нажмите ""Активировать"""
                                     End Sub)
            End Try
        End Sub
        )
    End Sub
    ''' <summary>
    ''' Switches to the recovery panel, and toggling Enable keeps only one of ForgotButton and
    ''' BackButton enabled at a time.
    ''' </summary>
    Private Sub ForgotButton_Click(sender As Object) Handles ForgotButton.Click
        A_ShowAfterHideUI(JoinPanel, ForgotPanel, 0.5, 0.5)
        ForgotButton.Enable = False
        BackButton.Enable = True
    End Sub
#End Region

#Region "Вкладка восстановления пароля"
    Private Sub BackButton_Click(sender As Object) Handles BackButton.Click
        A_ShowAfterHideUI(ForgotPanel, JoinPanel, 0.5, 0.5)
        BackButton.Enable = False
        ForgotButton.Enable = True
    End Sub

    ''' <summary>
    ''' The recovery-tab flags mirror the login-tab ones but report to ErrorBlock2.
    ''' </summary>
    Private _LoginReStatus As Boolean = False
    Private Sub LoginForgot_TextChanged(sender As Object, e As TextChangedEventArgs) Handles LoginForgot.TextChanged
        ErrorBlock2.Text = ""
        _LoginReStatus = False
        LoginForgot.Background = Brushes.Gainsboro
        EmailReStat.Visibility = Visibility.Hidden
        ' Same trim-and-match rule as the login field above.
        LoginForgot.Text = LoginForgot.Text.Trim
        If String.IsNullOrEmpty(LoginForgot.Text) Then Exit Sub
        'Анализ ввода логина (эл. почты)
        Try
            Dim TestMail As New Text.RegularExpressions.Regex("^[^@\s]+(@)[a-zA-Z0-9-]+(\.[a-zA-Z0-9-]+)+$")
            Dim MailResult = TestMail.Match(LoginForgot.Text)
            If Not MailResult.Success Then Throw New Exception("Некорректный адрес электронной почты!")
            EmailReStat.Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 70))
            EmailReStat.Text = "D"
            EmailReStat.Visibility = Visibility.Visible
            _LoginReStatus = True
        Catch ex As Exception
            ErrorBlock2.Text = ex.Message
            LoginForgot.Background = Brushes.Bisque
            EmailReStat.Foreground = Brushes.Red
            EmailReStat.Text = "E"
            EmailReStat.Visibility = Visibility.Visible
        End Try
    End Sub

    Private _CodeReStatus As Boolean = False
    Private Sub CheckReCode_TextChanged(sender As Object, e As TextChangedEventArgs) Handles CheckReCode.TextChanged
        ErrorBlock2.Text = ""
        _CodeReStatus = False
        CheckReCode.Background = New SolidColorBrush(Color.FromRgb(139, 255, 176))
        CodeReStat.Visibility = Visibility.Hidden
        If String.IsNullOrEmpty(CheckReCode.Text) Then Exit Sub
        'Анализ ввода кода проверки
        Try
            ' The recovery code has nine characters. "123456789" fits in an Integer, so TryParse
            ' succeeds and the regex decides, rejecting forms such as "-12345678".
            If CheckReCode.Text.Length <> 9 Then Throw New Exception("Длина кода восстановления - 9 цифр")
            Dim TestCheckReCodeRest As Integer
            If Not Integer.TryParse(CheckReCode.Text, TestCheckReCodeRest) OrElse Not Text.RegularExpressions.Regex.IsMatch(CheckReCode.Text, "^[0-9]+$") Then Throw New Exception("Код восстановления должен быть числом!")
            CodeReStat.Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 70))
            CodeReStat.Text = "D"
            CodeReStat.Visibility = Visibility.Visible
            _CodeReStatus = True
        Catch ex As Exception
            ErrorBlock2.Text = ex.Message
            CheckReCode.Background = Brushes.Bisque
            CodeReStat.Foreground = Brushes.Red
            CodeReStat.Text = "E"
            CodeReStat.Visibility = Visibility.Visible
        End Try
    End Sub

    Private _PasswordReStatus As Boolean = False
    ''' <summary>
    ''' Handles changes in either box, so editing the confirmation runs the check again. Password2
    ''' drives it: an empty Password2 exits with the flag False, whatever PasswordRe holds.
    ''' </summary>
    Private Sub PasswordRe_PasswordChanged() Handles Password2.PasswordChanged, PasswordRe.PasswordChanged
        ErrorBlock2.Text = ""
        _PasswordReStatus = False
        Password2.Background = Brushes.Gainsboro
        PassReStat.Visibility = Visibility.Hidden
        If String.IsNullOrEmpty(Password2.Password) Then Exit Sub
        ' PasswordRe is marked before the checks and turned back to Gainsboro only on full
        ' success, so it stays highlighted while the pair is too short or mismatched.
        PasswordRe.Background = Brushes.Bisque
        'Анализ ввода пароля
        Try
            If Password2.Password.Length < 6 Then Throw New Exception("Минимальная длинна пароля - 6 символов")
            ' Example: "secret1" and "secret2" pass the length test but throw "Пароли не
            ' совпадают".
            If PasswordRe.Password <> Password2.Password Then Throw New Exception("Пароли не совпадают")
            PassReStat.Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 70))
            PassReStat.Text = "D"
            PassReStat.Visibility = Visibility.Visible
            PasswordRe.Background = Brushes.Gainsboro
            _PasswordReStatus = True
        Catch ex As Exception
            ErrorBlock2.Text = ex.Message
            Password2.Background = Brushes.Bisque
            PassReStat.Foreground = Brushes.Red
            PassReStat.Text = "E"
            PassReStat.Visibility = Visibility.Visible
        End Try
    End Sub

    ''' <summary>
    ''' Enter in any recovery field advances the current stage through NextFButton, gated on its
    ''' Enable property.
    ''' </summary>
    Private Sub AllRe_KeyDown(sender As Object, e As KeyEventArgs) Handles PasswordRe.KeyDown, LoginForgot.KeyDown, Password2.KeyDown, CheckReCode.KeyDown
        If e.Key = Key.Enter And NextFButton.Enable Then NextFButton_Click(NextFButton)
    End Sub

    ''' <summary>
    ''' NextFButton.Tag holds the recovery stage: 1 sends the login, 2 checks the code, and 3 sends
    ''' the code with the new password, all under the "RePassword" query. The stage is read once
    ''' into a local that the background lambda captures, so moving Tag to the next stage cannot
    ''' change which branch a running request takes.
    ''' </summary>
    Private Sub NextFButton_Click(sender As Object) Handles NextFButton.Click
        Dim stage As String = NextFButton.Tag.ToString
        Select Case stage
            Case "1"
                If _LoginReStatus = False Then LoginForgot.Background = Brushes.Bisque
                If _LoginReStatus = False Then
                    ErrorBlock2.Text = "Логин указан неверно. Правильно заполните поле"
                    Exit Sub
                End If
            Case "2"
                If _CodeReStatus = False Then CheckReCode.Background = Brushes.Bisque
                If _CodeReStatus = False Then
                    ErrorBlock2.Text = "Код восстановления указан неверно. Правильно заполните поле"
                    Exit Sub
                End If
            Case "3"
                If _PasswordReStatus = False Then
                    Password2.Background = Brushes.Bisque
                    PasswordRe.Background = Brushes.Bisque
                End If
                If _PasswordReStatus = False Then
                    ErrorBlock2.Text = "Новый пароль указан не верно. Правильно заполните поля"
                    Exit Sub
                End If
            ' Any other Tag value does nothing.
            Case Else
                Exit Sub
        End Select
        ErrorBlock2.Text = ""
        LoadAnim2.StartAnimation()
        NextFButton.Enable = False
        Select Case stage
            Case "1"
                LoginForgot.IsEnabled = False
                DescrBlock2.Text = "Проверка данных..."
            Case "2"
                CheckReCode.IsEnabled = False
                DescrBlock2.Text = "Проверка кода восстановления..."
            Case "3"
                Password2.IsEnabled = False
                PasswordRe.IsEnabled = False
                DescrBlock2.Text = "Изменение пароля..."
        End Select
        'Выполняем подключение
        Dim jTCP As New LoadUpdTCP
        ' Stage 3 sends the stage-2 code again with the new password, so CheckReCode must still
        ' hold the accepted value.
        Select Case stage
            Case "1"
                jTCP.DataQuery.TryAdd("Логин", LoginForgot.Text)
            Case "2"
                jTCP.DataQuery.TryAdd("Код", CheckReCode.Text)
            Case "3"
                jTCP.DataQuery.TryAdd("Код", CheckReCode.Text)
                jTCP.DataQuery.TryAdd("Пароль", GetSHA256Password(Password2.Password))
        End Select
        ThreadPool.QueueUserWorkItem(
        Sub()
            Try
                ' Refusal handling is the same as for login; an XMail key is treated as an error
                ' only at stage 1.
                If Not jTCP.SendQuery("RePassword") Then Throw New Exception(jTCP.ErrData)
                If jTCP.InDataHash.ContainsKey("Отказ") Then Throw New Exception(jTCP.InDataHash("Отказ"))
                Select Case stage
                    Case "1"
                        If jTCP.InDataHash.ContainsKey("XMail") Then Throw New Exception(jTCP.InDataHash("XMail"))
                        Me.Dispatcher.Invoke(
                            Sub()
                                ' Storing the Integer 2 still matches the String cases, because
                                ' the stage is read through ToString, which gives "2".
                                NextFButton.Tag = 2
                                CodeReStat.Visibility = Visibility.Visible
                                CheckReCode.Visibility = Visibility.Visible
                                CodeDescr.Visibility = Visibility.Visible
                                DescrBlock2.Text = "На указанную почту отправлен код восстановления. Введите его и нажмите ""Далее"""
                            End Sub)
                    Case "2"
                        Me.Dispatcher.Invoke(
                            Sub()
                                NextFButton.Tag = 3
                                Password2.Visibility = Visibility.Visible
                                PasswordRe.Visibility = Visibility.Visible
                                PassDescr.Visibility = Visibility.Visible
                                PassReDescr.Visibility = Visibility.Visible
                                PassReStat.Visibility = Visibility.Visible
                                DescrBlock2.Text = "Придумайте новый пароль и нажмите ""Далее"""
                            End Sub)
                    Case "3"
                        Me.Dispatcher.Invoke(
                            Sub()
                                ' Hiding NextFButton ends the flow; the Enable reset after the Try
                                ' still runs, but the button is no longer visible.
                                NextFButton.Visibility = Visibility.Hidden
                                DescrBlock2.Text = "Пароль изменен!"
                                DescrBlock2.HorizontalAlignment = HorizontalAlignment.Center
                                DescrBlock2.FontSize = getVSize(18)
                                DescrBlock2.FontWeight = FontWeights.Bold
                            End Sub)
                End Select
            Catch ex As Exception
                If String.IsNullOrEmpty(jTCP.ErrData) Then Console.WriteConsole("Ошибка 67: Ошибка при восстановлении пароля. Причина - " & ex.Message, 1, 0)
                ' Each failed stage enables only its own inputs and restores its prompt, so the
                ' user retries the same stage.
                Select Case stage
                    Case "1"
                        Me.Dispatcher.Invoke(
                            Sub()
                                LoginForgot.IsEnabled = True
                                DescrBlock2.Text = "Для изменения и восстановления пароля введите ваш логин, указанный при регистрации и нажмите ""Далее"""
                            End Sub)
                    Case "2"
                        Me.Dispatcher.Invoke(
                            Sub()
                                CheckReCode.IsEnabled = True
                                DescrBlock2.Text = "На указанную почту отправлен код восстановления. Введите его и нажмите ""Далее"""
                            End Sub)
                    Case "3"
                        Me.Dispatcher.Invoke(
                            Sub()
                                Password2.IsEnabled = True
                                PasswordRe.IsEnabled = True
                                DescrBlock2.Text = "Придумайте новый пароль и нажмите ""Далее"""
                            End Sub)
                End Select
                Me.Dispatcher.Invoke(Sub() ErrorBlock2.Text = ex.Message)
            End Try
            ' Runs after both success and failure, stopping the animation and unlocking
            ' NextFButton for the next stage or a retry.
            Me.Dispatcher.Invoke(Sub() LoadAnim2.StopAnimation())
            Me.Dispatcher.Invoke(Sub() NextFButton.Enable = True)
        End Sub
        )
    End Sub
#End Region

End Class
