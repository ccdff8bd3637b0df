' Shows a user's profile in a WPF control and lets the owner switch to an edit panel. The
' constructor scales sizes through getVSize, keeps the original text colours for hover, wires the
' action buttons and subscribes to disconnect, logout and menu events. Init is written to run on a
' worker thread, as OnSaveCopleted does, so every control update goes through Dispatcher.Invoke.
' It queries "Profile", fills the controls from the reply dictionary and fades the content in, or
' falls back to SetDataProfileOffline when there is no connection. A successful save reloads
' through Init and then slides the edit panel away.
Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class A_LC_Profile
    ''' <summary>
    ''' When True, Init also offers "Close", which removes this control from the content grid; the
    ''' friends click sets the same flag on the A_LC_Friends control it stacks on top.
    ''' </summary>
    Public OverTop As Boolean = False
    ''' <summary>
    ''' True while the shown profile is the signed-in user's own; it decides edit visibility, the
    ''' wording of the hidden-data note and which offline view is used. It stays True until Init
    ''' runs.
    ''' </summary>
    Private StatusMyProfile As Boolean = True
    ''' <summary>
    ''' Reply dictionary from the last successful query. Every key read in Init must be present,
    ''' because a missing key makes the indexer throw into the Catch that reports error 55.
    ''' </summary>
    Private myData As ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' ID used by the friends click; Init sets it, replacing 0 with the own ID only when connected
    ''' and authorized.
    ''' </summary>
    Private myID As Integer = 0

    Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Content starts collapsed and transparent, and Init reveals it only after every field is
        ' filled, so a half-filled profile is never seen.
        ContentPanel.Opacity = 0
        ContentPanel.Visibility = Windows.Visibility.Collapsed

        ' Font sizes and the avatar and rank bar dimensions are passed through getVSize once here,
        ' using the XAML values as its input.
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        tb3.FontSize = getVSize(tb3.FontSize)
        WaitBlock.FontSize = getVSize(WaitBlock.FontSize)
        Nick.FontSize = getVSize(Nick.FontSize)
        Group.FontSize = getVSize(Group.FontSize)
        Reputation.FontSize = getVSize(Reputation.FontSize)
        Remarks.FontSize = getVSize(Remarks.FontSize)
        HideInfo.FontSize = getVSize(HideInfo.FontSize)
        Avatar.Height = getVSize(Avatar.Height)
        Avatar.Width = getVSize(Avatar.Width)
        Family.FontSize = getVSize(Family.FontSize)
        myName.FontSize = getVSize(myName.FontSize)
        Otchestvo.FontSize = getVSize(Otchestvo.FontSize)
        DateBirth.FontSize = getVSize(DateBirth.FontSize)
        Pol.FontSize = getVSize(Pol.FontSize)
        Email.FontSize = getVSize(Email.FontSize)
        Site.FontSize = getVSize(Site.FontSize)
        DateReg.FontSize = getVSize(DateReg.FontSize)
        DateIn.FontSize = getVSize(DateIn.FontSize)
        DateOut.FontSize = getVSize(DateOut.FontSize)
        Address.FontSize = getVSize(Address.FontSize)
        RangLevel.FontSize = getVSize(RangLevel.FontSize)
        RangLine.Height = getVSize(RangLine.Height)
        RangLine.Width = getVSize(RangLine.Width)
        RangDescr.FontSize = getVSize(RangDescr.FontSize)
        CommentCount.FontSize = getVSize(CommentCount.FontSize)
        MsgCount.FontSize = getVSize(MsgCount.FontSize)
        RatingMaterialsCount.FontSize = getVSize(RatingMaterialsCount.FontSize)
        RatingMsgCount.FontSize = getVSize(RatingMsgCount.FontSize)
        FriendsCount.FontSize = getVSize(FriendsCount.FontSize)
        AllMaterialsCount.FontSize = getVSize(AllMaterialsCount.FontSize)
        PublicMaterialsCount.FontSize = getVSize(PublicMaterialsCount.FontSize)
        EditButton.FontSize = getVSize(EditButton.FontSize)


        ' The original brushes are kept in Tag so the MouseLeave handler can restore them after
        ' hover paints the text LightSteelBlue.
        FriendsCount.Tag = FriendsCount.Foreground
        AllMaterialsCount.Tag = AllMaterialsCount.Foreground
        PublicMaterialsCount.Tag = PublicMaterialsCount.Foreground

        'все кнопки
        AddHandler ActionPanel("Exit").Click, Sub() GlobalMainWindow.SetVisibleAbout(False)

        ' Close removes this control and cuts the breadcrumb at its last " >>", which undoes the
        ' suffix the friends click appends; for example "X >> Друзья ID:5" becomes "X". The path
        ' must contain " >>", since otherwise LastIndexOf returns -1 and String.Remove throws.
        AddHandler ActionPanel("Close").Click, Sub()
                                                   GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
                                                   Dim path As String = GlobalMainWindow.OptionTop_Path.Text
                                                   GlobalMainWindow.OptionTop_Path.Text = path.Remove(path.LastIndexOf(" >>"))
                                               End Sub

        ' A disconnect or logout switches to the offline view; a change of options menu or
        ' subsection calls RemoveMyHandlers, which detaches all four subscriptions, itself
        ' included.
        AddHandler UserClient.Disposed, AddressOf OnConnectFail
        AddHandler GlobalMainWindow.UPanel.FSLogOut, AddressOf OnConnectFail
        AddHandler GlobalMainWindow.FSOptionMenuChanged, AddressOf RemoveMyHandlers
        AddHandler GlobalMainWindow.PROptionSelectGrid.OptionPodrazdelChecked, AddressOf RemoveMyHandlers
    End Sub
    ''' <summary>
    ''' IDFrom 0 means "my own profile". The query below sends IDFrom itself, not the resolved myID.
    ''' </summary>
    Public Sub Init(Optional IDFrom As Integer = 0)
        If OverTop = True Then
            ' Close is offered only when this control is stacked over another one (OverTop).
            Dispatcher.Invoke(Sub() ActionPanel.initActions({"Exit", "Close"}, True))
        Else
            Dispatcher.Invoke(Sub() ActionPanel.initActions({"Exit"}, True))
        End If


        myID = IDFrom
        ' Both flags are evaluated because And does not short-circuit. When either flag is False,
        ' myID stays at IDFrom, so 0 remains 0.
        If (UserClient.ConnectStatus = True And UserClient.AutorizationStatus = True) Then
            If (IDFrom = 0) Then myID = UserClient.myID
        End If
        ' IDFrom 0 counts as the own profile even when not authorized; any other ID equal to
        ' UserClient.myID also does. Another user's profile loses the separator and the edit
        ' button.
        If IDFrom = 0 OrElse IDFrom = UserClient.myID Then
            StatusMyProfile = True
        Else
            StatusMyProfile = False
            Dispatcher.Invoke(Sub() Separ.Visibility = Windows.Visibility.Collapsed)
            Dispatcher.Invoke(Sub() EditButton.Visibility = Windows.Visibility.Collapsed)
        End If

        If UserClient.ConnectStatus = True Then
            Dim profileQuery = New LoadUpdTCP
            profileQuery.DataQuery.TryAdd("Код", IDFrom.ToString)
            ' When the send fails, the ErrData text replaces the wait message and the content
            ' stays hidden.
            If profileQuery.SendQuery("Profile") = False Then
                Dispatcher.Invoke(Sub() WaitBlock.Text = "Не удалось загрузить профиль. " & profileQuery.ErrData)
            Else
                ' These two reply markers end loading with an explanation in the wait block,
                ' leaving the content hidden.
                If profileQuery.InDataHash.ContainsKey("Нет профиля") Then
                    Dispatcher.Invoke(Sub() WaitBlock.Text = "Не удалось загрузить профиль. Такого пользователя не существует. Возможно, он был удален.")
                    Exit Sub
                End If
                If profileQuery.InDataHash.ContainsKey("Мы гость") Then
                    Dispatcher.Invoke(Sub() WaitBlock.Text = "Вы не авторизованы. Пройдите авторизацию или зарегистрируйтесь для получения доступа к профилю, наведя курсор мыши на значок ""U"" в верхнем правом углу.")
                    Exit Sub
                End If
                myData = profileQuery.InDataHash
                ' On a reload after saving, EditPanel is already initialized, and earlier passes
                ' may have hidden panels for empty fields. They are made visible again so that the
                ' checks below re-hide only the fields that are still empty.
                If StatusMyProfile AndAlso EditPanel.StatusInit Then
                    Dispatcher.Invoke(Sub()
                                          DateBirthPanel.Visibility = Windows.Visibility.Visible
                                          MailPanel.Visibility = Windows.Visibility.Visible
                                          AddressPanel.Visibility = Windows.Visibility.Visible
                                          NamePanel.Visibility = Windows.Visibility.Visible
                                          FamilyPanel.Visibility = Windows.Visibility.Visible
                                          OtchestvoPanel.Visibility = Windows.Visibility.Visible
                                          DateBirthPanel.Visibility = Windows.Visibility.Visible
                                          MailPanel.Visibility = Windows.Visibility.Visible
                                          SitePanel.Visibility = Windows.Visibility.Visible
                                          AddressPanel.Visibility = Windows.Visibility.Visible
                                          DateIn.Visibility = Windows.Visibility.Visible
                                          DateOut.Visibility = Windows.Visibility.Visible
                                          Email.Visibility = Windows.Visibility.Visible
                                          FCoinsPanel.Visibility = Windows.Visibility.Visible
                                          FriendsCount.Visibility = Windows.Visibility.Visible
                                      End Sub)
                End If

                ' Any missing key, or a rank value that CInt cannot convert, throws here. The
                ' Catch logs the reason, shows error 55, and the content stays hidden.
                Try
                    Dispatcher.Invoke(Sub() Me.Nick.Text = myData("Ник"))
                    Dispatcher.Invoke(Sub() Me.Group.Text = myData("Группа"))
                    Dispatcher.Invoke(Sub() Me.Reputation.Text = myData("Репутация"))
                    Dispatcher.Invoke(Sub() Me.Remarks.Text = myData("Замечания"))
                    ' The hide flags are strings compared with Booleans, so each must convert to
                    ' Boolean or the cast throws into the Catch. The note is empty when no flag is
                    ' set; otherwise it is worded for the owner or for another viewer.
                    If myData("Скрывать Email") = False AndAlso myData("Скрывать дату ВВ") = False AndAlso
                        myData("Скрывать друзей") = False AndAlso myData("Скрывать FS-Coins") = False Then
                        Dispatcher.Invoke(Sub() Me.HideInfo.Text = "")
                    Else
                        If StatusMyProfile Then
                            Dispatcher.Invoke(Sub() Me.HideInfo.Text = "[вы скрыли некоторые данные]")
                        Else
                            Dispatcher.Invoke(Sub() Me.HideInfo.Text = "[пользователь скрыл некоторые данные]")
                        End If
                    End If
                    Dispatcher.Invoke(Sub() Me.FSCoins.Text = myData("FS-Coins"))
                    ' Hidden rather than Collapsed keeps the layout space of an empty field.
                    If myData("FS-Coins") = "" Then Dispatcher.Invoke(Sub() Me.FCoinsPanel.Visibility = Windows.Visibility.Hidden)
                    ' Avatar "0" uses the bundled no-avatar image, and "-1" passes "uAv" as the
                    ' image name. Any other value is passed as the name itself. The LoadImage
                    ' calls are made directly, outside Dispatcher.Invoke.
                    If myData("Аватар") = "0" Then
                        Dispatcher.Invoke(Sub() Me.Avatar.SetImage(New Uri("/TalmeLin;component/Images/Design/NoAvatar.png", UriKind.Relative), 0))
                    Else
                        If myData("Аватар") = "-1" Then
                            Me.Avatar.LoadImage(6, 4, 0, CInt(myData("Код")), "uAv", 0)
                        Else
                            Me.Avatar.LoadImage(6, 4, 0, CInt(myData("Код")), myData("Аватар"), 0)
                        End If
                    End If
                    Dispatcher.Invoke(Sub() Me.myName.Text = myData("Имя"))
                    Dispatcher.Invoke(Sub() Me.Family.Text = myData("Фамилия"))
                    Dispatcher.Invoke(Sub() Me.Otchestvo.Text = myData("Отчество"))
                    If myData("Имя") = "" Then Dispatcher.Invoke(Sub() Me.NamePanel.Visibility = Windows.Visibility.Hidden)
                    If myData("Фамилия") = "" Then Dispatcher.Invoke(Sub() Me.FamilyPanel.Visibility = Windows.Visibility.Hidden)
                    If myData("Отчество") = "" Then Dispatcher.Invoke(Sub() Me.OtchestvoPanel.Visibility = Windows.Visibility.Hidden)
                    Dispatcher.Invoke(Sub() Me.DateBirth.Text = myData("Дата рождения"))
                    If myData("Дата рождения") = "" Then Dispatcher.Invoke(Sub() Me.DateBirthPanel.Visibility = Windows.Visibility.Hidden)
                    ' Pol: an empty value shows "not specified", "М" shows male, and any other
                    ' value shows female.
                    If myData("Пол") = "" Then
                        Dispatcher.Invoke(Sub() Me.Pol.Text = "Не указано")
                    Else
                        If myData("Пол") = "М" Then
                            Dispatcher.Invoke(Sub() Me.Pol.Text = "Мужской")
                        Else
                            Dispatcher.Invoke(Sub() Me.Pol.Text = "Женский")
                        End If
                    End If
                    Dispatcher.Invoke(Sub() Me.Email.Text = myData("Логин"))
                    If myData("Логин") = "" Then Dispatcher.Invoke(Sub() Me.Email.Visibility = Windows.Visibility.Hidden)
                    ' The " *c" suffix is added only when the field's hide flag is set and the
                    ' viewer is the owner (Ник equals myNick), or the request came from
                    ' "Модераторы" or "Администратор". For example, a moderator viewing a user
                    ' with a hidden email sees the address followed by " *c".
                    If myData("Скрывать Email") = True And
                                                (Not (myData("Ник") <> UserClient.myNick AndAlso myData("Запрос от") <> "Модераторы") _
                                                OrElse myData("Запрос от") = "Администратор") _
                                                Then Dispatcher.Invoke(Sub() Me.Email.Text += " *c")
                    ' An empty site shows a "not specified" text instead of being hidden.
                    If myData("Сайт") = "" Then
                        Dispatcher.Invoke(Sub() Me.Site.Text = "Не указано")
                    Else
                        Dispatcher.Invoke(Sub() Me.Site.Text = myData("Сайт"))
                    End If
                    Dispatcher.Invoke(Sub() Me.DateReg.Text = myData("Дата регистрации"))
                    Dispatcher.Invoke(Sub() Me.DateIn.Text = myData("Дата последнего входа"))
                    Dispatcher.Invoke(Sub() Me.DateOut.Text = myData("Дата последнего выхода"))
                    ' Empty login and logout dates hide their own text blocks rather than a panel.
                    If myData("Дата последнего входа") = "" Then Dispatcher.Invoke(Sub() Me.DateIn.Visibility = Windows.Visibility.Hidden)
                    If myData("Дата последнего выхода") = "" Then Dispatcher.Invoke(Sub() Me.DateOut.Visibility = Windows.Visibility.Hidden)
                    ' This uses the same owner, moderator or administrator test as the email
                    ' above, and marks both visit dates.
                    If myData("Скрывать дату ВВ") = True And
                                                (Not (myData("Ник") <> UserClient.myNick AndAlso myData("Запрос от") <> "Модераторы") _
                                                OrElse myData("Запрос от") = "Администратор") _
                                                Then
                        Dispatcher.Invoke(Sub() Me.DateIn.Text += " *c")
                        Dispatcher.Invoke(Sub() Me.DateOut.Text += " *c")
                    End If
                    Dispatcher.Invoke(Sub() Me.Address.Text = myData("Адрес"))
                    If myData("Адрес") = "" Then Dispatcher.Invoke(Sub() Me.AddressPanel.Visibility = Windows.Visibility.Hidden)
                    ' The rank bar range runs from the lower to the upper bound of the current
                    ' level. The tooltip shows how many points remain, for example upper 500 and
                    ' current 320 gives "До следующего уровня: 180".
                    Dispatcher.Invoke(Sub() Me.RangLevel.Text = "Ранг - уровень " & myData("Ранг ур"))
                    Dispatcher.Invoke(Sub() Me.RangLine.Minimum = CInt(myData("Ранг низ")))
                    Dispatcher.Invoke(Sub() Me.RangLine.Maximum = CInt(myData("Ранг верх")))
                    Dispatcher.Invoke(Sub() Me.RangLine.Value = CInt(myData("Ранг")))
                    Dispatcher.Invoke(Sub() Me.RangLine.ToolTip = "Текущий: " & myData("Ранг") & vbNewLine _
                                          & "До следующего уровня: " & CInt(myData("Ранг верх")) - CInt(myData("Ранг")))
                    Dispatcher.Invoke(Sub() Me.RangDescr.Text = myData("Ранг имя"))
                    Dispatcher.Invoke(Sub() Me.CommentCount.Text = myData("Комментариев"))
                    Dispatcher.Invoke(Sub() Me.MsgCount.Text = myData("Отправленных сообщений"))
                    Dispatcher.Invoke(Sub() Me.RatingMaterialsCount.Text = myData("Оценок материалов"))
                    Dispatcher.Invoke(Sub() Me.RatingMsgCount.Text = myData("Оценок комментариев"))

                    ' The edit panel is initialized and its Cancel and SaveComplete handlers are
                    ' attached only when StatusInit is False. Reloads after a save therefore skip
                    ' this block and add no duplicate handlers.
                    If StatusMyProfile = True Then
                        If EditPanel.StatusInit = False Then
                            EditPanel.Edit_Init(myData)
                            AddHandler EditPanel.CancelButton.Click, AddressOf EditProfileCancel_Click
                            AddHandler EditPanel.SaveComplete, AddressOf OnSaveCopleted
                        End If
                        ' The personal material count is shown only on the own profile; other
                        ' profiles collapse it together with the separator and the edit panel.
                        Dispatcher.Invoke(Sub() Me.AllMaterialsCount.Text = ">> Количество личных материалов - " & myData("Личных материалов") & " <<")
                    Else
                        Dispatcher.Invoke(Sub() Me.AllMaterialsCount.Visibility = Windows.Visibility.Collapsed)
                        Dispatcher.Invoke(Sub() Me.Separ.Visibility = Windows.Visibility.Collapsed)
                        Dispatcher.Invoke(Sub() EditPanel.Visibility = Windows.Visibility.Collapsed)
                    End If

                    ' An empty friend count hides the link. A set hide flag marks it with " *c"
                    ' under the same viewer test as the email.
                    Dispatcher.Invoke(Sub() Me.FriendsCount.Text = ">> Друзья пользователя (" & myData("Друзей") & ") <<")
                    If myData("Друзей") = "" Then Dispatcher.Invoke(Sub() Me.FriendsCount.Visibility = Windows.Visibility.Hidden)
                    If myData("Скрывать друзей") = True And
                                                (Not (myData("Ник") <> UserClient.myNick AndAlso myData("Запрос от") <> "Модераторы") _
                                                OrElse myData("Запрос от") = "Администратор") _
                                                Then Dispatcher.Invoke(Sub() Me.FriendsCount.Text += " *c")

                    Dispatcher.Invoke(Sub() Me.PublicMaterialsCount.Text = ">> Добавленные материалы с общим доступом (" & myData("Добавлено материалов") & ") <<")

                    ' The wait block fades out and the filled content fades in.
                    Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ContentPanel, 0.3, 0.5))
                Catch ex As Exception
                    Console.WriteConsole("Ошибка 55: Загрузка профиля не удалась. Причина - " & ex.Message, 1, 0)
                    Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 55: Загрузка профиля не удалась.", "Ошибка FS Visio", 1, 0, "", 0))
                End Try
            End If
        Else
            SetDataProfileOffline()
        End If
    End Sub
    ''' <summary>
    ''' Called from Init when disconnected and from OnConnectFail. On the own profile it keeps the
    ''' content visible with an authorization hint, and hides editing, the visit dates, rank and
    ''' statistics. On another user's profile it collapses the content, leaving only the wait
    ''' message.
    ''' </summary>
    Public Sub SetDataProfileOffline()
        If StatusMyProfile Then
            Dispatcher.Invoke(Sub() WaitBlock.Text = "Соединение с сервером AMETHYST отсутствует. Отображение профиля невозможно.")
            Dispatcher.Invoke(Sub() WaitBlock.Visibility = Windows.Visibility.Visible)
            Dispatcher.Invoke(Sub() HideInfo.Text = "Авторизуйтесь на сервере, для отображения информации")
            Dispatcher.Invoke(Sub() HideInfo.Visibility = Windows.Visibility.Visible)
            Dispatcher.Invoke(Sub() Separ.Visibility = Windows.Visibility.Collapsed)
            Dispatcher.Invoke(Sub() EditButton.Visibility = Windows.Visibility.Collapsed)
            Dispatcher.Invoke(Sub() DateIn.Visibility = Windows.Visibility.Hidden)
            Dispatcher.Invoke(Sub() DateOut.Visibility = Windows.Visibility.Hidden)
            Dispatcher.Invoke(Sub() RangPanel.Visibility = Windows.Visibility.Collapsed)
            Dispatcher.Invoke(Sub() StatisticsPanel.Visibility = Windows.Visibility.Collapsed)
            ' Both animations are started in one dispatcher call, so the wait block and the
            ' content fade in together.
            Dispatcher.Invoke(Sub()
                                  A_ShowUI(WaitBlock, 0.3, -1)
                                  A_ShowUI(ContentPanel, 0.3, -1)
                              End Sub)
        Else
            Dispatcher.Invoke(Sub() WaitBlock.Text = "Соединение с сервером AMETHYST отсутствует. Невозможно отобразить профиль пользователя.")
            Dispatcher.Invoke(Sub() WaitBlock.Visibility = Windows.Visibility.Visible)
            Dispatcher.Invoke(Sub() ContentPanel.Visibility = Windows.Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Slides the profile 300 px left while fading it out, and slides the edit panel in from the
    ''' right. With FillBehavior.Stop each property falls back to its local value when the animation
    ''' ends, so the final margin and opacity are set before every BeginAnimation.
    ''' </summary>
    Private Sub EditProfile_Click(sender As Object, e As RoutedEventArgs) Handles EditButton.Click
        ' Disabled so a second click cannot restart the transition; Cancel re-enables it once the
        ' reverse animation completes.
        EditButton.IsEnabled = False
        EditPanel.Visibility = Windows.Visibility.Visible
        ScrollContent.Opacity = 0
        ScrollContent.BeginAnimation(OpacityProperty, New Animation.DoubleAnimation(1, 0, TimeSpan.FromSeconds(0.5), Animation.FillBehavior.Stop))
        ScrollContent.Margin = New Thickness(-300, 0, 300, 0)
        ScrollContent.BeginAnimation(MarginProperty, New Animation.ThicknessAnimation(New Thickness(0, 0, 0, 0), New Thickness(-300, 0, 300, 0), TimeSpan.FromSeconds(0.5), Animation.FillBehavior.Stop))

        EditPanel.Margin = New Thickness(0, 0, 0, 0)
        EditPanel.BeginAnimation(MarginProperty, New Animation.ThicknessAnimation(New Thickness(300, 0, -300, 0), New Thickness(0, 0, 0, 0), TimeSpan.FromSeconds(0.5), Animation.FillBehavior.Stop))
        EditPanel.Opacity = 1
        Dim P As New Animation.DoubleAnimation(0, 1, TimeSpan.FromSeconds(0.5), Animation.FillBehavior.Stop)
        ' The profile collapses, and the edit buttons become usable, only after the fade finishes.
        AddHandler P.Completed, Sub()
                                    ScrollContent.Visibility = Windows.Visibility.Collapsed
                                    EditPanel.CancelButton.IsEnabled = True
                                    EditPanel.AcceptButton.IsEnabled = True
                                End Sub
        EditPanel.BeginAnimation(OpacityProperty, P)
    End Sub
    ''' <summary>
    ''' Runs on a pool thread: Init with no argument reloads the own profile, the half-second pause
    ''' lets the refreshed fields settle, and the slide back runs on the UI thread.
    ''' </summary>
    Private Sub OnSaveCopleted()
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Init()
                                                   System.Threading.Thread.Sleep(500)
                                                   Dispatcher.Invoke(Sub() EditProfileCancel_Click(Nothing, Nothing))
                                               End Sub)
    End Sub
    ''' <summary>
    ''' Reverses EditProfile_Click, with local values again set to the final state because of
    ''' FillBehavior.Stop. Cancel and Accept are disabled at once, and the edit button returns only
    ''' after the panel has faded and collapsed.
    ''' </summary>
    Public Sub EditProfileCancel_Click(sender As Object, e As RoutedEventArgs)
        EditPanel.CancelButton.IsEnabled = False
        EditPanel.AcceptButton.IsEnabled = False
        ScrollContent.Visibility = Windows.Visibility.Visible
        ScrollContent.Opacity = 1
        ScrollContent.BeginAnimation(OpacityProperty, New Animation.DoubleAnimation(0, 1, TimeSpan.FromSeconds(0.5), Animation.FillBehavior.Stop))
        ScrollContent.Margin = New Thickness(0, 0, 0, 0)
        ScrollContent.BeginAnimation(MarginProperty, New Animation.ThicknessAnimation(New Thickness(-300, 0, 300, 0), New Thickness(0, 0, 0, 0), TimeSpan.FromSeconds(0.5), Animation.FillBehavior.Stop))

        EditPanel.Margin = New Thickness(300, 0, -300, 0)
        EditPanel.BeginAnimation(MarginProperty, New Animation.ThicknessAnimation(New Thickness(0, 0, 0, 0), New Thickness(300, 0, -300, 0), TimeSpan.FromSeconds(0.5), Animation.FillBehavior.Stop))
        EditPanel.Opacity = 0
        Dim P As New Animation.DoubleAnimation(1, 0, TimeSpan.FromSeconds(0.5), Animation.FillBehavior.Stop)
        AddHandler P.Completed, Sub()
                                    EditPanel.Visibility = Windows.Visibility.Collapsed
                                    EditButton.IsEnabled = True
                                End Sub
        EditPanel.BeginAnimation(OpacityProperty, P)
    End Sub

    ''' <summary>
    ''' A disconnect or logout event argument is ignored, and the view switches to offline.
    ''' </summary>
    Private Sub OnConnectFail(obj As Object)
        SetDataProfileOffline()
    End Sub
    ''' <summary>
    ''' Detaches the connection handlers and itself, so after one menu change this control no longer
    ''' reacts to these events.
    ''' </summary>
    Private Sub RemoveMyHandlers(obj As Object)
        RemoveHandler UserClient.Disposed, AddressOf OnConnectFail
        RemoveHandler GlobalMainWindow.UPanel.FSLogOut, AddressOf OnConnectFail
        RemoveHandler GlobalMainWindow.FSOptionMenuChanged, AddressOf RemoveMyHandlers
        RemoveHandler GlobalMainWindow.PROptionSelectGrid.OptionPodrazdelChecked, AddressOf RemoveMyHandlers
    End Sub

    Private Sub myTexts_MouseEnter(sender As Object, e As MouseEventArgs) Handles PublicMaterialsCount.MouseEnter, FriendsCount.MouseEnter
        CType(sender, TextBlock).Foreground = Brushes.LightSteelBlue
    End Sub
    Private Sub myTexts_MouseLeave(sender As Object, e As MouseEventArgs) Handles PublicMaterialsCount.MouseLeave, FriendsCount.MouseLeave
        ' Restores the brush stored in Tag by the constructor; only the two controls with a Tag
        ' use this handler.
        CType(sender, TextBlock).Foreground = CType(sender, TextBlock).Tag
    End Sub

    ''' <summary>
    ''' Guests get an information message and nothing else. For authorized users the friends list is
    ''' built on a pool thread.
    ''' </summary>
    Private Sub myFriendsCount_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles FriendsCount.MouseDown
        If UserClient.AutorizationStatus = False Then
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Просматривать друзей разрешается только авторизованным пользователям :)", "Информация FS Visio", 2, 0, "", 0))
            Exit Sub
        End If

        ' A_LC_Friends is created on the UI thread so it can join the grid, while init_FriendList
        ' loads data on the pool thread. The breadcrumb suffix added here is what Close on the new
        ' control trims, and the status message is removed only after the control is added and the
        ' statistics are sent.
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FriendSelect", "Загружаем контент", 250, 235, 255, 240))
                                                   Dispatcher.Invoke(Sub() GlobalMainWindow.OptionTop_Path.Text += " >> Друзья ID:" & myID)
                                                   Dim p As A_LC_Friends = Nothing
                                                   Dispatcher.Invoke(Sub() p = New A_LC_Friends With {.OverTop = True})
                                                   p.init_FriendList(myID, 0, "", "", "")
                                                   Dispatcher.Invoke(Sub() GlobalMainWindow.OptionRazdel_GridContent.Children.Add(p))
                                                   Console.WriteConsole("Внутренний переход в 'Друзья пользователя с кодом - " & myID & "'", 0, 0)
                                                   statiscticSend_Go("8", GlobalOptionPodrazdel, GlobalOptionPodrazdelMenu, "Друзья " & myID)
                                                   Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FriendSelect"))
                                               End Sub)
    End Sub
End Class
