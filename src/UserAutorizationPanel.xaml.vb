' Drives the user authorization panel through four display states: off, connecting, guest and
' logged in. The StructureType setter is the single switch between them: it shows one panel stack
' and may queue an automatic login. Connecting, logging in and logging out run on thread-pool
' workers, and every UI change they make goes through Dispatcher.Invoke. The results are written
' into the shared UserClient fields and the saved Parameters. The usual path is
' TryConnectToServer, then state 2 (guest), then AutoLoginSub, then OnLogOk, which sets state 3;
' LogoutSub returns the panel to state 2.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class UserAutorizationPanel

    ''' <summary>
    ''' Sets the starting state from the current connection and hooks the friend add and delete
    ''' events. Each event changes UserClient.myFriendsCount on the raising thread, and only the
    ''' label update is marshalled to the UI thread.
    ''' </summary>
    Public Sub Init()
        ' STARTUP has already tried the server: connected starts as guest (login and register buttons).
        Me.Dispatcher.Invoke(Sub() Me.StructureType = If(UserClient.ConnectStatus, 2, 0))
        ' Example: a count of 4 becomes 5 after an add, and the button then reads "Друзья (5)".
        AddHandler FSOptionFriendAdd, Sub()
                                          UserClient.myFriendsCount += 1
                                          Me.Dispatcher.Invoke(Sub() Friends.Content = "Друзья (" & CStr(UserClient.myFriendsCount) & ")")
                                      End Sub
        AddHandler FSOptionFriendDelete, Sub()
                                             UserClient.myFriendsCount -= 1
                                             Me.Dispatcher.Invoke(Sub() Friends.Content = "Друзья (" & CStr(UserClient.myFriendsCount) & ")")
                                         End Sub
    End Sub

    ''' <summary>
    ''' Raised near the end of OnLogOk, after the UI has been filled in and before sync starts; the
    ''' panel itself is passed as obj.
    ''' </summary>
    Public Event FSLogIn(ByVal obj As Object)
    ''' <summary>
    ''' Raised by LogoutSub only after the server accepted the logout and the guest state has been
    ''' restored.
    ''' </summary>
    Public Event FSLogOut(ByVal obj As Object)
    ''' <summary>
    ''' Backing value for StructureType; the setter handles 0 to 3.
    ''' </summary>
    Dim myStatus As Byte
    ''' <summary>
    ''' Guards logout so that a second click cannot queue another LogoutSub while one is running;
    ''' LogoutSub clears it in both outcomes.
    ''' </summary>
    Dim StatusWork As Boolean = False

    ''' <summary>
    ''' Slides SlideGrid out to the right by its own ActualWidth. The left margin gets +width and
    ''' the right margin gets -width, so the grid moves without being resized, and it fades to 0
    ''' over one second.
    ''' </summary>
    Private Sub Me_MouseLeave(sender As Object, e As MouseEventArgs) Handles SlideGrid.MouseLeave
        ' The animation starts from the current margin, so a slide that is interrupted halfway
        ' continues smoothly instead of jumping.
        SlideGrid.BeginAnimation(FrameworkElement.MarginProperty, New ThicknessAnimation(SlideGrid.Margin, New Thickness(ActualWidth, 0, -ActualWidth, 0), TimeSpan.FromSeconds(1)) With {.EasingFunction = New ExponentialEase})
        SlideGrid.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(SlideGrid.Opacity, 0, TimeSpan.FromSeconds(1)) With {.EasingFunction = New ExponentialEase})
    End Sub

    ''' <summary>
    ''' Triggered by the status indicator rather than by SlideGrid itself. It slides the grid back
    ''' to a zero margin and full opacity.
    ''' </summary>
    Private Sub Me_MouseEnter(sender As Object, e As MouseEventArgs) Handles StatusUserAutorization.MouseEnter
        SlideGrid.BeginAnimation(FrameworkElement.MarginProperty, New ThicknessAnimation(SlideGrid.Margin, New Thickness(0, 0, 0, 0), TimeSpan.FromSeconds(1)) With {.EasingFunction = New ExponentialEase})
        SlideGrid.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(SlideGrid.Opacity, 1, TimeSpan.FromSeconds(1)) With {.EasingFunction = New ExponentialEase})
    End Sub

    ''' <summary>
    ''' Opens the synchronization page of the settings.
    ''' </summary>
    Private Sub StatusSyncEl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SyncEl.MouseLeftButtonDown
        GlobalMainWindow.SetVisibleAbout(True)
        GlobalMainWindow.BeginLoadOptionPR("Настройки", "Синхронизация", "")
    End Sub

    Private Sub StatusUserAutorization_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles StatusUserAutorization.MouseDown
        TryConnectToServer()
    End Sub

    ''' <summary>
    ''' Returns at once with a notice if already connected. Otherwise it shows the connecting state
    ''' (1) and does the blocking connect on a thread-pool worker.
    ''' </summary>
    Public Sub TryConnectToServer()
        If UserClient.ConnectStatus Then GlobalMessageEl.ShowMessage("Соединение с сервером уже установлено!", "Уведомление FS Visio", 3, 0, "", 0) : Exit Sub
        Me.Dispatcher.Invoke(Sub() Me.StructureType = 1)
        Console.WriteConsole("Повтор подключения к серверу AMETHYST", 0, 0)
        ThreadPool.QueueUserWorkItem(AddressOf TryConnectToServerSub)
    End Sub

    Private Sub TryConnectToServerSub(obj As Object)
        ' The host comes from a saved parameter and the port is fixed at 12321.
        If UserClient.Connect(Parameters("srv_amethyst").StrValue, 12321) Then
            Console.WriteConsole("Подключение к серверу AMETHYST создано!", 0, 0)
            ' State 2 is set before the version query, so with autojoin enabled an auto-login is
            ' queued while the version check is still running.
            Me.Dispatcher.Invoke(Sub() Me.StructureType = 2)
            Dim LoadUpdTCP As New LoadUpdTCP
            LoadUpdTCP.DataQuery.TryAdd("Версия", My.Application.Info.Version.ToString)
            If LoadUpdTCP.SendQuery("ClientVersion") Then
                Console.WriteConsole("Передача данных доступна!", 0, 0)
                Try
                    VersionsAll = getDataVersions(LoadUpdTCP.InDataHash("UPD"))
                    If (CInt(VersionsAll("Visio").Split()(0)) > CInt(My.Application.Info.Version.Major & My.Application.Info.Version.Minor & My.Application.Info.Version.Build)) Or ((CInt(VersionsAll("Visio").Split()(0)) = CInt(My.Application.Info.Version.Major & My.Application.Info.Version.Minor & My.Application.Info.Version.Build)) And (CInt(VersionsAll("Visio").Split()(1)) > My.Application.Info.Version.Revision)) Then
                        Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage($"Найдена новая версия программы!{vbCrLf}Если вы видите это сообщение, значит клиент FS visio не смог обновится автоматически,{vbCrLf}либо отключено автоматическое обновление программы.{vbCrLf}Включите автоматическое обновление в настройках или перейдите на сайт программы для ручного обновления.{vbCrLf}Без обновлений стабильная работа программы не гарантирована!{vbCrLf}{vbCrLf}В новых версиях будут изменения только в лучшую сторону :)", "НОВАЯ ВЕРСИЯ!", 2, 0, "", 0))
                    End If
                Catch ex As Exception
                    ' Any failure here (missing key, non-numeric part) only reports error 33; the
                    ' connection stays in state 2.
                    Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage($"Ошибка 33: невозможно проверить наличие обновлений. Причина - {ex.Message}{vbCrLf}Cтабильная работа программы не гарантирована!", "Ошибка FS Visio", 1, 0, "", 0))
                    Console.WriteConsole("Ошибка 33: " & ex.Message, 1, 0)
                End Try

            Else
                ' The server refused the version query; the panel stays connected as a guest and
                ' the problem is only logged.
                Console.WriteConsole("Сервер не принял данные. Возможны ошибки в работе программы!", 0, 0)
            End If
        Else
            Console.WriteConsole("Сервер AMETHYST не отвечает", 0, 0)
            ' Connection failed: back to the off state.
            Me.Dispatcher.Invoke(Sub() Me.StructureType = 0)
        End If
        ' Reached in every outcome, so the round status indicator always reflects the result.
        Me.Dispatcher.Invoke(Sub() GlobalStatusPanelEl.UpdateRoundStatus())
    End Sub

    ''' <summary>
    ''' Queued from the state-2 setter. It returns early only when both the saved login and the
    ''' saved password are empty. The query includes an "Авто" key alongside the credentials.
    ''' </summary>
    Private Sub AutoLoginSub(obj As Object)
        If String.IsNullOrEmpty(Parameters("last_login").StrValue) And String.IsNullOrEmpty(Parameters("last_pass").StrValue) Then Exit Sub
        Dim LoadUpdTCP As New LoadUpdTCP
        ThreadPool.QueueUserWorkItem(Sub()
                                         LoadUpdTCP.DataQuery.TryAdd("Логин", Parameters("last_login").StrValue)
                                         LoadUpdTCP.DataQuery.TryAdd("Пароль", Parameters("last_pass").StrValue)
                                         LoadUpdTCP.DataQuery.TryAdd("Авто", "")
                                         ' The panel stays disabled for the whole request and is
                                         ' re-enabled afterwards in every branch.
                                         Me.Dispatcher.Invoke(Sub() Me.IsEnabled = False)
                                         If LoadUpdTCP.SendQuery("Login") Then
                                             ' A reply carrying "Активация" or "Отказ" counts as a
                                             ' failed login and is only logged; any other
                                             ' successful reply goes to OnLogOk.
                                             If LoadUpdTCP.InDataHash.ContainsKey("Активация") Then
                                                 Console.WriteConsole("Авторизация не удалась. " & LoadUpdTCP.InDataHash("Активация"), 1, 0)
                                             ElseIf LoadUpdTCP.InDataHash.ContainsKey("Отказ") Then
                                                 Console.WriteConsole("Авторизация не удалась. " & LoadUpdTCP.InDataHash("Отказ"), 1, 0)
                                             Else
                                                 OnLogOk(LoadUpdTCP)
                                             End If
                                         Else
                                             Console.WriteConsole("Авторизация не удалась. " & LoadUpdTCP.ErrData, 1, 0)
                                         End If
                                         Me.Dispatcher.Invoke(Sub() Me.IsEnabled = True)
                                     End Sub)
    End Sub

    ''' <summary>
    ''' Applies a successful login reply. It sets state 3 first, then copies ID, nick, group and
    ''' friend count into UserClient and derives the privileges from the group. A missing key or a
    ''' non-numeric value throws and is reported as error 31; state 3 is already shown by then.
    ''' </summary>
    Public Sub OnLogOk(LoadUpdTCP As LoadUpdTCP)
        Console.WriteConsole("Выполнена авторизация на сервере AMETHYST", 0, 0)
        Try
            Dim StNewMsg As Integer
            Me.Dispatcher.Invoke(Sub() Me.StructureType = 3)
            UserClient.myID = CInt(LoadUpdTCP.InDataHash("ID"))
            UserClient.myNick = LoadUpdTCP.InDataHash("Ник")
            UserClient.myGroup = LoadUpdTCP.InDataHash("Группа")
            UserClient.myFriendsCount = CInt(LoadUpdTCP.InDataHash("Друзей"))
            UserClient.myPrivilegies = getPrivilegies(UserClient.myGroup)
            UserClient.AutorizationStatus = True
            ' Held here and applied to the status panel's new-message counter further down.
            StNewMsg = CInt(LoadUpdTCP.InDataHash("Новые ЛС"))
            UserAvatar = LoadUpdTCP.InDataHash("Аватар")
            Me.Dispatcher.Invoke(Sub() Nick.Text = LoadUpdTCP.InDataHash("Ник"))
            Me.Dispatcher.Invoke(Sub() Group.Text = LoadUpdTCP.InDataHash("Группа"))
            Me.Dispatcher.Invoke(Sub() Rang.Text = getRangName(CInt(LoadUpdTCP.InDataHash("Ранг"))))
            Me.Dispatcher.Invoke(Sub()
                                     ' The value is compared as text. Example: "3" shows "У вас
                                     ' есть новые сообщения! (3)" in light green; "0" shows the
                                     ' no-messages text.
                                     If LoadUpdTCP.InDataHash("Новых сообщений") = "0" Then
                                         Messages.Text = "Новых сообщений нет."
                                     Else
                                         Messages.Text = "У вас есть новые сообщения! (" & LoadUpdTCP.InDataHash("Новых сообщений") & ")"
                                         Messages.Foreground = Brushes.LightGreen
                                     End If
                                 End Sub)
            Me.Dispatcher.Invoke(Sub() Friends.Content = "Друзья (" & CStr(UserClient.myFriendsCount) & ")")
            Me.Dispatcher.Invoke(Sub() GlobalMainWindow.Top_NotifCount.CountNotifications = CInt(LoadUpdTCP.InDataHash("Уведомления")))
            Me.Dispatcher.Invoke(Sub() GlobalStatusPanelEl.StatusNewMsg.Count = StNewMsg)
            Me.Dispatcher.Invoke(Sub() GlobalStatusPanelEl.UpdateRoundStatus())
            ' Handlers run on the calling thread, which is a worker when this is reached from
            ' AutoLoginSub. They finish before synchronization starts.
            RaiseEvent FSLogIn(Me)
            SyncEl.StartSync_all()
        Catch ex As Exception
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 31: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
            Console.WriteConsole("Ошибка 31: " & ex.Message, 1, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a transparent login form on top of the main grid behind a blur, and hands it to
    ''' A_ShowUI with 0.3 and -1. The blur is hidden again when the form raises Closing.
    ''' </summary>
    Private Sub Button_Join(sender As Object, e As RoutedEventArgs) Handles JoinBtn.Click
        Dim loginForm As New TopLogin With {.Opacity = 0}
        GlobalMainWindow.AllBlurGrid.Show(TimeSpan.FromSeconds(0.3))
        AddHandler loginForm.Closing, Sub()
                                   GlobalMainWindow.AllBlurGrid.Hide(TimeSpan.FromSeconds(0.2))
                               End Sub
        GlobalMainWindow.GeneralGrid.Children.Add(loginForm)
        A_ShowUI(loginForm, 0.3, -1)
    End Sub

    ''' <summary>
    ''' Same flow as Button_Join, but with the registration form.
    ''' </summary>
    Private Sub Button_Register(sender As Object, e As RoutedEventArgs) Handles RegBtn.Click
        Dim registerForm As New TopRegister With {.Opacity = 0}
        GlobalMainWindow.AllBlurGrid.Show(TimeSpan.FromSeconds(0.3))
        AddHandler registerForm.Closing, Sub()
                                   GlobalMainWindow.AllBlurGrid.Hide(TimeSpan.FromSeconds(0.2))
                               End Sub
        GlobalMainWindow.GeneralGrid.Children.Add(registerForm)
        A_ShowUI(registerForm, 0.3, -1)
    End Sub

    ''' <summary>
    ''' Opens the "Profile" page of the personal account section.
    ''' </summary>
    Private Sub Button_Profile(sender As Object, e As RoutedEventArgs) Handles Profile.Click
        ping_FSBeginLoadOptionPR("Личный кабинет", "Профиль")
    End Sub

    ''' <summary>
    ''' Opens the "Friends" page of the personal account section.
    ''' </summary>
    Private Sub Button_Friends(sender As Object, e As RoutedEventArgs) Handles Friends.Click
        ping_FSBeginLoadOptionPR("Личный кабинет", "Друзья")
    End Sub

    Private Sub Button_Logout(sender As Object, e As RoutedEventArgs) Handles Logout.Click
        ' The check and the set both happen on the UI thread before the work is queued.
        If Not StatusWork Then
            StatusWork = True
        Else
            Exit Sub
        End If
        ThreadPool.QueueUserWorkItem(AddressOf LogoutSub)
    End Sub

    ''' <summary>
    ''' On failure the user stays logged in and error 6 is shown. On success the saved login and
    ''' password are cleared before the switch to state 2 below, which is the point where autojoin
    ''' queues AutoLoginSub.
    ''' </summary>
    Private Sub LogoutSub(obj As Object)
        Dim LoadUpdTCP As New LoadUpdTCP
        If Not LoadUpdTCP.SendQuery("LogOut") Then
            Console.WriteConsole("Ошибка 6: не получилось корректно отключится от сервера. Причина - " & LoadUpdTCP.ErrData, 1, 0)
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 6: Не удалось корректно выйти. Причина - " & LoadUpdTCP.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
        Else
            SetParameter("last_login", "")
            SetParameter("last_pass", "")
            Me.Dispatcher.Invoke(Sub()
                                     UserClient.myID = 0
                                     UserClient.myNick = ""
                                     UserClient.myGroup = "Гости"
                                     UserClient.myPrivilegies = 0
                                     UserClient.AutorizationStatus = False
                                     Me.StructureType = 2
                                     ' State 2 does not touch SyncEl, so the sync status is set
                                     ' explicitly here.
                                     SyncEl.Status = 1
                                 End Sub)
            Me.Dispatcher.Invoke(Sub() GlobalMainWindow.Top_NotifCount.CountNotifications = 0)
            Me.Dispatcher.Invoke(Sub() GlobalStatusPanelEl.UpdateRoundStatus())
            Console.WriteConsole("Выполнен выход пользователя AMETHYST", 0, 0)
            RaiseEvent FSLogOut(Me)
        End If
        ' Cleared in both outcomes so that logout can be tried again.
        StatusWork = False
    End Sub

    ''' <summary>
    ''' The setter collapses all four stacks and then shows the one matching the value; a value
    ''' above 3 leaves all of them hidden. Setting the same value again repeats the side effects,
    ''' including a new auto-login for 2. Because it touches UI elements, callers on worker threads
    ''' go through Dispatcher.Invoke.
    ''' </summary>
    Public Property StructureType As Byte
        Get
            Return Me.myStatus
        End Get
        Set(value As Byte)
            Me.myStatus = value
            StackOff.Visibility = Windows.Visibility.Collapsed
            StackConnect.Visibility = Windows.Visibility.Collapsed
            StackGuest.Visibility = Windows.Visibility.Collapsed
            StackLogin.Visibility = Windows.Visibility.Collapsed
            ' The status indicator's color uses the same 0 to 3 numbering.
            StatusUserAutorization.ColorType = value
            Select Case value
                Case 0
                    StackOff.Visibility = Windows.Visibility.Visible
                    ' Only states 0 and 1 set the sync status; states 2 and 3 leave it as it was.
                    SyncEl.Status = 0
                Case 1
                    StackConnect.Visibility = Windows.Visibility.Visible
                    SyncEl.Status = 1
                Case 2
                    StackGuest.Visibility = Windows.Visibility.Visible
                    ' While "autojoin" is on, every switch to state 2 queues an auto-login attempt,
                    ' including the switch made after logout.
                    If Parameters("autojoin").Value = 1 Then ThreadPool.QueueUserWorkItem(AddressOf AutoLoginSub)

                Case 3
                    ' Synchronization for a logged-in user is started by OnLogOk, not here.
                    StackLogin.Visibility = Windows.Visibility.Visible
            End Select
        End Set
    End Property

End Class
