' Drives the About layer of the main window. BeginLoadOptionPR filters the sub-section's menu
' entries by the user's rights and stores the chosen sub-section, menu and parameters in ModFS
' globals. It then shows the layer, rebuilds the menu buttons and clears the content area on the
' dispatcher, and hands the chosen page to a thread-pool work item. There each page opener creates
' its control on the dispatcher, initialises it on the worker thread and adds it to the content
' area. It then logs the move, sends statistics and removes the "AboutLoad" message that
' BeginLoadOptionPR set. The menu buttons and the notification counter call BeginLoadOptionPR
' again, so a page change from them repeats this whole path.
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Imports TalmeLin.ModFS

Partial Public Class MainWindow

#Region "Новый интерфейс"

    ''' <summary>
    ''' Runs on the thread-pool thread queued by BeginLoadOptionPR for the "Интерфейс" entry. Each
    ''' UI step is marshalled through Dispatcher.Invoke, while se.Init() runs on the worker thread
    ''' in between.
    ''' </summary>
    Private Sub R8_Settings_Interface()
        Dispatcher.Invoke(Sub() OptionRazdel_MultiCenterContent.Type = 2)
        Dispatcher.Invoke(Sub() OptionTop_Path.Text = "Раздел ABOUT >> подраздел [" & ModFS.GlobalOptionPodrazdel & "] >> " & ModFS.GlobalOptionPodrazdelMenu)
        Dim se As A_Setting_Interface = Nothing
        ' The control is built inside Invoke because a WPF element belongs to the thread that
        ' creates it. Invoke is synchronous, so se is set when it returns.
        Me.Dispatcher.Invoke(Sub() se = New A_Setting_Interface())
        se.Init()
        Dispatcher.Invoke(Sub()
                              ' The page is added only after Init has returned.
                              OptionRazdel_MultiCenterContent.FirstLoadContent.Children.Add(se)
                          End Sub)
        ModFS.Console.WriteConsole("Переход в раздел 'About', подраздел '" & GlobalOptionPodrazdel & "', меню '" & ModFS.GlobalOptionPodrazdelMenu & "'", 0, 0)
        ' Each page opener in this file sends the same "8" code together with the current
        ' sub-section and menu.
        statiscticSend_Go("8", GlobalOptionPodrazdel, GlobalOptionPodrazdelMenu, "")
        ' Done last, clearing the loading message that BeginLoadOptionPR set before queuing this
        ' work.
        Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("AboutLoad"))
    End Sub

#End Region

#Region "Настройки загрузок"

    ''' <summary>
    ''' Same sequence as R8_Settings_Interface, for the "Параметры загрузки" entry.
    ''' </summary>
    Private Sub R8_Settings_Load()
        Dispatcher.Invoke(Sub() OptionRazdel_MultiCenterContent.Type = 2)
        Dispatcher.Invoke(Sub() OptionTop_Path.Text = "Раздел ABOUT >> подраздел [" & ModFS.GlobalOptionPodrazdel & "] >> " & ModFS.GlobalOptionPodrazdelMenu)
        Dim se As A_Setting_Load = Nothing
        Me.Dispatcher.Invoke(Sub() se = New A_Setting_Load())
        se.Init()
        Dispatcher.Invoke(Sub()
                              OptionRazdel_MultiCenterContent.FirstLoadContent.Children.Add(se)
                          End Sub)
        ModFS.Console.WriteConsole("Переход в раздел 'About', подраздел '" & GlobalOptionPodrazdel & "', меню '" & ModFS.GlobalOptionPodrazdelMenu & "'", 0, 0)
        statiscticSend_Go("8", GlobalOptionPodrazdel, GlobalOptionPodrazdelMenu, "")
        Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("AboutLoad"))
    End Sub

#End Region

