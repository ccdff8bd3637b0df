Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Ab_Friend
    ''' <summary>
    ''' myID is 0 until the Init work item has parsed "Код", and the click handlers send whatever
    ''' value it holds.
    ''' </summary>
    Dim myID As Integer
    Dim myNick As String
    Public statIDShow As Boolean
    Dim myData As ConcurrentDictionary(Of String, String)

    Public Sub New()

        ' Этот вызов обязателен для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        StatusOnline.Width = getVSize(StatusOnline.Width)
        ' Sizes from the markup are rescaled by getVSize, so the markup values are base sizes, not
        ' final ones.
        UserNick.FontSize = getVSize(UserNick.FontSize)
        Avatar.Height = getVSize(Avatar.Height)
        Group.FontSize = getVSize(Group.FontSize)
        Action1.FontSize = getVSize(Action1.FontSize)
        ' All actions start hidden, and Init shows only those that fit the relationship. If Init
        ' never runs or fails early, the card offers no action.
        Action1.Visibility = Visibility.Hidden
        Action2.Visibility = Visibility.Hidden
        Action3.Visibility = Visibility.Hidden
        Action4.Visibility = Visibility.Hidden
        Action5.Visibility = Visibility.Hidden
        Action6.Visibility = Visibility.Hidden
    End Sub
    ''' <summary>
    ''' Init returns at once and fills the card on a thread-pool thread, so every control change
    ''' goes through Dispatcher.Invoke. The dictionary must hold "Код", and live profiles must also
    ''' hold "Ник" and "Группа". A missing key or a value that CInt or CBool cannot convert throws,
    ''' the catch at the end logs it, and the card keeps whatever was filled in before the failure.
    ''' </summary>
    Sub Init(Data As ConcurrentDictionary(Of String, String))
        myData = Data
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       myID = CInt(myData("Код"))
                                                       ' statIDShow is read when the work item starts, so
                                                       ' it must be set before Init is called. This is the
                                                       ' only place the nick line is assigned rather than
                                                       ' appended to. Without the ID prefix, a second Init
                                                       ' call would append the nick again.
                                                       If statIDShow = True Then
                                                           Dispatcher.Invoke(Sub() UserNick.Text = "[" & myID & "]: ")
                                                       End If
                                                       ' The "Ошибка" key marks a deleted profile. Such a
                                                       ' card gets a red bar, the default avatar and "---"
                                                       ' after the nick, and it offers only remove, decline
                                                       ' or withdraw. The chat button is never shown.
                                                       If myData.ContainsKey("Ошибка") Then
                                                           Dispatcher.Invoke(Sub() UserNick.Text &= "---")
                                                           Dispatcher.Invoke(Sub() StatusOnline.Fill = Brushes.Red)
                                                           Dispatcher.Invoke(Sub() StatusOnline.ToolTip = "Профиль удален")
                                                           Dispatcher.Invoke(Sub() UserInfo.ToolTip = "Профиль удален")
                                                           Dispatcher.Invoke(Sub() UserInfo.Visibility = Visibility.Visible)
                                                           Dispatcher.Invoke(Sub() Avatar.SetImage(New Uri("/TalmeLin;component/Images/Design/NoAvatar.png", UriKind.Relative), 0))
                                                           ' Here "Статус друга" is checked with ContainsKey,
                                                           ' but the live-profile branch further down reads it
                                                           ' directly. Live profiles without a request entry
                                                           ' must carry that key.
                                                           If myData.ContainsKey("Статус друга") AndAlso CBool(myData("Статус друга")) = True Then
                                                               Dispatcher.Invoke(Sub() Action3.Visibility = Visibility.Visible)
                                                           Else
                                                               If myData.ContainsKey("Входящая заявка") Then
                                                                   Dispatcher.Invoke(Sub() Action5.Visibility = Visibility.Visible)
                                                                   Dispatcher.Invoke(Sub() UserInfo.ToolTip = "Профиль удален. Ранее вам поступала заявка в друзья: " & vbNewLine & myData("Входящая заявка"))
                                                               Else
                                                                   If myData.ContainsKey("Исходящая заявка") Then
                                                                       Dispatcher.Invoke(Sub() Action6.Visibility = Visibility.Visible)
                                                                       Dispatcher.Invoke(Sub() UserInfo.ToolTip = "Профиль удален. Ранее вы отправляли заявку в друзья: " & vbNewLine & myData("Исходящая заявка"))
                                                                       ' An "Исходящая заявка" entry must come with
                                                                       ' "Отклонено", because it is read without a
                                                                       ' ContainsKey check. The same holds for the
                                                                       ' live-profile branch.
                                                                       If CBool(myData("Отклонено")) = True Then
                                                                           ' This appends to the tooltip set just above, so it
                                                                           ' must stay after that assignment.
                                                                           Dispatcher.Invoke(Sub() UserInfo.ToolTip = UserInfo.ToolTip.ToString() & vbNewLine & vbNewLine & "[ЗАЯВКА ОТКЛОНЕНА ПОЛЬЗОВАТЕЛЕМ]")
                                                                       End If
                                                                   End If
                                                               End If
                                                           End If
                                                           ' Exit Sub leaves the work item, so a deleted
                                                           ' profile never gets its nick, online state, group
                                                           ' or full name.
                                                           Exit Sub
                                                       Else
                                                           ' The chat button is made visible first, and every
                                                           ' later rule can only hide it. Moving this below the
                                                           ' permission checks would undo them.
                                                           Dispatcher.Invoke(Sub() Action1.Visibility = Visibility.Visible)
                                                       End If

                                                       ' When nobody is signed in, only the guest messaging
                                                       ' flag decides whether chat is offered.
                                                       If UserClient.AutorizationStatus = True Then
                                                           ' On the signed-in user's own card no friend action
                                                           ' is offered, and the chat button stays visible.
                                                           If myID = UserClient.myID Then
                                                           Else
                                                               ' An incoming request outranks an outgoing request
                                                               ' and friend status. It shows accept and decline and
                                                               ' always hides chat, whatever the message flags say.
                                                               If myData.ContainsKey("Входящая заявка") Then
                                                                   Dispatcher.Invoke(Sub() Action4.Visibility = Visibility.Visible)
                                                                   Dispatcher.Invoke(Sub() Action5.Visibility = Visibility.Visible)
                                                                   Dispatcher.Invoke(Sub() UserInfo.ToolTip = "Заявка в друзья:" & vbNewLine & myData("Входящая заявка"))
                                                                   Dispatcher.Invoke(Sub() UserInfo.Visibility = Visibility.Visible)
                                                                   Dispatcher.Invoke(Sub() Action1.Visibility = Visibility.Hidden)
                                                               Else
                                                                   ' An outgoing request shows withdraw, and chat
                                                                   ' follows the guest messaging flag.
                                                                   If myData.ContainsKey("Исходящая заявка") Then
                                                                       Dispatcher.Invoke(Sub() Action6.Visibility = Visibility.Visible)
                                                                       Dispatcher.Invoke(Sub() UserInfo.ToolTip = "Ваша заявка в друзья:" & vbNewLine & myData("Исходящая заявка"))
                                                                       Dispatcher.Invoke(Sub() UserInfo.Visibility = Visibility.Visible)
                                                                       If CBool(myData("Отклонено")) = True Then
                                                                           Dispatcher.Invoke(Sub() UserInfo.ToolTip = UserInfo.ToolTip.ToString() & vbNewLine & vbNewLine & "[ЗАЯВКА ОТКЛОНЕНА ПОЛЬЗОВАТЕЛЕМ]")
                                                                       End If
                                                                       If CBool(myData("Статус сообщения гостей")) = True Then
                                                                       Else
                                                                           Dispatcher.Invoke(Sub() Action1.Visibility = Visibility.Hidden)
                                                                       End If
                                                                   Else
                                                                       If CBool(myData("Статус друга")) = True Then
                                                                           Dispatcher.Invoke(Sub() Action3.Visibility = Visibility.Visible)
                                                                           ' A confirmed friendship allows chat only when both
                                                                           ' "Статус сообщений" and "Статус сообщения друзей"
                                                                           ' are true. An unconfirmed one falls back to the
                                                                           ' guest rule.
                                                                           If CBool(myData("Статус подтверждения")) = True Then
                                                                               If CBool(myData("Статус сообщений")) = True AndAlso CBool(myData("Статус сообщения друзей")) = True Then
                                                                               Else
                                                                                   Dispatcher.Invoke(Sub() Action1.Visibility = Visibility.Hidden)
                                                                               End If
                                                                           Else
                                                                               If CBool(myData("Статус сообщения гостей")) = True Then
                                                                               Else
                                                                                   Dispatcher.Invoke(Sub() Action1.Visibility = Visibility.Hidden)
                                                                               End If
                                                                           End If
                                                                       Else
                                                                           ' A non-friend with no pending request gets the add
                                                                           ' button, and chat follows the guest rule.
                                                                           Dispatcher.Invoke(Sub() Action2.Visibility = Visibility.Visible)
                                                                           If CBool(myData("Статус сообщения гостей")) = True Then
                                                                           Else
                                                                               Dispatcher.Invoke(Sub() Action1.Visibility = Visibility.Hidden)
                                                                           End If
                                                                       End If
                                                                   End If
                                                               End If
                                                           End If
                                                       Else
                                                           If CBool(myData("Статус сообщения гостей")) = True Then
                                                           Else
                                                               Dispatcher.Invoke(Sub() Action1.Visibility = Visibility.Hidden)
                                                           End If
                                                       End If

                                                       ' The nick goes after the optional ID prefix, for
                                                       ' example "[42]: " followed by the nick.
                                                       Dispatcher.Invoke(Sub() UserNick.Text &= myData("Ник"))
                                                       ' The click handlers use myNick. It stays Nothing if
                                                       ' Init failed earlier or the profile is deleted.
                                                       myNick = myData("Ник")

                                                       If myData.ContainsKey("Дата последнего выхода") Then
                                                           ' A value starting with "сей", in any case, means
                                                           ' online. Any other value means offline, and a
                                                           ' missing key means the state is hidden, shown as
                                                           ' gray.
                                                           If myData("Дата последнего выхода").ToLower.StartsWith("сей") Then
                                                               Dispatcher.Invoke(Sub() StatusOnline.Fill = Brushes.LightSeaGreen)
                                                               Dispatcher.Invoke(Sub() StatusOnline.ToolTip = "[онлайн]")
                                                           Else
                                                               Dispatcher.Invoke(Sub() StatusOnline.Fill = Brushes.PaleGoldenrod)
                                                               Dispatcher.Invoke(Sub() StatusOnline.ToolTip = "[оффлайн]")
                                                           End If
                                                       Else
                                                           Dispatcher.Invoke(Sub() StatusOnline.Fill = Brushes.Gray)
                                                           Dispatcher.Invoke(Sub() StatusOnline.ToolTip = "[скрыто]")
                                                       End If

                                                       If myData.ContainsKey("Аватар") Then
                                                           ' "0" and a missing key both give the default
                                                           ' picture. "-1" loads with the fixed name "uAv", and
                                                           ' any other value is passed to LoadImage as the
                                                           ' name.
                                                           If myData("Аватар") = "0" Then
                                                               Dispatcher.Invoke(Sub() Avatar.SetImage(New Uri("/TalmeLin;component/Images/Design/NoAvatar.png", UriKind.Relative), 0))
                                                           Else
                                                               If myData("Аватар") = "-1" Then 'С загрузкой еще
                                                                   Avatar.LoadImage(6, 4, 0, myID, "uAv", 0)
                                                               Else
                                                                   Avatar.LoadImage(6, 4, 0, myID, myData("Аватар"), 0)
                                                               End If
                                                           End If
                                                       Else
                                                           Dispatcher.Invoke(Sub() Avatar.SetImage(New Uri("/TalmeLin;component/Images/Design/NoAvatar.png", UriKind.Relative), 0))
                                                       End If

                                                       Dispatcher.Invoke(Sub() Group.Text = myData("Группа"))
                                                       ' Prefixes are tested in this order. "польз" gives
                                                       ' white, "модер" gives light blue (140,177,255), and
                                                       ' anything else, including an empty group, gives
                                                       ' light red (255,140,140).
                                                       If myData("Группа").ToLower.StartsWith("польз") Then
                                                           Dispatcher.Invoke(Sub() Group.Foreground = New SolidColorBrush(Color.FromRgb(255, 255, 255)))
                                                       Else
                                                           If myData("Группа").ToLower.StartsWith("модер") Then
                                                               Dispatcher.Invoke(Sub() Group.Foreground = New SolidColorBrush(Color.FromRgb(140, 177, 255)))
                                                           Else
                                                               Dispatcher.Invoke(Sub() Group.Foreground = New SolidColorBrush(Color.FromRgb(255, 140, 140)))
                                                           End If
                                                       End If

                                                       Dispatcher.Invoke(Sub() Group.Visibility = Visibility.Visible)
                                                       ' The full name is reset to a single space, and each
                                                       ' non-empty part is appended with a trailing space
                                                       ' in the order surname, first name, patronymic. A
                                                       ' surname "Ivanov" and first name "Ivan" give "
                                                       ' Ivanov Ivan ". With no parts the text stays " ".
                                                       ' Because of the reset, a repeated Init does not
                                                       ' duplicate the name.
                                                       Dispatcher.Invoke(Sub() UserName.Text = " ")
                                                       If myData.ContainsKey("Фамилия") Then
                                                           If Not String.IsNullOrEmpty(myData("Фамилия")) Then
                                                               Dispatcher.Invoke(Sub() UserName.Text &= myData("Фамилия") & " ")
                                                           End If
                                                       End If
                                                       If myData.ContainsKey("Имя") Then
                                                           If Not String.IsNullOrEmpty(myData("Имя")) Then
                                                               Dispatcher.Invoke(Sub() UserName.Text &= myData("Имя") & " ")
                                                           End If
                                                       End If
                                                       If myData.ContainsKey("Отчество") Then
                                                           If Not String.IsNullOrEmpty(myData("Отчество")) Then
                                                               Dispatcher.Invoke(Sub() UserName.Text &= myData("Отчество") & " ")
                                                           End If
                                                       End If
                                                   Catch ex As Exception
                                                       ' Only the message is logged. Controls changed
                                                       ' before the failure keep their new state.
                                                       Console.WriteConsole("Ошибка 170: Не удалось инициализировать элемент пользователя. Причина - " & ex.Message, 1, 0)
                                                   End Try
                                               End Sub)
    End Sub
    Private Sub Ab_Friend_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Separ1.Background = Brushes.DarkSlateBlue
    End Sub
    Private Sub Ab_Friend_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Separ1.Background = Brushes.DarkGray
    End Sub
    Private Sub FriendEl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' A click whose original source carries a Tag is left to that element. Only untagged areas
        ' of the card open the profile.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub
        If myID = UserClient.myID Then
            If GlobalOptionPodrazdelMenu = "Профиль" Then
                GlobalMessageEl.ShowMessage("Вы выбираете.. себя! :) Выйдите в свой профиль для просмотра информации.", "Информация о пользователе", 3, 0, "", 0)
            Else
                GlobalMessageEl.ShowMessage("Вы выбираете.. себя! :) Желаете просмотреть свой профиль?", "Информация о пользователе", 3, 2, "", 0)
                ' lastResult is read right after ShowMessage returns, and 0 means the user
                ' confirmed.
                If GlobalMessageEl.lastResult = 0 Then
                    Call ping_FSBeginLoadOptionPR("Личный кабинет", "Профиль")
                End If
            End If
        Else
            System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("FriendSelect", "Загружаем контент", 250, 235, 255, 240))
                                                       ' The path text is appended to, not replaced, so
                                                       ' each opened profile adds another segment.
                                                       Dispatcher.Invoke(Sub() GlobalMainWindow.OptionTop_Path.Text &= " >> Профиль ID:" & myID)    'Обновляем ПУТЬ
                                                       Dim FriendForm As A_LC_Profile = Nothing
                                                       ' The profile page is a WPF element, so it is
                                                       ' created on the UI thread, while its Init runs on
                                                       ' this pool thread before the page is added.
                                                       Dispatcher.Invoke(Sub()
                                                                             FriendForm = New A_LC_Profile() With {.OverTop = True}
                                                                         End Sub)
                                                       FriendForm.Init(myID)
                                                       Dispatcher.Invoke(Sub() GlobalMainWindow.OptionRazdel_GridContent.Children.Add(FriendForm))          'Отображаем сс

                                                       Console.WriteConsole("Внутренний переход в 'Профиль пользователя с кодом - " & myID & "'", 0, 0)
                                                       statiscticSend_Go("8", GlobalOptionPodrazdel, GlobalOptionPodrazdelMenu, "Профиль " & myID)
                                                       ' The "FriendSelect" message set at the start is
                                                       ' removed only after the page has been added.
                                                       Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("FriendSelect"))
                                                   End Sub)
        End If
    End Sub
    'Ввод
    Private Sub UserInfo_Click(sender As Object, e As RoutedEventArgs) Handles UserInfo.Click
        ' UserInfo is made visible only after its ToolTip is set, in Init and in Action2, so the
        ' tooltip text is present when this button can be clicked.
        Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage(UserInfo.ToolTip.ToString, "Информация о пользователе", 3, 0, "", 0))
    End Sub
    Private Sub Action1_Click(sender As Object, e As RoutedEventArgs) Handles Action1.Click
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   ' The sender must be a Button, so Button_Icons has
                                                   ' to derive from it for this cast. The button stays
                                                   ' disabled until the work item ends, which blocks
                                                   ' double clicks.
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = False)
                                                   Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("DMessages", "Загрузка...", 20, 235, 255, 240))
                                                   Dispatcher.Invoke(Sub()
                                                                         GlobalMainWindow.OptionTop_Path.Text &= " >> Переписка с " & myNick
                                                                         ' The page starts fully transparent, and A_ShowUI
                                                                         ' fades it in.
                                                                         Dim PerepForm As New Ab_MessagesSend() With {.Opacity = 0}
                                                                         PerepForm.Init(myID.ToString, myNick)
                                                                         GlobalMainWindow.OptionRazdel_GridContent.Children.Add(PerepForm)               'Отображаем сс
                                                                         A_ShowUI(PerepForm, 0.5, -1)
                                                                         ' The current time is passed as an OLE Automation
                                                                         ' date.
                                                                         PerepForm.GetMessages(Date.Now.ToOADate, True)
                                                                     End Sub)
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = True)
                                               End Sub)

    End Sub
    Private Sub Action2_Click(sender As Object, e As RoutedEventArgs) Handles Action2.Click
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = False)
                                                   Dim acceptWin As FroendAcceptWi = Nothing
                                                   Dispatcher.Invoke(Sub()
                                                                         ' ShowDialog runs inside Dispatcher.Invoke, which
                                                                         ' blocks this pool thread until the dialog closes.
                                                                         ' That is why acceptWin can be read right after.
                                                                         acceptWin = New FroendAcceptWi() With {.Owner = My.Application.MainWindow}
                                                                         acceptWin.Init(myNick)
                                                                         acceptWin.ShowDialog()
                                                                     End Sub)
                                                   ' If the dialog is cancelled, nothing is sent and
                                                   ' only the button is re-enabled.
                                                   If acceptWin.statusOk = True Then
                                                       ' The cleaned text is what the server receives and
                                                       ' also what the tooltip shows below.
                                                       acceptWin.returnInfo = RemoveSendChars(acceptWin.returnInfo)
                                                       Dim addQuery As New LoadUpdTCP()
                                                       addQuery.DataQuery.TryAdd("Код", myID.ToString)
                                                       addQuery.DataQuery.TryAdd("Заявка", acceptWin.returnInfo)
                                                       If addQuery.SendQuery("SetFriend_Add") = False Then
                                                           Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Заявка не отправлена: " & vbNewLine & addQuery.ErrData, "Добавление друзей", 1, 0, "", 0))
                                                       Else
                                                           Dispatcher.Invoke(Sub() Action2.Visibility = Visibility.Hidden)
                                                           ' A "+" key in the reply means the other user had
                                                           ' already asked, so they are now friends. The card
                                                           ' switches to the remove button and the friend list
                                                           ' is notified.
                                                           If addQuery.InDataHash.ContainsKey("+") Then
                                                               Dispatcher.Invoke(Sub() Action3.Visibility = Visibility.Visible)
                                                               Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Этот человек совсем недавно подал заявку и тоже хотел добавить вас в друзья :)" & vbNewLine & "Заявка не потребовалась!", "Добавление друзей", 3, 0, "", 0))
                                                               Call ping_FSOptionFriendAdd(Me)
                                                           Else
                                                               ' Otherwise the card switches to the same
                                                               ' outgoing-request state that Init builds: withdraw
                                                               ' button and request tooltip.
                                                               Dispatcher.Invoke(Sub() Action6.Visibility = Visibility.Visible)
                                                               Dispatcher.Invoke(Sub() UserInfo.ToolTip = "Ваша заявка в друзья:" & vbNewLine & acceptWin.returnInfo)
                                                               Dispatcher.Invoke(Sub() UserInfo.Visibility = Visibility.Visible)
                                                           End If
                                                       End If
                                                   End If
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = True)
                                               End Sub)
    End Sub
    Private Sub Action3_Click(sender As Object, e As RoutedEventArgs) Handles Action3.Click
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = False)
                                                   ' If the nick is empty, for example after a failed
                                                   ' Init, the prompt falls back to the numeric ID.
                                                   If String.IsNullOrEmpty(myNick) Then
                                                       Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Вы действительно желаете удалить из друзей пользователя с кодом - " & myID & "?", "Удаление друзей", 2, 2, "", 0))
                                                   Else
                                                       Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Вы действительно желаете удалить из друзей " & myNick & "?", "Удаление друзей", 2, 2, "", 0))
                                                   End If
                                                   If GlobalMessageEl.lastResult = 0 Then
                                                       Dim frLoad As New LoadUpdTCP()
                                                       frLoad.DataQuery.TryAdd("Код", myID.ToString)
                                                       If frLoad.SendQuery("SetFriend_Delete") = False Then
                                                           Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Удаление не удалось: " & vbNewLine & frLoad.ErrData, "Удаление друзей", 1, 0, "", 0))
                                                       Else
                                                           ' The card must be a direct child of a WrapPanel, or
                                                           ' this cast throws. After a successful delete the
                                                           ' card removes itself.
                                                           Dispatcher.Invoke(Sub() CType(Me.Parent, WrapPanel).Children.Remove(Me))
                                                           Call ping_FSOptionFriendDelete(Me)
                                                       End If
                                                   End If
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = True)
                                               End Sub)
    End Sub
    Private Sub Action4_Click(sender As Object, e As RoutedEventArgs) Handles Action4.Click
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = False)
                                                   Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Принять заявку в друзья от пользователя " & myNick & "?", "Заявка в друзья", 2, 2, "", 0))
                                                   If GlobalMessageEl.lastResult = 0 Then
                                                       Dim frLoad As New LoadUpdTCP()
                                                       frLoad.DataQuery.TryAdd("Код", myID.ToString)
                                                       If frLoad.SendQuery("SetFriend_Accept") = False Then
                                                           Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Не удалось принять заявку: " & vbNewLine & frLoad.ErrData, "Добавление друзей", 1, 0, "", 0))
                                                       Else
                                                           ' After acceptance the card leaves its list, and the
                                                           ' same card is passed on for the friend-added
                                                           ' update.
                                                           Dispatcher.Invoke(Sub() CType(Me.Parent, WrapPanel).Children.Remove(Me))
                                                           Call ping_FSOptionFriendAdd(Me)
                                                       End If
                                                   End If
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = True)
                                               End Sub)
    End Sub
    Private Sub Action5_Click(sender As Object, e As RoutedEventArgs) Handles Action5.Click
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = False)
                                                   Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Отклонить заявку в друзья от пользователя " & myNick & "?", "Заявка в друзья", 2, 2, "", 0))
                                                   If GlobalMessageEl.lastResult = 0 Then
                                                       Dim frLoad As New LoadUpdTCP()
                                                       frLoad.DataQuery.TryAdd("Код", myID.ToString)
                                                       If frLoad.SendQuery("SetFriend_Decline") = False Then
                                                           Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Отклонить заявку не удалось: " & vbNewLine & frLoad.ErrData, "Заявки друзей", 1, 0, "", 0))
                                                       Else
                                                           ' A declined card is removed without any further
                                                           ' notification.
                                                           Dispatcher.Invoke(Sub() CType(Me.Parent, WrapPanel).Children.Remove(Me))
                                                       End If
                                                   End If
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = True)
                                               End Sub)
    End Sub
    Private Sub Action6_Click(sender As Object, e As RoutedEventArgs) Handles Action6.Click
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = False)
                                                   Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Желаете отозвать вашу заявку в друзья пользователя " & myNick & "?", "Заявка в друзья", 2, 2, "", 0))
                                                   If GlobalMessageEl.lastResult = 0 Then
                                                       Dim frLoad As New LoadUpdTCP()
                                                       frLoad.DataQuery.TryAdd("Код", myID.ToString)
                                                       If frLoad.SendQuery("SetFriend_ReAccept") = False Then
                                                           Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Не удалось отозвать заявку: " & vbNewLine & frLoad.ErrData, "Заявка в друзья", 1, 0, "", 0))
                                                       Else
                                                           ' A withdrawn request removes the card. The server
                                                           ' command for withdrawal is "SetFriend_ReAccept".
                                                           Dispatcher.Invoke(Sub() CType(Me.Parent, WrapPanel).Children.Remove(Me))
                                                       End If
                                                   End If
                                                   Dispatcher.Invoke(Sub() CType(sender, Button).IsEnabled = True)
                                               End Sub)
    End Sub
End Class
