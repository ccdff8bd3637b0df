' Shows a paged list of users in one of four modes, fetched from the server with LoadUpdTCP
' queries: the friends of a given user, incoming friend requests, outgoing requests, or all users.
' Loads started from this control's action buttons, pager and search box run on thread-pool
' threads and touch controls only through Dispatcher.Invoke. A shared generation counter is bumped
' at the start of every load and search, which lets a newer load discard rows that an older one is
' still adding. selectedMode and myIDFrom remember the current view, so paging, search and the
' search stop button can reload it. Each list load calls FirstInit first to report connection
' state, start the wait animation and rebuild the action panel.
Imports System.Threading
Imports System.Web

Public Class A_LC_Friends
    ''' <summary>
    ''' When True, FirstInit also offers the "Close" action, whose handler takes this control out of
    ''' GlobalMainWindow.OptionRazdel_GridContent. It is read on every load, so it must be set
    ''' before the first one.
    ''' </summary>
    Public OverTop As Boolean = False


    Private FriendsCount As Integer

    ''' <summary>
    ''' Generation counter shared by all list loads and searches. Each one bumps it with
    ''' Interlocked.Increment and keeps its own value. A row is added to ContentPanel only if the
    ''' counter still equals that value when the add runs on the UI thread. Example: a friend list
    ''' load takes 7, then the user opens requests, which takes 8 and clears the panel; the
    ''' remaining rows of load 7 now see 8 and are dropped.
    ''' </summary>
    Private LoadGeneration As Integer = 0

    ''' <summary>
    ''' User whose friend list was last requested. init_FriendList stores it, and the My Friends
    ''' button, paging, friend search and the stop button reuse it. 0 or UserClient.myID means the
    ''' signed-in user's own list.
    ''' </summary>
    Public myIDFrom As Integer

    ''' <summary>
    ''' Current view, set at the start of each init_ method before its status checks. SetPages uses
    ''' it as the pager category, StartSearch chooses friend search only for 0, and OnPageSet and
    ''' ActionPanel_restart use it to pick what to reload.
    ''' </summary>
    Private selectedMode As Byte = 0
    '0 - Друзья
    '1 - Заявки в друзья
    '2 - Мои заявки в друзья
    '3 - Поиск

    Public Sub New()
        InitializeComponent()

        ' The list area starts transparent and hidden until a load has something to show.
        ContentPanel.Opacity = 0
        ContentPanel.Visibility = Visibility.Hidden

        ' Each size set on the control is replaced by getVSize applied to it, so these sizes come
        ' from that function rather than fixed values.
        tb1.FontSize = getVSize(tb1.FontSize)
        SearchFriend.MaxWidth = getVSize(SearchFriend.MaxWidth)
        ShortLogoBlock.FontSize = getVSize(ShortLogoBlock.FontSize)
        WaitBlock.FontSize = getVSize(WaitBlock.FontSize)
        ErrTextBlock.FontSize = getVSize(ErrTextBlock.FontSize)



        ' The two strings are the search parameter choices offered by the search box.
        SearchFriend.Init(New String() {"Код пользователя", "Ник"})
        ' ActionPanel is indexed by action name. These handlers are bound once here, while
        ' FirstInit and init_FriendList later change which actions are shown and enabled.
        AddHandler ActionPanel("Exit").Click, Sub() GlobalMainWindow.SetVisibleAbout(False)
        AddHandler ActionPanel("Close").Click, Sub() ActionPanel_CloseClick()
        AddHandler ActionPanel("MyFriends").Click, Sub() ActionPanel_MyFriends()
        AddHandler ActionPanel("GetFriendsAccept").Click, Sub() ActionPanel_GetFriendsAccept()
        AddHandler ActionPanel("GetFriendsMyAccept").Click, Sub() ActionPanel_GetFriendsMyAccept()
        AddHandler ActionPanel("AddFriends").Click, Sub() ActionPanel_AddFriends()
        ' These four subscriptions are on objects that outlive this control. RemoveMyHandlers
        ' detaches them when the options menu or sub-section changes, or when Close is clicked.
        AddHandler UserClient.Disposed, AddressOf onDisposed
        AddHandler GlobalMainWindow.UPanel.FSLogOut, AddressOf onLogOut
        AddHandler GlobalMainWindow.FSOptionMenuChanged, AddressOf RemoveMyHandlers
        AddHandler GlobalMainWindow.PROptionSelectGrid.OptionPodrazdelChecked, AddressOf RemoveMyHandlers
        ' The stop button, which appears when a search ends, reloads the current mode's list
        ' without the search filter.
        AddHandler SearchFriend.mySearchButtonStop.Click, Sub() ActionPanel_restart()

    End Sub
    ''' <summary>
    ''' Runs at the start of every list load, usually from a worker thread, so each control access
    ''' is marshalled with Dispatcher.Invoke. It only reports a missing connection or authorization
    ''' and never stops the caller, so each init_ method checks the status again itself.
    ''' </summary>
    Private Sub FirstInit()

        If UserClient.ConnectStatus = False Then
            Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "Нет соединения с сервером для получения списка друзей")
            Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ContentPanel, 0.3, 0.5))
        Else
            If UserClient.AutorizationStatus = False Then
                Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "Необходима авторизация для получения списка друзей")
                Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ContentPanel, 0.3, 0.5))
            End If
        End If
        ' Pulses WaitBlock opacity from 1 down to 0.1 and back forever, 1.5 seconds each way.
        ' BeginAnimation replaces any earlier opacity animation on WaitBlock, so repeated loads do
        ' not stack pulses.
        Dispatcher.Invoke(Sub()
                              Dim opacAnim As New System.Windows.Media.Animation.DoubleAnimation()
                              opacAnim.AutoReverse = True
                              opacAnim.RepeatBehavior = System.Windows.Media.Animation.RepeatBehavior.Forever
                              opacAnim.EasingFunction = New System.Windows.Media.Animation.CubicEase() With {
                                  .EasingMode = System.Windows.Media.Animation.EasingMode.EaseIn
                              }
                              opacAnim.To = 0.1
                              opacAnim.From = 1
                              opacAnim.Duration = System.TimeSpan.FromSeconds(1.5)
                              Me.WaitBlock.BeginAnimation(TextBlock.OpacityProperty, opacAnim)

                          End Sub)

        ' With OverTop set, the panel gets a Close action too. The action list is rebuilt on every
        ' load, which also restores the full set after init_FriendList narrowed it to exit and
        ' close for another user's list.
        If OverTop = True Then
            Dispatcher.Invoke(Sub() Me.ActionPanel.initActions(New String() {"Exit", "Close", "MyFriends", "GetFriendsAccept", "getfriendsmyaccept", "AddFriends"}, True))
        Else
            Dispatcher.Invoke(Sub() Me.ActionPanel.initActions(New String() {"Exit", "MyFriends", "GetFriendsAccept", "getfriendsmyaccept", "AddFriends"}, True))
        End If

    End Sub
    ''' <summary>
    ''' Loads one page of a user's friends, optionally filtered by the search triple, and fills
    ''' ContentPanel with one Ab_Friend per returned block. Requires authorization. A failed query
    ''' shows ErrData in ErrTextBlock, a zero count shows an empty-list message, and any exception
    ''' ends in the Catch with error 160.
    ''' </summary>
    Public Sub init_FriendList(Optional ByVal IDFrom As Integer = 1, Optional ByVal PageNum As Integer = 0, Optional ByVal SearchText As String = "", Optional ByVal SearchParameter As String = "", Optional ByVal SearchConst As String = "")


        FirstInit()
        selectedMode = 0
        If UserClient.AutorizationStatus = False Then Exit Sub

        ' Stored before the query, so paging, search and reloads stay on this user even if the
        ' load then fails.
        myIDFrom = IDFrom

        ' Taken before the panel is cleared, so from here on any rows a previous load still tries
        ' to add are rejected.
        Dim myGen As Integer = Interlocked.Increment(LoadGeneration)
        Dispatcher.Invoke(Sub() ContentPanel.Children.Clear())
        Dispatcher.Invoke(Sub() ContentPanel.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() ErrTextBlock.Text = "")
        Dispatcher.Invoke(Sub() ErrTextBlock.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "...")

        ' Another user's list reduces the action panel to exit and close. The own list (0 or myID)
        ' disables MyFriends as the current view and enables the other three modes.
        If Not IDFrom = 0 AndAlso IDFrom <> UserClient.myID Then
            Dispatcher.Invoke(Sub() Me.ActionPanel.initActions(New String() {"exit", "close"}, True))
        Else
            Dispatcher.Invoke(Sub() Me.ActionPanel("MyFriends").IsEnabled = False)
            Dispatcher.Invoke(Sub() Me.ActionPanel("GetFriendsAccept").IsEnabled = True)
            Dispatcher.Invoke(Sub() Me.ActionPanel("GetFriendsMyAccept").IsEnabled = True)
            Dispatcher.Invoke(Sub() Me.ActionPanel("AddFriends").IsEnabled = True)
        End If
        ' The bottom message is keyed "FriendsLoad". Later SetMessage calls with the same key
        ' replace its text, and RemoveMessage clears it.
        Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FriendsLoad", "Получение списка друзей", 10, 235, 255, 240))

        Dim myFriendsTCP As New LoadUpdTCP
        Try

            ' Request fields are the page number, the page size from the ab_frlistcount parameter,
            ' the search text, parameter and extra value from the search box, and the user whose
            ' friends are wanted.
            myFriendsTCP.DataQuery.TryAdd("Страница", PageNum.ToString)
            myFriendsTCP.DataQuery.TryAdd("Количество", Parameters("ab_frlistcount").Value.ToString)
            myFriendsTCP.DataQuery.TryAdd("Поиск", SearchText)
            myFriendsTCP.DataQuery.TryAdd("Поиск параметр", SearchParameter)
            myFriendsTCP.DataQuery.TryAdd("Дополнительно", SearchConst)
            myFriendsTCP.DataQuery.TryAdd("Пользователь", IDFrom)

            ' On failure the reason from ErrData is shown in place of the list, and the load ends
            ' here.
            If myFriendsTCP.SendQuery("GetFriends") = False Then
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Не удалось обработать список друзей пользователя: " & vbNewLine & myFriendsTCP.ErrData)
                Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ErrTextBlock, 0.3, 0.5))
                Exit Sub
            End If
            ' The reply carries the total count as a string. A "0" shows an empty-list message
            ' instead of the content, worded for the own list or, using the reply's nickname
            ' field, for another user's list.
            If myFriendsTCP.InDataHash("Количество") = "0" Then

                If IDFrom = 0 OrElse IDFrom = UserClient.myID Then
                    Dispatcher.Invoke(Sub() ErrTextBlock.Text = "У вас пока нет друзей. Воспользуйтесь поиском и начните общаться ;)")
                Else
                    Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Пользователь '" & myFriendsTCP.InDataHash("Ник") & "' не добавил друзей.")
                End If

                Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ErrTextBlock, 0.3, 0.5))
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FriendsLoad"))
                Exit Sub
            End If


            ' The count and the page size decide whether the pager is shown. CInt throws on a
            ' non-numeric count, which sends the load to the Catch below.
            SetPages(CInt(myFriendsTCP.InDataHash("Количество")), Parameters("ab_frlistcount").Value)
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FriendsLoad", "Отображение " & myFriendsTCP.InDataHash("Количество") & " друзей", 10, 235, 255, 240))

            If IDFrom = 0 OrElse IDFrom = UserClient.myID Then
                Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "Всего ваших друзей - " & myFriendsTCP.InDataHash("Количество"))
            Else
                Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "Всего друзей пользователя '" & myFriendsTCP.InDataHash("Ник") & "' - " & myFriendsTCP.InDataHash("Количество"))
            End If

            Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ContentPanel, 0.3, 0.5))
            Dispatcher.Invoke(Sub() SearchFriend.Visibility = Visibility.Visible)

            ' Read once per load: 1 makes every row show the user ID, and any other value hides
            ' it.
            Dim StcIDShow As Integer = Parameters("in_usersidshow").Value ' показывать ли ID

            ' The "Данные" field holds all rows. getBlockFromMessages splits it on ChrW(3) into
            ' one dictionary per row, and each dictionary is handed to Ab_Friend.Init.
            For Each SortOut As Concurrent.ConcurrentDictionary(Of String, String) In ModUserClient.getBlockFromMessages(myFriendsTCP.InDataHash("Данные"), ChrW(3))
                Dim myAb_Friend As Ab_Friend = Nothing
                ' Each row control is created and initialised on the UI thread, because WPF
                ' elements belong to the thread that created them.
                Dispatcher.Invoke(Sub() myAb_Friend = New Ab_Friend With {.Margin = New Thickness(10, 5, 10, 5), .MinWidth = 350})
                Dispatcher.Invoke(Sub() myAb_Friend.Init(SortOut))
                If StcIDShow = 1 Then myAb_Friend.statIDShow = True Else myAb_Friend.statIDShow = False
                ' Generation check at add time: if a newer load or search has started since myGen
                ' was taken, this row is dropped.
                Dispatcher.Invoke(Sub() If Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Add(myAb_Friend))
            Next
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FriendsLoad"))

        Catch ex As Exception
            ' The full exception goes to the console log. The user sees a short message with the
            ' user code, and the bottom message becomes an error entry under the same key.
            Console.WriteConsole("Ошибка 160: Не удалось обработать список друзей пользователя с кодом - " & IDFrom & ". Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEL.ShowMessage("Ошибка 160: Не удалось обработать список друзей пользователя с кодом - " & IDFrom & ".", "Ошибка FS Visio", 1, 0, "", 0))
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FriendsLoad", "Ошибка!", 3, 255, 180, 180))
        End Try
    End Sub
    ''' <summary>
    ''' Mode 1 loads one page of incoming friend requests with query GetFriendsAccept and hides the
    ''' search box. It takes the same steps as init_FriendList (generation bump, clear, query, empty
    ''' check, pager, header, rows) but requires both connection and authorization.
    ''' </summary>
    Public Sub init_AcceptList(Optional ByVal PageNum As Integer = 1)
        FirstInit()
        selectedMode = 1
        ' FirstInit has already written the reason to ShortLogoBlock, so leaving here keeps that
        ' message on screen.
        If Not UserClient.ConnectStatus Or Not UserClient.AutorizationStatus Then Exit Sub
        Dim myGen As Integer = Interlocked.Increment(LoadGeneration)
        Dispatcher.Invoke(Sub() ContentPanel.Children.Clear())
        Dispatcher.Invoke(Sub() ContentPanel.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() SearchFriend.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() ErrTextBlock.Text = "")
        Dispatcher.Invoke(Sub() ErrTextBlock.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "...")

        ' The request view disables its own button and enables the other three.
        Dispatcher.Invoke(Sub() Me.ActionPanel("MyFriends").IsEnabled = True)
        Dispatcher.Invoke(Sub() Me.ActionPanel("GetFriendsAccept").IsEnabled = False)
        Dispatcher.Invoke(Sub() Me.ActionPanel("GetFriendsMyAccept").IsEnabled = True)
        Dispatcher.Invoke(Sub() Me.ActionPanel("AddFriends").IsEnabled = True)


        Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("AccListLoad", "Получение списка заявок", 10, 235, 255, 240))

        Dim FriendsAcceptTCP As New LoadUpdTCP
        Try

            FriendsAcceptTCP.DataQuery.TryAdd("Страница", PageNum.ToString)
            FriendsAcceptTCP.DataQuery.TryAdd("Количество", Parameters("ab_frlistcount").Value.ToString)
            If FriendsAcceptTCP.SendQuery("GetFriendsAccept") = False Then
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Не удалось обработать список заявок в друзья: " & vbNewLine & FriendsAcceptTCP.ErrData)
                Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ErrTextBlock, 0.3, 0.5))
                Exit Sub
            End If
            If FriendsAcceptTCP.InDataHash("Количество") = "0" Then
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Нет заявок в друзья.")
                Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ErrTextBlock, 0.3, 0.5))
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("AccListLoad"))
                Exit Sub
            End If


            SetPages(CInt(FriendsAcceptTCP.InDataHash("Количество")), Parameters("ab_frlistcount").Value)
            ' The count also goes through CInt for display, but a non-numeric value has already
            ' failed at SetPages one line earlier.
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("AccListLoad", "Отображение " & CInt(FriendsAcceptTCP.InDataHash("Количество")) & " заявок", 10, 235, 255, 240))
            Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "С вами хотят дружить! :) Всего заявок в друзья - " & FriendsAcceptTCP.InDataHash("Количество"))

            Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ContentPanel, 0.3, 0.5))

            Dim StcIDShow As Integer = Parameters("in_usersidshow").Value ' показывать ли ID

            For Each SortOut As Concurrent.ConcurrentDictionary(Of String, String) In ModUserClient.getBlockFromMessages(FriendsAcceptTCP.InDataHash("Данные"), ChrW(3))
                Dim myAb_Friend As Ab_Friend = Nothing
                Dispatcher.Invoke(Sub() myAb_Friend = New Ab_Friend With {.Margin = New Thickness(10, 5, 10, 5), .MinWidth = 350})
                Dispatcher.Invoke(Sub() myAb_Friend.Init(SortOut))
                If StcIDShow = 1 Then myAb_Friend.statIDShow = True Else myAb_Friend.statIDShow = False
                Dispatcher.Invoke(Sub() If Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Add(myAb_Friend))
            Next
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("AccListLoad"))
        Catch ex As Exception
            Console.WriteConsole("Ошибка 163: Не удалось обработать список заявок в друзья. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEL.ShowMessage("Ошибка 163: Не удалось обработать список заявок в друзья.", "Ошибка FS Visio", 1, 0, "", 0))
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("AccListLoad", "Ошибка!", 3, 255, 180, 180))
        End Try
    End Sub
    ''' <summary>
    ''' Mode 2 loads outgoing requests with query GetFriendsMyAccept. Otherwise it is built like
    ''' init_AcceptList, with its own bottom message key "AccMyListLoad" and error 164.
    ''' </summary>
    Public Sub init_AcceptMyList(Optional ByVal PageNum As Integer = 1)
        FirstInit()
        selectedMode = 2
        If Not UserClient.ConnectStatus Or Not UserClient.AutorizationStatus Then Exit Sub

        Dim myGen As Integer = Interlocked.Increment(LoadGeneration)
        Dispatcher.Invoke(Sub() ContentPanel.Children.Clear())
        Dispatcher.Invoke(Sub() ContentPanel.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() SearchFriend.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() ErrTextBlock.Text = "")
        Dispatcher.Invoke(Sub() ErrTextBlock.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "...")

        ' The outgoing-request view disables its own button and enables the other three.
        Dispatcher.Invoke(Sub() Me.ActionPanel("MyFriends").IsEnabled = True)
        Dispatcher.Invoke(Sub() Me.ActionPanel("GetFriendsAccept").IsEnabled = True)
        Dispatcher.Invoke(Sub() Me.ActionPanel("GetFriendsMyAccept").IsEnabled = False)
        Dispatcher.Invoke(Sub() Me.ActionPanel("AddFriends").IsEnabled = True)

        Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("AccMyListLoad", "Получение списка заявок", 10, 235, 255, 240))

        Dim FriendsMyAcceptTCP As New LoadUpdTCP
        Try

            FriendsMyAcceptTCP.DataQuery.TryAdd("Страница", PageNum.ToString)
            FriendsMyAcceptTCP.DataQuery.TryAdd("Количество", Parameters("ab_frlistcount").Value.ToString)
            If FriendsMyAcceptTCP.SendQuery("GetFriendsMyAccept") = False Then
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Не удалось обработать список исходящих заявок в друзья: " & vbNewLine & FriendsMyAcceptTCP.ErrData)
                Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ErrTextBlock, 0.3, 0.5))
                Exit Sub
            End If
            If FriendsMyAcceptTCP.InDataHash("Количество") = "0" Then
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Вы не отправляли заявки в друзья.")
                Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ErrTextBlock, 0.3, 0.5))
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("AccMyListLoad"))
                Exit Sub
            End If


            SetPages(CInt(FriendsMyAcceptTCP.InDataHash("Количество")), Parameters("ab_frlistcount").Value)
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("AccMyListLoad", "Отображение " & FriendsMyAcceptTCP.InDataHash("Количество") & " заявок", 10, 235, 255, 240))
            Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "Всего исходящих заявок в друзья - " & FriendsMyAcceptTCP.InDataHash("Количество"))

            Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ContentPanel, 0.3, 0.5))

            Dim StcIDShow As Integer = Parameters("in_usersidshow").Value ' показывать ли ID

            For Each SortOut As Concurrent.ConcurrentDictionary(Of String, String) In ModUserClient.getBlockFromMessages(FriendsMyAcceptTCP.InDataHash("Данные"), ChrW(3))
                Dim myAb_Friend As Ab_Friend = Nothing
                Dispatcher.Invoke(Sub() myAb_Friend = New Ab_Friend With {.Margin = New Thickness(10, 5, 10, 5), .MinWidth = 350})
                Dispatcher.Invoke(Sub() myAb_Friend.Init(SortOut))
                If StcIDShow = 1 Then myAb_Friend.statIDShow = True Else myAb_Friend.statIDShow = False
                Dispatcher.Invoke(Sub() If Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Add(myAb_Friend))
            Next
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("AccMyListLoad"))
        Catch ex As Exception
            Console.WriteConsole("Ошибка 164: Не удалось обработать список исходящих заявок в друзья. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEL.ShowMessage("Ошибка 164: Не удалось обработать список исходящих заявок в друзья.", "Ошибка FS Visio", 1, 0, "", 0))
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("AccMyListLoad", "Ошибка!", 3, 255, 180, 180))
        End Try
    End Sub
    ''' <summary>
    ''' Mode 3 loads one page of all users with query GetUsers, optionally filtered. Only a
    ''' connection is required, so the list also loads when nobody is signed in; in that case the
    ''' header wording changes.
    ''' </summary>
    Public Sub init_UserList(Optional ByVal PageNum As Integer = 1, Optional ByVal SearchText As String = "", Optional ByVal SearchParameter As String = "", Optional ByVal SearchConst As String = "")
        FirstInit()
        selectedMode = 3
        If Not UserClient.ConnectStatus Then
            Exit Sub
        End If

        Dim myGen As Integer = Interlocked.Increment(LoadGeneration)
        Dispatcher.Invoke(Sub() ContentPanel.Children.Clear())
        Dispatcher.Invoke(Sub() ContentPanel.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() ErrTextBlock.Text = "")
        Dispatcher.Invoke(Sub() ErrTextBlock.Visibility = Visibility.Hidden)
        Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "...")

        ' The user list disables AddFriends as the current view and enables the other three.
        Dispatcher.Invoke(Sub() Me.ActionPanel("MyFriends").IsEnabled = True)
        Dispatcher.Invoke(Sub() Me.ActionPanel("GetFriendsAccept").IsEnabled = True)
        Dispatcher.Invoke(Sub() Me.ActionPanel("GetFriendsMyAccept").IsEnabled = True)
        Dispatcher.Invoke(Sub() Me.ActionPanel("AddFriends").IsEnabled = False)

        Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("UserListLoad", "Получение списка пользователей", 10, 235, 255, 240))

        Dim UsersTCP As New LoadUpdTCP
        Try
            UsersTCP.DataQuery.TryAdd("Страница", PageNum.ToString)
            UsersTCP.DataQuery.TryAdd("Количество", Parameters("ab_frlistcount").Value.ToString)
            UsersTCP.DataQuery.TryAdd("Поиск", SearchText)
            UsersTCP.DataQuery.TryAdd("Поиск параметр", SearchParameter)
            UsersTCP.DataQuery.TryAdd("Дополнительно", SearchConst)
            If UsersTCP.SendQuery("GetUsers") = False Then
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Не удалось обработать список пользователей: " & vbNewLine & UsersTCP.ErrData)
                Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ErrTextBlock, 0.3, 0.5))
                Exit Sub
            End If
            If UsersTCP.InDataHash("Количество") = "0" Then
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Пользователи не найдены")
                Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ErrTextBlock, 0.3, 0.5))
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("UserListLoad"))
                Exit Sub
            End If

            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("UserListLoad", "Отображение " & UsersTCP.InDataHash("Количество") & " пользователей", 10, 235, 255, 240))

            ' When signed in, the header adds one to the count; for example, a reply count of "42"
            ' shows 43, with a note that the viewer is included.
            If UserClient.AutorizationStatus Then
                Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "Всего пользователей - " & CInt(UsersTCP.InDataHash("Количество")) + 1 & vbNewLine & "( вместе с вами! =) )")
            Else
                Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "Всего пользователей - " & UsersTCP.InDataHash("Количество") & vbNewLine & "( а с вами будет больше! =) )")
            End If
            ' The pager gets the reply count itself, not the plus-one shown in the header.
            SetPages(CInt(UsersTCP.InDataHash("Количество")), Parameters("ab_frlistcount").Value)

            Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, ContentPanel, 0.3, 0.5))
            Dispatcher.Invoke(Sub() SearchFriend.Visibility = Visibility.Visible)

            Dim StcIDShow As Integer = Parameters("in_usersidshow").Value ' показывать ли ID

            For Each SortOut As Concurrent.ConcurrentDictionary(Of String, String) In ModUserClient.getBlockFromMessages(UsersTCP.InDataHash("Данные"), ChrW(3))
                Dim myAb_Friend As Ab_Friend = Nothing
                Dispatcher.Invoke(Sub() myAb_Friend = New Ab_Friend With {.Margin = New Thickness(10, 5, 10, 5), .MinWidth = 350})
                Dispatcher.Invoke(Sub() myAb_Friend.Init(SortOut))
                If StcIDShow = 1 Then myAb_Friend.statIDShow = True Else myAb_Friend.statIDShow = False
                Dispatcher.Invoke(Sub() If Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Add(myAb_Friend))
            Next
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("UserListLoad"))
        Catch ex As Exception
            Console.WriteConsole("Ошибка 165: Не удалось обработать список пользователей. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEL.ShowMessage("Ошибка 165: Не удалось обработать список пользователей.", "Ошибка FS Visio", 1, 0, "", 0))
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("UserListLoad", "Ошибка!", 3, 255, 180, 180))
        End Try
    End Sub
    ''' <summary>
    ''' Shows the pager only when the total exceeds one page. meCategory holds the mode as text.
    ''' When the mode differs from the pager's last category, the category is updated and Init gets
    ''' False; when the same mode reloads, for example after a page change, Init gets True. Example:
    ''' 45 users at 20 per page in mode 3, right after mode 0, sets the category to "3" and calls
    ''' Init(45, 20, False). A total of 20 or fewer users hides the pager.
    ''' </summary>
    Private Sub SetPages(ByVal UserCount As Integer, ByVal LimitOnPage As Integer)
        If UserCount > LimitOnPage Then
            If PageSelecter.meCategory <> selectedMode.ToString Then
                PageSelecter.meCategory = selectedMode.ToString
                PageSelecter.Init(UserCount, LimitOnPage, False)
            Else
                PageSelecter.Init(UserCount, LimitOnPage, True)
            End If
        Else
            PageSelecter.Hide()
        End If
    End Sub
    ''' <summary>
    ''' Raised by the search box. Mode 0 searches the friends of myIDFrom and needs authorization;
    ''' every other mode searches all users. The search box switches to its progress view before the
    ''' worker is queued. The worker sets SearchStatus back to False after a success, an empty
    ''' result or a failed query.
    ''' </summary>
    Private Sub mySimpleSearchEl_StartSearch(ByVal sData As String, ByVal Parameter As String, ByVal sConst As String) Handles SearchFriend.StartSearch

        If Not UserClient.ConnectStatus Then Exit Sub
        If selectedMode = 0 Then
            If Not UserClient.AutorizationStatus Then Exit Sub

            SearchFriend.SearchStatus = True
            SearchFriend.myTitleGrid.Visibility = Visibility.Collapsed
            SearchFriend.mySearchGrid.Visibility = Visibility.Visible
            SearchFriend.mySearchText.Text = "Идет поиск..."
            SearchFriend.mySearchProgress.Text = "Прогресс: ожидание ответа..."
            SearchFriend.mySearchFind.Text = "Найдено: 0"

            Threading.ThreadPool.QueueUserWorkItem(Sub() mySimpleSearchEl_StartSearchFriend_Thread(myIDFrom, sData, Parameter, sConst))

        Else
            SearchFriend.SearchStatus = True
            SearchFriend.myTitleGrid.Visibility = Visibility.Collapsed
            SearchFriend.mySearchGrid.Visibility = Visibility.Visible
            SearchFriend.mySearchText.Text = "Идет поиск..."
            SearchFriend.mySearchProgress.Text = "Прогресс: ожидание ответа..."
            SearchFriend.mySearchFind.Text = "Найдено: 0"
            Threading.ThreadPool.QueueUserWorkItem(Sub() mySimpleSearchEl_StartSearchUser_Thread(sData, Parameter, sConst))
        End If
    End Sub
    ''' <summary>
    ''' Friend search on a pool thread. It always asks for page 1 with the configured page size and
    ''' does not call SetPages, so the pager is left as it was.
    ''' </summary>
    Private Sub mySimpleSearchEl_StartSearchFriend_Thread(ByVal IDFrom As Integer, ByVal SearchText As String, ByVal SearchParameter As String, ByVal SearchConst As String)

        ' Bumping the generation here rejects rows still arriving from a list load or an earlier
        ' search.
        Dim myGen As Integer = Interlocked.Increment(LoadGeneration)
        Dispatcher.Invoke(Sub() ContentPanel.Children.Clear())
        Dispatcher.Invoke(Sub() ErrTextBlock.Text = "")
        Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FindFriends", "Получение списка друзей", 10, 235, 255, 240))

        Dim myFriendsTCP As New LoadUpdTCP
        Try

            myFriendsTCP.DataQuery.TryAdd("Страница", "1")
            myFriendsTCP.DataQuery.TryAdd("Количество", Parameters("ab_frlistcount").Value.ToString)
            myFriendsTCP.DataQuery.TryAdd("Поиск", SearchText)
            myFriendsTCP.DataQuery.TryAdd("Поиск параметр", SearchParameter)
            myFriendsTCP.DataQuery.TryAdd("Дополнительно", SearchConst)
            myFriendsTCP.DataQuery.TryAdd("Пользователь", IDFrom)

            ' A failed query is reported both in the search box and in ErrTextBlock, and ErrData
            ' is logged. The stop button is offered so the user can go back to the full list.
            If myFriendsTCP.SendQuery("GetFriends") = False Then
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Не удалось обработать список друзей пользователя: " & vbNewLine & myFriendsTCP.ErrData)
                Dispatcher.Invoke(Sub() SearchFriend.mySearchText.Text = "Ошибка поиска!")
                Dispatcher.Invoke(Sub() SearchFriend.mySearchProgress.Text = "")
                Console.WriteConsole("Ошибка 13: Поиск друзей не выполнен. Причина - " & myFriendsTCP.ErrData, 1, 0)
                Dispatcher.Invoke(Sub() SearchFriend.mySearchFind.Text = "")
                Dispatcher.Invoke(Sub() A_ShowUI(ErrTextBlock, 0.5, -1))
                Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Visibility = Visibility.Visible)
                Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Focus())
                Dispatcher.Invoke(Sub() SearchFriend.SearchStatus = False)
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FindFriends"))
                Exit Sub
            End If
            ' An empty result ends the search with "Найдено: 0" and a message worded for the own
            ' list or for the named user's list.
            If myFriendsTCP.InDataHash("Количество") = "0" Then

                Dispatcher.Invoke(Sub() SearchFriend.mySearchText.Text = "Поиск завершен!")
                Dispatcher.Invoke(Sub() SearchFriend.mySearchProgress.Text = "")
                Dispatcher.Invoke(Sub() SearchFriend.mySearchFind.Text = "Найдено: 0")
                If IDFrom = 0 OrElse IDFrom = UserClient.myID Then
                    Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Друзья по запросу поиска не найдены...")
                Else
                    Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Друзья у пользователя '" & myFriendsTCP.InDataHash("Ник") & "' по запросу поиска не найдены...")
                End If

                Dispatcher.Invoke(Sub() A_ShowUI(ErrTextBlock, 0.5, -1))
                Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Visibility = Visibility.Visible)
                Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Focus())
                Dispatcher.Invoke(Sub() SearchFriend.SearchStatus = False)
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FindFriends"))
                Exit Sub
            End If

            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FindFriends", "Отображение " & myFriendsTCP.InDataHash("Количество") & " друзей", 10, 235, 255, 240))

            Dispatcher.Invoke(Sub() SearchFriend.mySearchProgress.Text = "Прогресс: отображение результатов...")

            Dispatcher.Invoke(Sub() SearchFriend.mySearchFind.Text = "Найдено: " & myFriendsTCP.InDataHash("Количество"))


            ' The panel is revealed before the row loop runs, so rows are added to an already
            ' visible panel.
            Dispatcher.Invoke(Sub() A_ShowUI(ContentPanel, 0.5, -1))

            Dim StcIDShow As Integer = Parameters("in_usersidshow").Value ' показывать ли ID

            For Each SortOut As Concurrent.ConcurrentDictionary(Of String, String) In ModUserClient.getBlockFromMessages(myFriendsTCP.InDataHash("Данные"), ChrW(3))
                Dim myAb_Friend As Ab_Friend = Nothing
                ' Unlike the list loads, rows here get no margin or minimum width.
                Dispatcher.Invoke(Sub() myAb_Friend = New Ab_Friend)
                Dispatcher.Invoke(Sub() myAb_Friend.Init(SortOut))
                If StcIDShow = 1 Then myAb_Friend.statIDShow = True Else myAb_Friend.statIDShow = False
                Dispatcher.Invoke(Sub() If Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Add(myAb_Friend))
            Next

            ' The end state clears the progress text, shows and focuses the stop button, and marks
            ' the search as idle.
            Dispatcher.Invoke(Sub() SearchFriend.mySearchText.Text = "Поиск завершен!")
            Dispatcher.Invoke(Sub() SearchFriend.mySearchProgress.Text = "")
            Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Visibility = Visibility.Visible)
            Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Focus())
            Dispatcher.Invoke(Sub() SearchFriend.SearchStatus = False)
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FindFriends"))
        Catch ex As Exception
            Console.WriteConsole("Ошибка 161: Не удалось обработать список найденых друзей пользователя с кодом - " & IDFrom & ". Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEL.ShowMessage("Ошибка 161: Не удалось обработать список найденых друзей пользователя с кодом - " & IDFrom & ".", "Ошибка FS Visio", 1, 0, "", 0))
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FindFriends", "Ошибка!", 3, 255, 180, 180))
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as the friend search, but it uses GetUsers, sends no user field and needs no
    ''' authorization. Results also stay on page 1, under bottom message key "FindUsers".
    ''' </summary>
    Private Sub mySimpleSearchEl_StartSearchUser_Thread(ByVal SearchText As String, ByVal SearchParameter As String, ByVal SearchConst As String)

        ' Bumping the generation rejects rows still arriving from any earlier load or search.
        Dim myGen As Integer = Interlocked.Increment(LoadGeneration)
        Dispatcher.Invoke(Sub() ContentPanel.Children.Clear())
        Dispatcher.Invoke(Sub() ErrTextBlock.Text = "")
        Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FindUsers", "Получение списка пользователей", 10, 235, 255, 240))

        Dim myUsersTCP As New LoadUpdTCP
        Try

            myUsersTCP.DataQuery.TryAdd("Страница", "1")
            myUsersTCP.DataQuery.TryAdd("Количество", Parameters("ab_frlistcount").Value.ToString)
            myUsersTCP.DataQuery.TryAdd("Поиск", SearchText)
            myUsersTCP.DataQuery.TryAdd("Поиск параметр", SearchParameter)
            myUsersTCP.DataQuery.TryAdd("Дополнительно", SearchConst)

            ' A failure is reported as in the friend search, with ErrData shown in ErrTextBlock
            ' and logged to the console.
            If myUsersTCP.SendQuery("GetUsers") = False Then
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Не удалось обработать список пользователей: " & vbNewLine & myUsersTCP.ErrData)
                Dispatcher.Invoke(Sub() SearchFriend.mySearchText.Text = "Ошибка поиска!")
                Dispatcher.Invoke(Sub() SearchFriend.mySearchProgress.Text = "")
                Console.WriteConsole("Ошибка 13: Поиск пользователей не выполнен. Причина - " & myUsersTCP.ErrData, 1, 0)
                Dispatcher.Invoke(Sub() SearchFriend.mySearchFind.Text = "")
                Dispatcher.Invoke(Sub() A_ShowUI(ErrTextBlock, 0.5, -1))
                Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Visibility = Visibility.Visible)
                Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Focus())
                Dispatcher.Invoke(Sub() SearchFriend.SearchStatus = False)
                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FindUsers"))
                Exit Sub
            End If
            If myUsersTCP.InDataHash("Количество") = "0" Then

                Dispatcher.Invoke(Sub() SearchFriend.mySearchText.Text = "Поиск завершен!")
                Dispatcher.Invoke(Sub() SearchFriend.mySearchProgress.Text = "")
                Dispatcher.Invoke(Sub() SearchFriend.mySearchFind.Text = "Найдено: 0")
                Dispatcher.Invoke(Sub() ErrTextBlock.Text = "Пользователи по запросу поиска не найдены...")
                Dispatcher.Invoke(Sub() A_ShowUI(ErrTextBlock, 0.5, -1))
                Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Visibility = Visibility.Visible)
                Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Focus())
                Dispatcher.Invoke(Sub() SearchFriend.SearchStatus = False)

                Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FindUsers"))
                Exit Sub
            End If

            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FindUsers", "Отображение " & myUsersTCP.InDataHash("Количество") & " пользователей", 10, 235, 255, 240))

            Dispatcher.Invoke(Sub() SearchFriend.mySearchProgress.Text = "Прогресс: отображение результатов...")

            Dispatcher.Invoke(Sub() SearchFriend.mySearchFind.Text = "Найдено: " & myUsersTCP.InDataHash("Количество"))


            Dispatcher.Invoke(Sub() A_ShowUI(ContentPanel, 0.5, -1))

            Dim StcIDShow As Integer = Parameters("in_usersidshow").Value ' показывать ли ID

            For Each SortOut As Concurrent.ConcurrentDictionary(Of String, String) In ModUserClient.getBlockFromMessages(myUsersTCP.InDataHash("Данные"), ChrW(3))
                Dim myAb_Friend As Ab_Friend = Nothing
                Dispatcher.Invoke(Sub() myAb_Friend = New Ab_Friend)
                Dispatcher.Invoke(Sub() myAb_Friend.Init(SortOut))
                If StcIDShow = 1 Then myAb_Friend.statIDShow = True Else myAb_Friend.statIDShow = False
                Dispatcher.Invoke(Sub() If Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Add(myAb_Friend))
            Next

            Dispatcher.Invoke(Sub() SearchFriend.mySearchText.Text = "Поиск завершен!")
            Dispatcher.Invoke(Sub() SearchFriend.mySearchProgress.Text = "")
            Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Visibility = Visibility.Visible)
            Dispatcher.Invoke(Sub() SearchFriend.mySearchButtonStop.Focus())
            Dispatcher.Invoke(Sub() SearchFriend.SearchStatus = False)
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FindUsers"))
        Catch ex As Exception
            Console.WriteConsole("Ошибка 166: Не удалось обработать список найденых пользователей. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEL.ShowMessage("Ошибка 166: Не удалось обработать список найденых пользователей.", "Ошибка FS Visio", 1, 0, "", 0))
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FindUsers", "Ошибка!", 3, 255, 180, 180))
        End Try
    End Sub

    ''' <summary>
    ''' Fired by PageSelecter. The chosen page is read from PageSelecter.Page, and the current
    ''' mode's list is reloaded with it on a pool thread.
    ''' </summary>
    Private Sub OnPageSet() Handles PageSelecter.PageCheck

        Select Case selectedMode
            Case 0
                ' Paging keeps myIDFrom but passes no search text, so the new page is the
                ' unfiltered list. The same holds for mode 3 below.
                Threading.ThreadPool.QueueUserWorkItem(Sub() init_FriendList(myIDFrom, PageSelecter.Page))
            Case 1
                Threading.ThreadPool.QueueUserWorkItem(Sub() init_AcceptList(PageSelecter.Page))
            Case 2
                Threading.ThreadPool.QueueUserWorkItem(Sub() init_AcceptMyList(PageSelecter.Page))
            Case 3
                Threading.ThreadPool.QueueUserWorkItem(Sub() init_UserList(PageSelecter.Page))
        End Select

    End Sub


    ''' <summary>
    ''' Only updates the header text; the list already shown stays on screen.
    ''' </summary>
    Private Sub onDisposed(ByVal obj As Object)

        Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "Необходимо соединение с сервером для дальнейшей работы со списком друзей")

    End Sub
    ''' <summary>
    ''' Only updates the header text; the list already shown stays on screen.
    ''' </summary>
    Private Sub onLogOut(ByVal obj As Object)

        Dispatcher.Invoke(Sub() ShortLogoBlock.Text = "Необходима авторизация для дальнейшей работы со списком друзей")

    End Sub
    ''' <summary>
    ''' Detaches the four global subscriptions made in the constructor. Because it also removes
    ''' itself from both menu events, a later trigger finds nothing left to remove. The ActionPanel
    ''' and stop button handlers are not touched here.
    ''' </summary>
    Private Sub RemoveMyHandlers(ByVal obj As Object)
        RemoveHandler UserClient.Disposed, AddressOf onDisposed
        RemoveHandler GlobalMainWindow.UPanel.FSLogOut, AddressOf onLogOut
        RemoveHandler GlobalMainWindow.FSOptionMenuChanged, AddressOf RemoveMyHandlers
        RemoveHandler GlobalMainWindow.PROptionSelectGrid.OptionPodrazdelChecked, AddressOf RemoveMyHandlers
    End Sub


    ''' <summary>
    ''' Removes this control from the options content grid and trims the last " &gt;&gt;" segment
    ''' from the path caption; for example, "Options &gt;&gt; Friends" becomes "Options". The
    ''' caption must contain " &gt;&gt;", because LastIndexOf would return -1 and String.Remove(-1)
    ''' throws.
    ''' </summary>
    Private Sub ActionPanel_CloseClick()
        GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
        Dim s As String = GlobalMainWindow.OptionTop_Path.Text
        GlobalMainWindow.OptionTop_Path.Text = s.Remove(s.LastIndexOf(" >>"))

        RemoveMyHandlers(Me)
    End Sub
    ''' <summary>
    ''' Each action button queues its load on the thread pool, so server waits stay off the UI
    ''' thread. The load uses the method's default page argument.
    ''' </summary>
    Private Sub ActionPanel_MyFriends()
        Threading.ThreadPool.QueueUserWorkItem(Sub() init_FriendList(myIDFrom))
    End Sub

    Private Sub ActionPanel_GetFriendsAccept()

        Threading.ThreadPool.QueueUserWorkItem(Sub() init_AcceptList())
    End Sub
    Private Sub ActionPanel_GetFriendsMyAccept()

        Threading.ThreadPool.QueueUserWorkItem(Sub() init_AcceptMyList())

    End Sub
    Private Sub ActionPanel_AddFriends()
        Threading.ThreadPool.QueueUserWorkItem(Sub() init_UserList())
    End Sub
    ''' <summary>
    ''' Mode 0 reloads the friend list and mode 1 the request list. Every other mode, 2 included,
    ''' reloads the user list. Each reload is unfiltered and uses the default page.
    ''' </summary>
    Private Sub ActionPanel_restart()
        If selectedMode = 0 Then
            Threading.ThreadPool.QueueUserWorkItem(Sub() init_FriendList(myIDFrom))
        Else
            If selectedMode = 1 Then
                Threading.ThreadPool.QueueUserWorkItem(Sub() init_AcceptList())
            Else
                Threading.ThreadPool.QueueUserWorkItem(Sub() init_UserList())
            End If
        End If
    End Sub

End Class