#Region "Настройки отладки"

    ''' <summary>
    ''' Same sequence as R8_Settings_Interface, for the "Отладка клиента" entry.
    ''' </summary>
    Private Sub R8_Settings_Debug()
        Dispatcher.Invoke(Sub() OptionRazdel_MultiCenterContent.Type = 2)
        Dispatcher.Invoke(Sub() OptionTop_Path.Text = "Раздел ABOUT >> подраздел [" & ModFS.GlobalOptionPodrazdel & "] >> " & ModFS.GlobalOptionPodrazdelMenu)
        Dim se As A_Setting_Debug = Nothing
        Dispatcher.Invoke(Sub() se = New A_Setting_Debug())
        se.Init()
        Dispatcher.Invoke(Sub()
                              OptionRazdel_MultiCenterContent.FirstLoadContent.Children.Add(se)
                          End Sub)
        ModFS.Console.WriteConsole("Переход в раздел 'About', подраздел '" & GlobalOptionPodrazdel & "', меню '" & ModFS.GlobalOptionPodrazdelMenu & "'", 0, 0)
        statiscticSend_Go("8", GlobalOptionPodrazdel, GlobalOptionPodrazdelMenu, "")
        Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("AboutLoad"))
    End Sub

#End Region

    ''' <summary>
    ''' Opens the "Личный кабинет" sub-section straight at its "Уведомления" page. If the user's
    ''' rights leave that entry out, BeginLoadOptionPR exits and nothing changes.
    ''' </summary>
    Private Sub Top_NotifCount_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        BeginLoadOptionPR("Личный кабинет", "Уведомления", "")
    End Sub

#Region "Слой ABOUT"

    ''' <summary>
    ''' Shows or hides the About layer (Option_Grid). On the title page it stands in for the title.
    ''' </summary>
    Public Sub SetVisibleAbout(IsVisible As Boolean)
        ' The flag and the visibility change together on the dispatcher, so callers on any thread
        ' see them switch at once.
        Dispatcher.Invoke(Sub()
                              GlobalOptionRazdelStatusShow = IsVisible
                              About_HideOrShow(IsVisible)
                              If GlobalRPM.Razdel = 0 Then Title_HideOrShow(Not IsVisible)
                          End Sub)
    End Sub

    ''' <summary>
    ''' Opens a sub-section of the About layer: its menu is built from GlobalAboutMenusData (entries
    ''' above the user's rights left out, "" entries as separators) and the page of Menu is opened
    ''' (the first entry when Menu is ""). Callable from any thread.
    ''' </summary>
    Public Sub BeginLoadOptionPR(Podrazdel As String, Optional Menu As String = "", Optional MenuParameters As String = "")
        ' Keeps only entries of this sub-section within the user's rights. Example: with
        ' myPrivilegies 1, an entry with Privilegies 2 is dropped, so naming it as Menu makes the
        ' check below exit.
        Dim Menus = GlobalAboutMenusData.Where(Function(m) m.Podrazdel = Podrazdel AndAlso m.Privilegies <= UserClient.myPrivilegies).ToList
        ' Separators have an empty NameMenu, so they are skipped when picking the default page.
        If Menu = "" Then Menu = Menus.FirstOrDefault(Function(m) m.NameMenu <> "").NameMenu
        ' Exits before any global or UI change, so an unknown or forbidden menu leaves the current
        ' page as it was.
        If String.IsNullOrEmpty(Menu) OrElse Not Menus.Exists(Function(m) m.NameMenu = Menu) Then Exit Sub
        GlobalOptionPodrazdel = Podrazdel
        GlobalOptionPodrazdelMenu = Menu
        GlobalOptionMenuParameters = MenuParameters
        SetVisibleAbout(True)
        Dispatcher.Invoke(Sub()
                              ' The pages of the previous menu unhook themselves on this event.
                              RaiseEvent FSOptionMenuChanged(Me)
                              ' Selects the sub-section in the selector grid; this happens after
                              ' listeners of FSOptionMenuChanged have run.
                              PROptionSelectGrid.AutoSelectPR(Podrazdel)
                              OptionRazdel_StackMenu.Children.Clear()
                              For Each m In Menus
                                  ' Copied into a variable declared inside the loop, so each
                                  ' button's Click lambda captures its own name.
                                  Dim NameMenu As String = m.NameMenu
                                  If NameMenu = "" Then
                                      ' A separator neither comes first nor follows another one
                                      Dim Count As Integer = OptionRazdel_StackMenu.Children.Count
                                      ' Example: entries "", "A", "", "", "B" give A, separator,
                                      ' B. The first "" finds Count 0 and is skipped. The next ""
                                      ' follows a button and adds a separator. The third ""
                                      ' follows that separator and is skipped.
                                      If Count > 0 AndAlso TypeOf OptionRazdel_StackMenu.Children(Count - 1) IsNot Separator Then OptionRazdel_StackMenu.Children.Add(New Separator)
                                  Else
                                      Dim MenuButton As New Button_Text With {.Text = NameMenu, .FontSize = 16, .Margin = New Thickness(10, 4, 10, 4), .Foreground = Brushes.Gray}
                                      If NameMenu = Menu Then MenuButton.FontWeight = FontWeights.Bold
                                      ' A click reopens the same sub-section at this entry,
                                      ' rebuilding this menu and the content.
                                      AddHandler MenuButton.Click, Sub() BeginLoadOptionPR(Podrazdel, NameMenu)
                                      OptionRazdel_StackMenu.Children.Add(MenuButton)
                                  End If
                              Next
                              ' The first child is OptionRazdel_MultiCenterContent; the rest are pages opened over it.
                              OptionRazdel_GridContent.Children.RemoveRange(1, OptionRazdel_GridContent.Children.Count - 1)
                              ' Cleared here so that the page the worker adds becomes the only
                              ' child of FirstLoadContent.
                              OptionRazdel_MultiCenterContent.FirstLoadContent.Children.Clear()
                              ' The message stays visible until the page opener removes it at the
                              ' end of its work.
                              GlobalDownMessageEl.SetMessage("AboutLoad", "Загрузка...", 250, 235, 255, 240)
                          End Sub)
        ' BeginLoadOptionPR returns without waiting; page creation and initialisation continue on
        ' a pool thread.
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          ' Menu names are matched exactly; a name with no
                                                          ' case here opens no page.
                                                          Select Case Menu
                                                              Case "Профиль" : R8_OpenPage(Of A_LC_Profile)(Sub(p) p.Init())
                                                              Case "Друзья" : R8_OpenPage(Of A_LC_Friends)(Sub(p) p.init_FriendList(UserClient.myID))
                                                              Case "Материалы" : R8_OpenPage(Of A_LC_AddMaterials)(Sub(p)
                                                                                                                                          ' The page is stored in GlobalAddMaterialMenuEl
                                                                                                                                          ' before InitAdd runs.
                                                                                                                                          GlobalAddMaterialMenuEl = p
                                                                                                                                          p.InitAdd()
                                                                                                                                      End Sub)
                                                              Case "Сообщения" : R8_OpenPage(Of A_LC_Messages)(Sub(p) p.Init())
                                                              Case "Уведомления" : R8_OpenPage(Of A_LC_Notifications)(Sub(p) p.init())
                                                              Case "[М] Элементы меню" : R8_OpenPage(Of A_LC_ModerGenre)(Sub(p) p.Init())
                                                              Case "[М] Модерация" : R8_OpenPage(Of A_LC_ModerList)(Sub(p) p.Init())
                                                              Case "Баланс FS-Coins" : R8_OpenPage(Of A_LC_Balance)(Sub(p) p.Init())
                                                              ' The licence page is created and added with no init
                                                              ' step; R8_OpenPage skips a Nothing action.
                                                              Case "Лицензионное соглашение" : R8_OpenPage(Of A_Info_LicenceAgreement)(Nothing)
                                                              Case "Обратная связь" : R8_OpenPage(Of A_Info_Feedback)(Sub(p) p.Init())
                                                              Case "О клиенте FS Visio" : R8_OpenPage(Of A_Info_AboutZensaZo)(Sub(p) p.init())
                                                              Case "Помощь и подсказки" : R8_OpenPage(Of A_Setting_Help)(Sub(p) p.Init())
                                                              Case "Интерфейс" : R8_Settings_Interface()
                                                              Case "Синхронизация" : R8_OpenPage(Of A_Setting_Sync)(Sub(p) p.Init())
                                                              Case "Параметры загрузки" : R8_Settings_Load()
                                                              Case "Отладка клиента" : R8_Settings_Debug()
                                                          End Select
                                                      End Sub)
    End Sub

    ''' <summary>
    ''' The sequence of R8_Settings_Interface for any About page; InitPage (may be Nothing) runs on
    ''' the calling thread.
    ''' </summary>
    Private Sub R8_OpenPage(Of T As {UIElement, New})(InitPage As Action(Of T))
        ' The T for this call comes from BeginLoadOptionPR's Select Case. The New constraint lets
        ' the page be created here without arguments.
        Dispatcher.Invoke(Sub() OptionRazdel_MultiCenterContent.Type = 2)
        Dispatcher.Invoke(Sub() OptionTop_Path.Text = "Раздел ABOUT >> подраздел [" & ModFS.GlobalOptionPodrazdel & "] >> " & ModFS.GlobalOptionPodrazdelMenu)
        Dim se As T = Nothing
        ' Created on the dispatcher for the same thread-affinity reason as in
        ' R8_Settings_Interface.
        Dispatcher.Invoke(Sub() se = New T())
        If InitPage IsNot Nothing Then InitPage(se)
        ' Runs only after InitPage has returned, so the page is added fully initialised.
        Dispatcher.Invoke(Sub() OptionRazdel_MultiCenterContent.FirstLoadContent.Children.Add(se))
        ModFS.Console.WriteConsole("Переход в раздел 'About', подраздел '" & GlobalOptionPodrazdel & "', меню '" & ModFS.GlobalOptionPodrazdelMenu & "'", 0, 0)
        statiscticSend_Go("8", GlobalOptionPodrazdel, GlobalOptionPodrazdelMenu, "")
        Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("AboutLoad"))
    End Sub

#End Region
End Class
