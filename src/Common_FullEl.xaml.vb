' Shows one material in full and also serves as its editor. Init fills the panels, action buttons
' and link lists from the MaterialDirector's Data dictionary on a pool thread. SetEditor switches
' the editable parts on and off, and the Save button validates the fields, asks for confirmation,
' checks the name on the server and sends the metadata before saving the logo and screen images.
' Background work touches controls only through Dispatcher.Invoke, and the director's WorkStatus
' flag stops a save, update, edit or delete from starting while it is set. The constructor
' subscribes to shared section, menu and connection events, and the "exit" action unsubscribes
' them, detaches the control and clears the director's references to it.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Common_FullEl
    Inherits UserControl
    ''' <summary>
    ''' Raised once a new material's metadata and images have been saved. It is raised from the pool
    ''' thread that runs the save, so handlers do not run on the UI thread.
    ''' </summary>
    Public Event AddMaterialComplete()
    ''' <summary>
    ''' Set only by Init. Every button handler, event handler and SetEditor reads it, so Init must
    ''' run before any of them can fire.
    ''' </summary>
    Private MDClass As MaterialDirector
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' The three font sizes from the markup are passed through getVSize once, before any
        ' content is loaded.
        Me.tb20.FontSize = getVSize(Me.tb20.FontSize)
        Me.Tags.FontSize = getVSize(Me.Tags.FontSize)
        Me.SaveButton.FontSize = getVSize(Me.SaveButton.FontSize)
        ' These five subscriptions to shared events are removed only in the "exit" branch of
        ' APanel_OnAction. Until then, the shared events keep calling this instance.
        AddHandler ModFS.RazdelChecked, AddressOf OnRazdelChecked
        AddHandler ModFS.PodrazdelChecked, AddressOf OnPodrazdelChecked
        AddHandler GlobalMenuPanelEl.MenuChanged, AddressOf OnMenuChanged
        AddHandler UserClient.ConnectToServer, AddressOf OnConnectToServer
        AddHandler UserClient.Disposed, AddressOf OnDispose
    End Sub

    ''' <summary>
    ''' Returns at once. All of the configuration runs on a pool thread, so the control may show its
    ''' markup defaults for a moment. isNew selects the layout for a material that is not yet on the
    ''' server.
    ''' </summary>
    Public Sub Init(MDC As MaterialDirector, Optional ByVal isNew As Boolean = False)
        MDClass = MDC
        ThreadPool.QueueUserWorkItem(Sub()
                                         ' Razdel 1 to 4 is used directly as ColorLink. Higher
                                         ' values wrap with Mod 4, so 5 gives 1, 6 gives 2, 7
                                         ' gives 3 and 8 gives 0.
                                         Select Case MDClass.Razdel
                                             Case 1 To 4
                                                 Dispatcher.Invoke(Sub() Me.MainLinks.ColorLink = MDClass.Razdel)
                                             Case Else
                                                 Dispatcher.Invoke(Sub() Me.MainLinks.ColorLink = MDClass.Razdel Mod 4)
                                         End Select
                                         ' The separator colour is paired with Razdel N and N+4,
                                         ' for example 1 and 5. Any other Razdel leaves the
                                         ' separator background as it is.
                                         Select Case MDClass.Razdel
                                             Case 1, 5
                                                 Dispatcher.Invoke(Sub() Me.LinkSeparator.Background = New SolidColorBrush(Color.FromRgb(238, 144, 144)))
                                             Case 2, 6
                                                 Dispatcher.Invoke(Sub() Me.LinkSeparator.Background = Brushes.LightGreen)
                                             Case 3, 7
                                                 Dispatcher.Invoke(Sub() Me.LinkSeparator.Background = Brushes.LightGreen)
                                             Case 4, 8
                                                 Dispatcher.Invoke(Sub() Me.LinkSeparator.Background = Brushes.LightBlue)
                                         End Select

                                         ' An existing material gets the Exit, Favorite and Update
                                         ' actions for everyone. The extra actions depend on
                                         ' whether the user added the material or has a privilege
                                         ' level of at least 30.
                                         If Not isNew Then
                                             Dispatcher.Invoke(Sub() ActionPanel.initActions({"Exit", "Favorite", "Update"}, True))
                                             ' Because this is Or and not OrElse, the CInt
                                             ' conversion of "Код добавившего" always runs, even
                                             ' for privileged users.
                                             If CInt(MDClass.Data("Код добавившего")) = UserClient.myID Or UserClient.myPrivilegies >= 30 Then
                                                 Dispatcher.Invoke(Sub() ActionPanel.initActions({"Edit", "Delete", "Panel"}, False))

                                                 ' Loyalty needs a privilege level strictly above 30,
                                                 ' not just 30, and is never offered when "Код
                                                 ' добавившего" is 1.
                                                 If UserClient.myPrivilegies > 30 AndAlso Not CInt(MDClass.Data("Код добавившего")) = 1 Then Dispatcher.Invoke(Sub() ActionPanel.initActions({"Loyalty"}, False))

                                                 If UserClient.myPrivilegies >= 30 Then
                                                     ' The in_modinfoshow parameter only decides whether
                                                     ' the moderator note starts visible. Its text is
                                                     ' loaded either way, so turning on the editor can
                                                     ' show it later.
                                                     If Parameters("in_modinfoshow").Value = 1 Then
                                                         Dispatcher.Invoke(Sub() Me.ModerInfo.Visibility = Visibility.Visible)
                                                         Dispatcher.Invoke(Sub() Me.ModerInfo.Init(MDClass.Data("Модераторам"), True))
                                                     Else
                                                         Dispatcher.Invoke(Sub() Me.ModerInfo.Init(MDClass.Data("Модераторам"), False))
                                                     End If
                                                     ' A moderator saving someone else's material sees
                                                     ' their own group name on the button, which marks
                                                     ' the save as made on that group's behalf.
                                                     If Not CInt(MDClass.Data("Код добавившего")) = UserClient.myID Then
                                                         Dispatcher.Invoke(Sub() Me.SaveButton.Content = "Сохранить изменения как " + UserClient.myGroup)
                                                     Else
                                                         Dispatcher.Invoke(Sub() Me.SaveButton.Content = "Сохранить изменения")
                                                     End If
                                                 Else ' нормальный юзверь
                                                     Dispatcher.Invoke(Sub() Me.SaveButton.Content = "Сохранить изменения")
                                                 End If


                                                 ' The "Добавившему" panel is always initialised for
                                                 ' owners and moderators, but it is only shown when
                                                 ' that text is not empty.
                                                 Dispatcher.Invoke(Sub() Me.UserInfo.Init(MDClass.Data("Добавившему"), False))
                                                 If Not String.IsNullOrEmpty(MDClass.Data("Добавившему")) Then Dispatcher.Invoke(Sub() Me.UserInfo.Visibility = Visibility.Visible)
                                             End If
                                             ' This call runs on the pool thread, unlike the
                                             ' surrounding control updates.
                                             ActionPanel.ButtonFavorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Избранное"))
                                             Dispatcher.Invoke(Sub() Me.EditPanelParams.Init(MDClass.Data("Приоритет проверки"), MDClass.Data("Приватный"), True))
                                             If Parameters("in_tagshow").Value = 1 Then Dispatcher.Invoke(Sub() Me.TagsPanel.Visibility = Visibility.Visible)
                                             ' Tags get the current tag text plus the names of the
                                             ' Razdel and the Podrazdel, both taken from
                                             ' getNameRorPR (0 selects the Razdel's own name).
                                             Dispatcher.Invoke(Sub() Me.Tags.Init(MDClass.Data("Теги"), MDClass.Razdel, {getNameRorPR(MDClass.Razdel, 0), getNameRorPR(MDClass.Razdel, MDClass.Podrazdel)}))

                                             ' The condition reduces to Not (Razdel = 2 And
                                             ' Podrazdel = 3). Both link lists are loaded for
                                             ' every other pair, and they are loaded directly from
                                             ' the pool thread.
                                             If MDClass.Razdel <> 2 OrElse (MDClass.Razdel = 2 AndAlso Not MDClass.Podrazdel = 3) Then
                                                 MainLinks.LoadLinks(MDClass)
                                                 DopLinks.LoadLinks(MDClass)
                                             End If
                                         Else
                                             ' The new-material layout runs as a single dispatcher
                                             ' call. ScrollContent.Content is cleared before
                                             ' GeneralStack is added to General because a WPF
                                             ' element can have only one parent, so the order
                                             ' matters if GeneralStack was that content. The
                                             ' action bar and forum are hidden, and the moderator
                                             ' note and tags start empty and visible.
                                             Dispatcher.Invoke(Sub()
                                                                   Me.ScrollContent.Content = Nothing
                                                                   Me.General.Children.Add(Me.GeneralStack)
                                                                   Me.ActionPanel.Visibility = Visibility.Collapsed
                                                                   Me.ScrollContent.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
                                                                   Me.Forum.Visibility = Visibility.Collapsed
                                                                   Me.ModerInfo.Visibility = Visibility.Visible
                                                                   Me.ModerInfo.Init("", True)
                                                                   Me.TagsPanel.Visibility = Visibility.Visible
                                                                   Me.Tags.Init("", MDClass.Razdel, {getNameRorPR(MDClass.Razdel, 0), getNameRorPR(MDClass.Razdel, MDClass.Podrazdel)})
                                                               End Sub)
                                         End If
                                     End Sub)
    End Sub

    ''' <summary>
    ''' The Edit button is highlighted with a dark background and an amber border while editing, and
    ''' reset to plain black when editing ends. Turning editing off hides the note and tag panels
    ''' only when their show parameters are 0.
    ''' </summary>
    Public Sub SetEditor(ByVal StatusEditor As Boolean)
        If StatusEditor Then
            Console.WriteConsole("Запуск редактора материала", 0, 0)
            Me.ActionPanel("Edit").Background = New SolidColorBrush(Color.FromRgb(31, 28, 23))
            Me.ActionPanel("Edit").BackgroundEnter = New SolidColorBrush(Color.FromRgb(31, 28, 23))
            Me.ActionPanel("Edit").BackgroundPressed = New SolidColorBrush(Color.FromRgb(31, 28, 23))
            Me.ActionPanel("Edit").BorderBrush = New SolidColorBrush(Color.FromRgb(255, 207, 74))
            Me.ActionPanel("Edit").BorderEnter = New SolidColorBrush(Color.FromRgb(255, 207, 74))
            Me.ActionPanel("Edit").BorderPressed = New SolidColorBrush(Color.FromRgb(255, 207, 74))


            Me.SaveButton.Visibility = Visibility.Visible
            Me.EditPanelParams.Visibility = Visibility.Visible
            Me.TagsPanel.Visibility = Visibility.Visible
            Me.ModerInfo.Visibility = Visibility.Visible
            ' The user note is shown in the editor only to moderators (privilege 30 or more) and
            ' only for a material that already exists.
            If UserClient.myPrivilegies >= 30 Then
                If Not MDClass.StatusNew Then Me.UserInfo.Visibility = Visibility.Visible
            End If
        Else
            Console.WriteConsole("Отключение редактора", 0, 0)
            Me.ActionPanel("Edit").Background = Brushes.Black
            Me.ActionPanel("Edit").BackgroundEnter = Brushes.Black
            Me.ActionPanel("Edit").BackgroundPressed = Brushes.Black
            Me.ActionPanel("Edit").BorderBrush = Brushes.Black
            Me.ActionPanel("Edit").BorderEnter = Brushes.Black
            Me.ActionPanel("Edit").BorderPressed = Brushes.Black

            Me.SaveButton.Visibility = Visibility.Collapsed
            Me.EditPanelParams.Visibility = Visibility.Collapsed
            If Parameters("in_modinfoshow").Value = 0 Then Me.ModerInfo.Visibility = Visibility.Collapsed
            ' On leaving the editor, the user note stays visible only if it has text and the
            ' viewer is either its owner or has privilege 30 or more. For example, an owner with
            ' privilege 10 keeps it, and a stranger with privilege 10 loses it.
            If String.IsNullOrEmpty(MDClass.Data("Добавившему")) OrElse (Not CInt(MDClass.Data("Код добавившего")) = UserClient.myID And UserClient.myPrivilegies < 30) Then
                Me.UserInfo.Visibility = Visibility.Collapsed
            End If
            If Parameters("in_tagshow").Value = 0 Then Me.TagsPanel.Visibility = Visibility.Collapsed
        End If
        ' The Editor flag of each sub-panel follows StatusEditor in both branches, so those panels
        ' switch between editable and read-only together.
        Me.ModerInfo.Editor = StatusEditor
        Me.UserInfo.Editor = StatusEditor
        Me.Tags.Editor = StatusEditor

    End Sub

    ''' <summary>
    ''' Save runs in this order: authorization, ownership, field check through CheckData,
    ''' confirmation, moderation flag, name checks, metadata upload, logo images, screen images, and
    ''' finally a refresh or the new-material completion. Every early exit re-enables the button and
    ''' clears WorkStatus so the user can try again.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        ' WorkStatus works as a re-entry guard. A second click while a save, update, edit or
        ' delete is in progress is ignored, and the button is also disabled until the work ends.
        If MDClass.WorkStatus Then Exit Sub
        MDClass.WorkStatus = True
        SaveButton.IsEnabled = False
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             Dim fLoadUpd As New LoadUpdTCP
                                             If Not UserClient.AutorizationStatus Then
                                                 Console.WriteConsole("Ошибка 125: Не удалось сохранить изменения в редакторе """ &
                                                             getNameRorPR(MDClass.Razdel, 0) & " - " & getNameRorPR(MDClass.Razdel, MDClass.Podrazdel) & """. Причина - необходима авторизация!", 1, 0)
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Невозможно сохранить изменения. Необходима авторизация!" & vbCrLf & "Зайдите под своей учетной записью и повторите попытку", "Ошибка FS Visio", 1, 0, "", 0))
                                                 Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)
                                                 Dispatcher.Invoke(Sub() Me.SaveButton.Content = "Необходима авторизация!")
                                                 MDClass.WorkStatus = False
                                                 Exit Sub
                                             End If
                                             ' Only the user who added the material or a user with
                                             ' privilege 30 or more may save. The button label
                                             ' then explains why the save was refused.
                                             If CInt(MDClass.Data("Код добавившего")) <> UserClient.myID AndAlso UserClient.myPrivilegies < 30 Then
                                                 Console.WriteConsole("Ошибка 126: Не удалось сохранить изменения в редакторе """ &
                     getNameRorPR(MDClass.Razdel, 0) & " - " & getNameRorPR(MDClass.Razdel, MDClass.Podrazdel) & """. Причина - недостаточно прав!", 1, 0)
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Невозможно сохранить изменения. " & vbCrLf & "Вы не можете сохранять изменения в материале другого пользователя!", "Ошибка FS Visio", 1, 0, "", 0))
                                                 Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)
                                                 Dispatcher.Invoke(Sub() Me.SaveButton.Content = "Чужой материал!")
                                                 MDClass.WorkStatus = False
                                                 Exit Sub
                                             End If

                                             Dim outDic As Concurrent.ConcurrentDictionary(Of String, String) = Nothing
                                             Dim NameLog As String = ""
                                             ' Calls CheckData by name on the director's FullEl.
                                             ' The returned dictionary holds the edited field
                                             ' values, and Nothing means the check failed. In that
                                             ' case the save stops here without a message from
                                             ' this method.
                                             outDic = MaterialDirector.InvokeMethodForFunction(MDClass.FullEl, "CheckData", Nothing)
                                             If outDic Is Nothing Then
                                                 Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)
                                                 MDClass.WorkStatus = False
                                                 Exit Sub
                                             End If
                                             If MDClass.StatusNew Then
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Сохранить изменения и добавить материал?", "Редактор материала", 2, 2, "", 0))
                                             Else
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Сохранить изменения в материале?", "Редактор материала", 2, 2, "", 0))
                                             End If
                                             ' The code reads lastResult right after the Invoke
                                             ' returns. 0 is treated as yes and 1 as cancel, which
                                             ' also matches the moderation question below.
                                             If ModFS.GlobalMessageEl.lastResult = 1 Then
                                                 Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)
                                                 MDClass.WorkStatus = False
                                                 Exit Sub
                                             End If

                                             Dim AutoStatus As Boolean? = False

                                             ' Private materials and users below privilege 30 are
                                             ' always sent with "Проверено" = 0. Moderators get 1
                                             ' automatically when in_modautoset is not 0.
                                             ' Otherwise they are asked, and answering 0 gives 1.
                                             If EditPanelParams.Privacy OrElse UserClient.myPrivilegies < 30 Then
                                                 fLoadUpd.DataQuery.TryAdd("Проверено", "0")
                                             Else
                                                 If ModFS.Parameters("in_modautoset").Value = 0 Then
                                                     Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Сохранить с проверкой модератора?", "Редактор материала", 2, 2, "", 0))
                                                     If ModFS.GlobalMessageEl.lastResult = 0 Then
                                                         fLoadUpd.DataQuery.TryAdd("Проверено", "1")
                                                     Else
                                                         fLoadUpd.DataQuery.TryAdd("Проверено", "0")
                                                     End If
                                                 Else
                                                     fLoadUpd.DataQuery.TryAdd("Проверено", "1")
                                                 End If

                                             End If

                                             Dim MaterialName As String = ""
                                             Dim MaterialOName As String = ""

                                             ' The status line uses the key "ElSave". Later
                                             ' success and error messages reuse this key, so they
                                             ' refer to the same entry.
                                             Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Начало сохранения данных...", 250, 235, 255, 240))

                                             ' The name check only runs when CheckData returned a
                                             ' "Название" key. Either the name or the original
                                             ' name is enough, and only both being empty blocks
                                             ' the save. An absent key leaves the name as "".
                                             If outDic.ContainsKey("Название") Then
                                                 MaterialName = outDic("Название")

                                                 If outDic.ContainsKey("Оригинальное название") Then MaterialOName = outDic("Оригинальное название")
                                                 If (String.IsNullOrEmpty(MaterialName) And String.IsNullOrEmpty(MaterialOName)) Then
                                                     Dispatcher.Invoke(Sub() MDClass.NameExistBlock.Visibility = Visibility.Visible)
                                                     Dispatcher.Invoke(Sub() MDClass.NameExistBlock.ToolTip = "Укажите имя материала!")
                                                     Dispatcher.Invoke(Sub()
                                                                           SaveButton.Content = "Сохранить повторно"
                                                                           ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Ошибка сохранения!", 3, 255, 180, 180)
                                                                           ModFS.GlobalDownMessageEl.RemoveMessage("ElSave")
                                                                           ModFS.GlobalMessageEl.ShowMessage("Не указано имя материала. Сохранение невозможно.", "Редактор материала", 2, 0, "", 0)
                                                                       End Sub)
                                                     Console.WriteConsole("Не указано имя материала. Сохранение невозможно.", 0, 0)
                                                     Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)
                                                     MDClass.WorkStatus = False
                                                     Exit Sub
                                                 End If
                                             End If
                                             ' The "Проверка имени" value is converted from String
                                             ' to Boolean. A missing key or a value that is not a
                                             ' Boolean throws, and the Catch below handles it.
                                             If outDic("Проверка имени") Then
                                                 ' The server lookup returns 0 when the name is free
                                                 ' and 1 when a material with that name exists. Any
                                                 ' other value is treated as a server error, and all
                                                 ' three outcomes update NameExistBlock.
                                                 Select Case ModUserClient.getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, MaterialName, MaterialOName)
                                                     Case 0
                                                         Dispatcher.Invoke(Sub() MDClass.NameExistBlock.Visibility = Visibility.Collapsed)
                                                     Case 1
                                                         Dispatcher.Invoke(Sub() MDClass.NameExistBlock.Visibility = Visibility.Visible)
                                                         Dispatcher.Invoke(Sub() MDClass.NameExistBlock.ToolTip = "Материал с таким названием уже существует!")
                                                         Dispatcher.Invoke(Sub()
                                                                               SaveButton.Content = "Сохранить повторно"
                                                                               ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Ошибка сохранения!", 3, 255, 180, 180)
                                                                               ModFS.GlobalDownMessageEl.RemoveMessage("ElSave")

                                                                               ModFS.GlobalMessageEl.ShowMessage("Материал с таким названием уже существует. Вы можете добавить свою ссылку, найдя его в поиске", "Редактор материала", 2, 0, "", 0)
                                                                           End Sub)
                                                         Console.WriteConsole("Материал с таким именем существует на сервере. Сохранение невозможно.", 0, 0)
                                                         Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)
                                                         MDClass.WorkStatus = False
                                                         Exit Sub
                                                     Case Else
                                                         Dispatcher.Invoke(Sub() MDClass.NameExistBlock.Visibility = Visibility.Visible)
                                                         Dispatcher.Invoke(Sub() MDClass.NameExistBlock.ToolTip = "Ошибка сверки имени материала на сервере")
                                                         Dispatcher.Invoke(Sub()
                                                                               SaveButton.Content = "Сохранить повторно"
                                                                               ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Ошибка сохранения!", 3, 255, 180, 180)
                                                                               ModFS.GlobalDownMessageEl.RemoveMessage("ElSave")

                                                                               ModFS.GlobalMessageEl.ShowMessage("Сервер прислал ошибку при сверке имен материалов:" & vbCrLf & fLoadUpd.ErrData, "Ошибка FS Visio", 1, 0, "", 0)
                                                                           End Sub)
                                                         ModFS.Console.WriteConsole("Ошибка сверки имени материала на сервере: " & fLoadUpd.ErrData, 1, 0)
                                                         Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)
                                                         MDClass.WorkStatus = False
                                                         Exit Sub
                                                 End Select
                                             Else
                                                 ' When no name check is requested, an earlier
                                                 ' warning from NameExistBlock is hidden.
                                                 Dispatcher.Invoke(Sub() MDClass.NameExistBlock.Visibility = Visibility.Collapsed)
                                             End If


                                             Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("SaveMeta", "Сохраняем метаданные...", 250, 235, 255, 240))
                                             If MDClass.StatusNew Then
                                                 Console.WriteConsole("Сохранение изменений нового материала по пути """ & getNameRorPR(MDClass.Razdel, 0) & " - " & getNameRorPR(MDClass.Razdel, MDClass.Podrazdel) & """", 0, 0)
                                             Else
                                                 Console.WriteConsole("Сохранение изменений материала №" & MDClass.MaterialID & " по пути """ & getNameRorPR(MDClass.Razdel, 0) & " - " & getNameRorPR(MDClass.Razdel, MDClass.Podrazdel) & """", 0, 0)
                                             End If

                                             ' The flag is removed so it is not copied into the
                                             ' server query with the other field values.
                                             outDic.TryRemove("Проверка имени", Nothing)

                                             ' The fixed keys are added before the field values
                                             ' from CheckData. For a new material, MaterialID is
                                             ' sent as whatever the director currently holds.
                                             fLoadUpd.DataQuery.TryAdd("Раздел", Me.MDClass.Razdel.ToString)
                                             fLoadUpd.DataQuery.TryAdd("Подраздел", Me.MDClass.Podrazdel.ToString)
                                             fLoadUpd.DataQuery.TryAdd("Код материала", Me.MDClass.MaterialID.ToString)
                                             ' "Добавившему" is sent only for existing materials,
                                             ' because a new one has no stored note yet.
                                             If Not MDClass.StatusNew Then fLoadUpd.DataQuery.TryAdd("Добавившему", Me.MDClass.Data("Добавившему"))

                                             fLoadUpd.DataQuery.TryAdd("Приватный", Me.EditPanelParams.Privacy.ToString)
                                             fLoadUpd.DataQuery.TryAdd("Приоритет проверки", Me.EditPanelParams.Priority.ToString)


                                             ' Tags.Text and ModerInfo.Text are read through the
                                             ' dispatcher because WPF controls may only be
                                             ' accessed on their owning thread.
                                             Dispatcher.Invoke(Sub() fLoadUpd.DataQuery.TryAdd("Теги", Me.Tags.Text))
                                             For Each thke In outDic
                                                 fLoadUpd.DataQuery.TryAdd(thke.Key, thke.Value)
                                             Next
                                             Dispatcher.Invoke(Sub() fLoadUpd.DataQuery.TryAdd("Модераторам", Me.ModerInfo.Text))
                                             If fLoadUpd.SendQuery("SetUPD") Then
                                                 ' The server's "Код" becomes the material ID for a
                                                 ' new material, except for Razdel 2 / Podrazdel 3.
                                                 ' The name and privacy values are stored in Data,
                                                 ' and the link panels and both image elements are
                                                 ' given the new ID, so the image saves below go to
                                                 ' the right material.
                                                 If MDClass.StatusNew AndAlso Not (MDClass.Razdel = 2 And MDClass.Podrazdel = 3) Then
                                                     MDClass.MaterialID = CInt(fLoadUpd.InDataHash("Код"))

                                                     MDClass.Data.TryAdd("Название", outDic("Название"))
                                                     MDClass.Data.TryAdd("Приватный", Me.EditPanelParams.Privacy.ToString)

                                                     MainLinks.InitEmpty(MDClass)
                                                     DopLinks.InitEmpty(MDClass)

                                                     MDClass.LogoEl.MaterialID = MDClass.MaterialID
                                                     MDClass.ScreensEl.MaterialID = MDClass.MaterialID


                                                 End If
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("SaveMeta"))
                                             Else
                                                 Dispatcher.Invoke(Sub()
                                                                       SaveButton.Content = "Сохранить повторно"
                                                                       ModFS.GlobalDownMessageEl.SetMessage("SaveMeta", "Ошибка сохранения!", 3, 255, 180, 180)
                                                                       ModFS.GlobalDownMessageEl.RemoveMessage("SaveMeta")
                                                                       ModFS.GlobalMessageEl.ShowMessage("При сохранении метаданных материала сервер прислал ошибку:" & vbCrLf & fLoadUpd.ErrData, "Ошибка FS Visio", 1, 0, "", 0)
                                                                   End Sub)
                                                 ModFS.Console.WriteConsole("Ошибка сохранения метаданных материала: " & fLoadUpd.ErrData, 1, 0)
                                                 Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)
                                                 MDClass.WorkStatus = False
                                                 Exit Sub
                                             End If
                                             ' Images are saved only after the metadata succeeds.
                                             ' If an image save fails, the metadata stays on the
                                             ' server and the button is relabelled so the user can
                                             ' retry.
                                             If MDClass.LogoEl IsNot Nothing Then
                                                 If Not MDClass.LogoEl.SaveImages() Then
                                                     Dispatcher.Invoke(Sub()
                                                                           Me.SaveButton.IsEnabled = True
                                                                           Me.SaveButton.Content = "Сохранить повторно"
                                                                       End Sub)
                                                     MDClass.WorkStatus = False
                                                     Exit Sub
                                                 End If
                                             End If
                                             If MDClass.ScreensEl IsNot Nothing Then
                                                 If Not MDClass.ScreensEl.SaveImages() Then
                                                     Dispatcher.Invoke(Sub()
                                                                           Me.SaveButton.IsEnabled = True
                                                                           Me.SaveButton.Content = "Сохранить повторно"
                                                                       End Sub)
                                                     MDClass.WorkStatus = False
                                                     Exit Sub
                                                 End If
                                             End If

                                             ' For a new material, the button becomes a continue
                                             ' button. The message tells the user they can add
                                             ' links unless both link panels have no MDClass set.
                                             ' AddMaterialComplete is then raised and the method
                                             ' returns without the refresh below.
                                             If MDClass.StatusNew Then
                                                 Dispatcher.Invoke(Sub()
                                                                       ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Материал добавлен!", 2, 235, 255, 240)
                                                                       If MainLinks.MDClass Is Nothing And DopLinks.MDClass Is Nothing Then
                                                                           Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Материал добавлен!", "Редактор материала", 3, 0, "", 0))
                                                                       Else
                                                                           Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Материал добавлен!" & vbCrLf & "Темерь можно добавить ссылки к материалу." & vbCrLf &
                                                                                                                                 "После добавления нажмите на кнопку ""Продолжить"" внизу :)", "Редактор материала", 3, 0, "", 0))
                                                                       End If
                                                                       Dispatcher.Invoke(Sub() Me.SaveButton.Content = ">> Продолжить >>")
                                                                       Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)
                                                                   End Sub)

                                                 RaiseEvent AddMaterialComplete()
                                                 Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Изменения сохранены!", 2, 235, 255, 240))
                                                 Exit Sub
                                             End If

                                             Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Изменения сохранены!", 2, 235, 255, 240))
                                             ' Menu counters are reloaded only when
                                             ' GlobalOptionRazdelStatusShow is off.
                                             If Not GlobalOptionRazdelStatusShow Then ModFS.GlobalMenuPanelEl.MenuCount_Load(MDClass.Razdel, MDClass.Podrazdel)
                                             ' WorkStatus is cleared before the refresh is
                                             ' requested with GetMetaAndUpdate(False), and the
                                             ' button is enabled only after that call returns.
                                             MDClass.WorkStatus = False


                                             MDClass.GetMetaAndUpdate(False)

                                             Dispatcher.Invoke(Sub() Me.SaveButton.IsEnabled = True)

                                         Catch ex As Exception
                                             Console.WriteConsole("Ошибка 127: Не удалось сохранить изменения в редакторе """ &
                                                             getNameRorPR(MDClass.Razdel, 0) & " - " & getNameRorPR(MDClass.Razdel, MDClass.Podrazdel) & """. Причина - " & ex.Message, 1, 0)
                                             Dispatcher.Invoke(Sub()
                                                                   Me.SaveButton.IsEnabled = True
                                                                   ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Ошибка сохранения!", 3, 255, 180, 180)
                                                                   ModFS.GlobalMessageEl.ShowMessage("Ошибка 127: Не удалось сохранить изменения. Проверьте данные и попробуйте еще раз.", "Ошибка FS Visio", 1, 0, "", 0)
                                                               End Sub)
                                             MDClass.WorkStatus = False
                                         End Try
                                     End Sub)

    End Sub

    ''' <summary>
    ''' The mouse back side button (XButton1) anywhere on the control acts like the Exit action.
    ''' </summary>
    Private Sub DopNavigation(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        Select Case e.ChangedButton
            Case MouseButton.XButton1 'Назад
                APanel_OnAction("exit")
        End Select
    End Sub

    ''' <summary>
    ''' Action names are compared in lower case, so "Exit" from the panel and "exit" from internal
    ''' callers reach the same branch. "close" does nothing.
    ''' </summary>
    Public Sub APanel_OnAction(Name As String) Handles ActionPanel.ButtonClick
        Select Case Name.ToLower
            Case "exit"
                ' Exit is ignored while MaterialID is 0, so an unsaved new material is not torn
                ' down by a click or by the section and menu events that route here. Otherwise the
                ' global path is reset, all five shared subscriptions are removed, and the control
                ' detaches itself from a StackPanel or Grid parent. Other parent types keep it.
                ' The director's references and editor state are then cleared.
                If Not MDClass.MaterialID = 0 Then
                    GlobalRPM.MaterialID = 0
                    GlobalRPM.MaterialName = ""
                    GlobalRPM.UpdatePath()
                    RemoveHandler UserClient.ConnectToServer, AddressOf OnConnectToServer
                    RemoveHandler UserClient.Disposed, AddressOf OnDispose

                    RemoveHandler ModFS.RazdelChecked, AddressOf OnRazdelChecked
                    RemoveHandler ModFS.PodrazdelChecked, AddressOf OnPodrazdelChecked
                    RemoveHandler GlobalMenuPanelEl.MenuChanged, AddressOf OnMenuChanged
                    If Not Parent Is Nothing Then
                        If TypeOf Parent Is StackPanel Then
                            DirectCast(Parent, StackPanel).Children.Remove(Me)
                        ElseIf TypeOf Parent Is Grid Then
                            DirectCast(Parent, Grid).Children.Remove(Me)
                        End If
                    End If
                    MDClass.FullEl = Nothing

                    MDClass.CommonElFull = Nothing

                    MDClass.StatusEditor = False
                End If
            Case "close"

            Case "panel"
                ModFS.GlobalMessageEl.ShowMessage("Панель модератора в разработке.", "Уведомление", 2, 0, "", 0)
            Case "loyalty"
                ' Rewards need a privilege level above 30, the same rule Init uses to show the
                ' button. The dialog is modal, and a returned value of 0 means nothing is sent.
                If UserClient.myPrivilegies > 30 Then
                    Dim LoyaltyWin As New LoyaltyWi With {.Owner = My.Application.MainWindow}
                    LoyaltyWin.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, 0, False)
                    LoyaltyWin.ShowDialog()
                    Dim FcoinsReturn As Byte = LoyaltyWin.returnFCoins
                    Dim FCMessage As String = LoyaltyWin.returnMessage
                    If Not FcoinsReturn = 0 Then
                        ModFS.GlobalDownMessageEl.SetMessage("Loyalty", "Запрос на вознаграждение", 250, 235, 255, 240)
                        ' The reward request runs on a pool thread with "Ссылка" = "0". On success
                        ' the material is refreshed through "update" on the UI thread. On failure
                        ' the server's "Ошибка" value is thrown and shown. The "Loyalty" status
                        ' line is removed after both outcomes.
                        ThreadPool.QueueUserWorkItem(Sub()
                                                         Try
                                                             Dim fLoadUpd As New LoadUpdTCP
                                                             fLoadUpd.DataQuery.TryAdd("Раздел", MDClass.Razdel.ToString)
                                                             fLoadUpd.DataQuery.TryAdd("Подраздел", MDClass.Podrazdel.ToString)
                                                             fLoadUpd.DataQuery.TryAdd("Материал", MDClass.MaterialID.ToString)
                                                             fLoadUpd.DataQuery.TryAdd("Ссылка", "0")
                                                             fLoadUpd.DataQuery.TryAdd("Награда", FcoinsReturn.ToString)
                                                             fLoadUpd.DataQuery.TryAdd("Сообщение", FCMessage)

                                                             If fLoadUpd.SendQuery("SetLoyalty") Then
                                                                 Dispatcher.Invoke(Sub() APanel_OnAction("update"))
                                                             Else
                                                                 Throw New Exception(fLoadUpd.InDataHash("Ошибка"))
                                                             End If
                                                         Catch ex As Exception
                                                             ModFS.Console.WriteConsole("Ошибка 56: Не удалось присвоить награду за материал пользователя. Причина: " & ex.Message, 1, 0)
                                                             Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 56: Награда за материал не назначена. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
                                                         End Try
                                                         Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("Loyalty"))
                                                     End Sub)
                    End If
                End If
            ' Update, Edit and Delete are skipped while WorkStatus is set, so they cannot overlap
            ' a save in progress.
            Case "update"
                If MDClass.WorkStatus Then Exit Sub
                MDClass.GetMetaAndUpdate(True)
            Case "edit"
                If MDClass.WorkStatus Then Exit Sub
                ' Toggles the editor through the director, using its current StatusEditor.
                MDClass.SetEditor(Not MDClass.StatusEditor)
            Case "delete"
                If MDClass.WorkStatus Then Exit Sub
                ' Deletion runs off the UI thread, and the control exits only when DeleteMetaEls
                ' reports success.
                ThreadPool.QueueUserWorkItem(Sub()
                                                 If MDClass.DeleteMetaEls Then Dispatcher.Invoke(Sub() APanel_OnAction("exit"))
                                             End Sub)
        End Select
    End Sub


    ''' <summary>
    ''' Changing the section, subsection or menu closes this view through "exit", which also
    ''' unsubscribes these handlers.
    ''' </summary>
    Private Sub OnRazdelChecked(R As Byte)
        Me.APanel_OnAction("exit")
    End Sub
    Private Sub OnPodrazdelChecked(PR As Byte)
        Me.APanel_OnAction("exit")
    End Sub
    Private Sub OnMenuChanged(NameMenu As String)
        Me.APanel_OnAction("exit")
    End Sub
    ''' <summary>
    ''' Reconnecting shows the Edit button again. The change is marshalled to the UI thread because
    ''' this event can come from another thread.
    ''' </summary>
    Private Sub OnConnectToServer()
        If Me.ActionPanel("Edit") Is Nothing Then Exit Sub
        Dispatcher.Invoke(Sub() Me.ActionPanel("Edit").Visibility = Visibility.Visible)
    End Sub
    ''' <summary>
    ''' When the client is disposed, the Edit button is hidden. An open editor on an existing
    ''' material is closed with a notice, while a new material keeps its editor open.
    ''' </summary>
    Private Sub OnDispose(ByVal obj As Object)
        If Me.ActionPanel("Edit") Is Nothing Then Exit Sub
        Dispatcher.Invoke(Sub() Me.ActionPanel("Edit").Visibility = Visibility.Collapsed)
        If MDClass.StatusEditor AndAlso Not MDClass.StatusNew Then
            Dispatcher.Invoke(Sub() SetEditor(False))
            Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Редактирование отменено по причине отключения сервера AMETHYST." & vbCrLf &
                                                                      "Попробуйте еще раз после повторного подключения", "Уведомление", 2, 0, "", 0))
        End If
    End Sub

End Class
