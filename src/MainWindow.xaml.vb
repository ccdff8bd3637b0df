Imports System.Web
Imports TalmeLin.ModFS
Imports System.Windows.Controls.Primitives
Imports Application = System.Windows.Application
Imports System.Windows.Interop

Partial Public Class MainWindow

    Sub New()
        InitializeComponent()

        ' Assigned before alreadyLoadedVisio and the delegate wiring, so ModFS points at this
        ' instance for the rest of construction.
        ModFS.GlobalMainWindow = Me

        alreadyLoadedVisio()
        ' Settings, user parameters and the cache index are saved when the application exits, not
        ' when this window closes.
        AddHandler Application.Current.Exit, AddressOf vykl

        Me.UpdLayout()
        ModFS.gif_RazdelLoading = AddressOf RazdelLoading
        ModFS.gif_ElementLoading = AddressOf ElementLoading
        ModFS.ChangeAutorisationBlocks = AddressOf ChangeAutorisationBlocks
        ModFS.GlobalMainGrid = Me.El_MainGrid
        ' ModFS.FSBeginLoadOptionPR (user panel, friend cards) opens the About layer the same way.
        AddHandler FSBeginLoadOptionPR, Sub(Podrazdel As String, Menu As String) BeginLoadOptionPR(Podrazdel, Menu)
    End Sub

    Private Sub A_MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ModFS.GlobalMainWindow = Me
        ' Invokes the delegate assigned in the constructor, which is this window's own
        ' ChangeAutorisationBlocks.
        ModFS.ChangeAutorisationBlocks()
        CheckRazdelsNames()

        ' Panels nothing else starts; here STARTUP has already handed over the globals they use.
        UPanel.Init()
        TopMenu.Init()
        PRSelectPanel.Init()
        PROptionSelectGrid.Init()
        AddHandler UserClient.EventReceived, AddressOf Top_NotifCount.onEventReceived
        ' The notices STARTUP passes are shown once the window is up.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ContextIdle, New Action(Sub()
                                                                                                      If IsNewVersionAvalible Then GlobalMessageEl.ShowMessage("Найдена новая версия программы!" & vbCrLf & "Клиент FS Visio не смог обновиться автоматически, либо автоматическое обновление отключено." & vbCrLf & "Включите его в настройках или обновите клиент вручную с сайта программы.", "НОВАЯ ВЕРСИЯ!", 2, 0, "", 0)
                                                                                                      If Not String.IsNullOrEmpty(IsNotifyExist) Then GlobalMessageEl.ShowMessage(IsNotifyExist, "Важное уведомление", 2, 0, "", 0)
                                                                                                  End Sub))

        ' Loaded can fire more than once, adding the handler again; each extra copy reapplies the
        ' same values.
        AddHandler StateChanged, AddressOf MainWindow_StateChanged

        Me.OptionCopy_Path.deleteItem.Visibility = Visibility.Collapsed
    End Sub

    Private Sub vykl()
        My.Settings.Save()
        ModFS.SaveUserParameters()
        ModFS.SaveCacheData()
    End Sub

    ''' <summary>
    ''' Sizes the window chrome for the current state. When maximized, the buttons are narrower (35
    ''' vs 38) and the admin button is smaller (43x32 vs 49x36). The TopPanel left margin and
    ''' textUser offset are also smaller. Column width and button heights match in both states.
    ''' </summary>
    Private Sub MainWindow_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
        If ModFS.GlobalMainWindow.WindowState = WindowState.Maximized Then
            ' Padding is a raw value, not scaled through getHSize/getVSize.
            ModFS.GlobalMainWindow.Border_MainWindow.Padding = New Thickness(7.75)
            ModFS.GlobalMainWindow.Button__MainWindow.Width = ModFS.getHSize(35)
            ModFS.GlobalMainWindow.Button__MainWindow.Height = ModFS.getVSize(18)
            ModFS.GlobalMainWindow.Button__MainWindow.Margin = New Thickness(0, ModFS.getVSize(18), ModFS.getHSize(45), 0)

            NButton__close.Width = ModFS.getHSize(35)
            NButton__close.Height = ModFS.getVSize(18)
            NButton__close.Margin = New Thickness(0, 0, ModFS.getHSize(10), ModFS.getVSize(18))

            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Width = ModFS.getHSize(35)
            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Height = ModFS.getVSize(18)
            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Margin = New Thickness(0, 0, ModFS.getHSize(10), ModFS.getVSize(18))

            Me.El_MainGrid.ColumnDefinitions(0).Width = New GridLength(ModFS.getHSize(46))
            Me.TopPanel.Margin = New Thickness(ModFS.getHSize(10.75), 0, ModFS.getHSize(144), 0)
            ModFS.GlobalMainWindow.ButtonTopPanel_Admins.Width = ModFS.getHSize(43)
            ModFS.GlobalMainWindow.ButtonTopPanel_Admins.Height = ModFS.getVSize(32)
            ModFS.GlobalMainWindow.textUser.Margin = New Thickness(0, getVSize(50), getHSize(53), 0)
        Else
            ModFS.GlobalMainWindow.Border_MainWindow.Padding = New Thickness(8, 8, 8, 8)
            ModFS.GlobalMainWindow.Button__MainWindow.Width = ModFS.getHSize(38)
            ModFS.GlobalMainWindow.Button__MainWindow.Height = ModFS.getVSize(18)
            ModFS.GlobalMainWindow.Button__MainWindow.Margin = New Thickness(0, ModFS.getVSize(18), ModFS.getHSize(45), 0)

            NButton__close.Width = ModFS.getHSize(38)
            NButton__close.Height = ModFS.getVSize(18)
            NButton__close.Margin = New Thickness(0, 0, ModFS.getHSize(10), ModFS.getVSize(18))

            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Width = ModFS.getHSize(38)
            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Height = ModFS.getVSize(18)
            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Margin = New Thickness(0, 0, ModFS.getHSize(10), ModFS.getVSize(18))

            Me.El_MainGrid.ColumnDefinitions(0).Width = New GridLength(ModFS.getHSize(46))
            Me.TopPanel.Margin = New Thickness(ModFS.getHSize(44), 0, ModFS.getHSize(144), 0)
            ModFS.GlobalMainWindow.ButtonTopPanel_Admins.Width = ModFS.getHSize(49)
            ModFS.GlobalMainWindow.ButtonTopPanel_Admins.Height = ModFS.getVSize(36)
            ModFS.GlobalMainWindow.textUser.Margin = New Thickness(0, getVSize(58), getHSize(53), 0)
        End If
    End Sub

    ''' <summary>
    ''' Sizes the window chrome for the start state; MainWindow_StateChanged runs again on every StateChanged.
    ''' </summary>
    Private Sub UpdLayout()
        MainWindow_StateChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Single-instance guard at the main window (STARTUP checks at its own start): if an older copy
    ''' runs, this one ends and the older one keeps running.
    ''' </summary>
    Private Sub alreadyLoadedVisio()
        Dim thisProcess = Process.GetCurrentProcess()
        If Process.GetProcessesByName(thisProcess.ProcessName).Any(Function(p) p.Id <> thisProcess.Id AndAlso p.StartTime < thisProcess.StartTime) Then
            MessageBox.Show("Уже запущена одна копия программы!" & vbNewLine & "Дальнейшее выполнение будет остановлено.", "FS Visio v" & My.Application.Info.Version.ToString, MessageBoxButton.OK, MessageBoxImage.Error)
            End
        End If
    End Sub

    ''' <summary>
    ''' Checks the sub-section table (STARTUP.LoadParameters) against getNameRorPR and logs every
    ''' name that differs. Section 8 (About) has no names in getNameRorPR.
    ''' </summary>
    Private Sub CheckRazdelsNames()
        For Each PR In GlobalPodrazdelsData.Where(Function(p) p.Razdel <> 8 AndAlso getNameRorPR(p.Razdel, p.Number) <> p.NamePR)
            ModFS.Console.WriteConsole("Подраздел '" & PR.NamePR & "' раздела " & PR.Razdel & " не совпадает с именем '" & getNameRorPR(PR.Razdel, PR.Number) & "'", 1, 0)
        Next
    End Sub

    ''' <summary>
    ''' Loading indicators of a section and of a material (ModFS.gif_RazdelLoading,
    ''' gif_ElementLoading): True shows the notice in DownStatus, False removes it. Any thread.
    ''' </summary>
    Private Sub RazdelLoading(Show As Boolean)
        Dispatcher.Invoke(Sub() If Show Then DownStatus.SetMessage("RazdelLoading", "Загрузка раздела...") Else DownStatus.RemoveMessage("RazdelLoading"))
    End Sub
    Private Sub ElementLoading(Show As Boolean)
        Dispatcher.Invoke(Sub() If Show Then DownStatus.SetMessage("ElementLoading", "Загрузка материала...") Else DownStatus.RemoveMessage("ElementLoading"))
    End Sub

    ''' <summary>
    ''' Shows what depends on the login: the user name under the window buttons ("Гость" for a guest)
    ''' and the moderation button for moderators and admins.
    ''' </summary>
    Private Sub ChangeAutorisationBlocks()
        textUser.Text = If(UserClient.AutorizationStatus, UserClient.myNick, "Гость")
        ButtonTopPanel_Admins.Visibility = If(UserClient.myPrivilegies >= 30, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Login and logout (raised on pool threads) update the login-dependent blocks.
    ''' </summary>
    Private Sub UPanel_LogInOut(obj As Object) Handles UPanel.FSLogIn, UPanel.FSLogOut
        Dispatcher.Invoke(Sub() ChangeAutorisationBlocks())
    End Sub

    Private Sub ButtonTopPanel_Admins_Click(sender As Object, e As RoutedEventArgs) Handles ButtonTopPanel_Admins.Click
        BeginLoadOptionPR("Личный кабинет", "[М] Модерация", "")
    End Sub

    Private Sub Button__MainWindow_Click(sender As Object, e As RoutedEventArgs) Handles Button__MainWindow.Click
        WindowState = WindowState.Minimized
    End Sub

    Private Sub Button_MinMaxMainWindow_Click(sender As Object, e As RoutedEventArgs) Handles Button_MinMaxMainWindow.Click
        WindowState = If(WindowState = WindowState.Maximized, WindowState.Normal, WindowState.Maximized)
    End Sub

    Private Sub NButton__close_Click(sender As Object, e As RoutedEventArgs) Handles NButton__close.Click
        Close()
    End Sub

    ''' <summary>
    ''' The window has no system frame, so it is dragged by the top panel. A click that opened a
    ''' dialog on the way (the status lamp of UPanel) arrives here with the button already released.
    ''' </summary>
    Private Sub TopPanel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles TopPanel.MouseLeftButtonDown
        If Mouse.LeftButton = MouseButtonState.Pressed Then DragMove()
    End Sub

    ''' <summary>
    ''' The back-quote key (Oem3) opens and closes the console, as in the console window itself.
    ''' </summary>
    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Oem3 Then ModFS.Console.ShowOrClose()
    End Sub
End Class
