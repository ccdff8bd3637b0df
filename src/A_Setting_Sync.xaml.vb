' A synchronization settings page. The constructor scales its controls and wires the Exit and
' Close actions. Init must run after construction: it initializes the four sync toggles, copies
' each status button's state from SyncEl using the button's Tag as key, and subscribes to status
' changes and RPMChanged. Status events are then routed to the matching button. RPMChanged
' triggers Dispose, which removes both subscriptions.
Imports System.Windows.Media

Public Class A_Setting_Sync
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Each font size and width set in XAML is passed through getVSize, so the page scales from
        ' its designed values.
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        tb3.FontSize = getVSize(tb3.FontSize)
        tb4.FontSize = getVSize(tb4.FontSize)
        tb5.FontSize = getVSize(tb5.FontSize)
        tb6.FontSize = getVSize(tb6.FontSize)
        tb7.FontSize = getVSize(tb7.FontSize)
        tb5.Width = getVSize(tb5.Width)
        tb6.Width = getVSize(tb6.Width)
        tb7.Width = getVSize(tb7.Width)
        Sync_settingsB.Width = getVSize(Sync_settingsB.Width)
        Sync_favoriteB.Width = getVSize(Sync_favoriteB.Width)
        Sync_metaB.Width = getVSize(Sync_metaB.Width)
        sync_linkB.Width = getVSize(sync_linkB.Width)
        b1.Width = getVSize(b1.Width)
        b2.Width = getVSize(b2.Width)
        b3.Width = getVSize(b3.Width)
        b4.Width = getVSize(b4.Width)
        b5.Width = getVSize(b5.Width)
        b6.Width = getVSize(b6.Width)
        b7.Width = getVSize(b7.Width)
        b8.Width = getVSize(b8.Width)
        b9.Width = getVSize(b9.Width)
        b10.Width = getVSize(b10.Width)
        b11.Width = getVSize(b11.Width)
        ActionPanel.initActions({"Exit"}, True)
        AddHandler ActionPanel("Exit").Click, Sub() GlobalMainWindow.SetVisibleAbout(False)
        ' Close removes this page from the options grid and cuts the breadcrumb at its last " >>",
        ' so "Options >> Sync" becomes "Options". The path must contain " >>": with -1 from
        ' LastIndexOf, Remove throws.
        AddHandler ActionPanel("Close").Click, Sub()
                                                   GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
                                                   Dim PathText As String = GlobalMainWindow.OptionTop_Path.Text
                                                   GlobalMainWindow.OptionTop_Path.Text = PathText.Remove(PathText.LastIndexOf(" >>"))
                                               End Sub


    End Sub

    Sub Init()

        Sync_settingsB.Init()
        Sync_favoriteB.Init()
        Sync_metaB.Init()
        sync_linkB.Init()
        ' Button states are set inside Dispatcher.Invoke so the controls are touched on the UI
        ' thread. Each button's Tag string is the key into SyncEl, so each Tag must match a key it
        ' knows.
        Dispatcher.Invoke(Sub()
                              For Each Buttons As ButtonType2 In BottomStack.Children.OfType(Of ButtonType2)
                                  Buttons.StatusCheck = GlobalMainWindow.UPanel.SyncEl(Buttons.Tag.ToString)
                              Next
                              For Each Buttons As ButtonType2 In PanelOfMeta.Children.OfType(Of ButtonType2)
                                  Buttons.StatusCheck = GlobalMainWindow.UPanel.SyncEl(Buttons.Tag.ToString)
                              Next

                              For Each Buttons As ButtonType2 In PanelOfLink.Children.OfType(Of ButtonType2)
                                  Buttons.StatusCheck = GlobalMainWindow.UPanel.SyncEl(Buttons.Tag.ToString)
                              Next
                          End Sub)
        ' Calling Init more than once would add duplicate handlers, and Dispose removes only one
        ' of each.
        AddHandler GlobalMainWindow.UPanel.SyncEl.ChangeSyncStatus, AddressOf onChangeSyncStatus
        AddHandler GlobalMainWindow.RPMChanged, AddressOf Dispose
    End Sub

    ''' <summary>
    ''' Names containing "L" go to the link panel, purely numeric names such as "5" go to the meta
    ''' panel, and all others go to the bottom stack. Because the "L" test comes first, a name
    ''' containing "L" never reaches the numeric test. If no button's Tag equals the name,
    ''' FirstOrDefault returns Nothing and setting StatusCheck throws.
    ''' </summary>
    Private Sub onChangeSyncStatus(NameOfSync As String, StatusSynk As Byte)
        If NameOfSync.Contains("L") Then
            Dispatcher.Invoke(Sub()
                                  Dim ChangeButton = PanelOfLink.Children.OfType(Of ButtonType2).FirstOrDefault(Function(ButtonType2) ButtonType2.Tag.ToString.Equals(NameOfSync))
                                  ChangeButton.StatusCheck = StatusSynk

                              End Sub)
        Else
            If IsNumeric(NameOfSync) Then
                Dispatcher.Invoke(Sub()
                                      Dim ChangeButton = PanelOfMeta.Children.OfType(Of ButtonType2).FirstOrDefault(Function(ButtonType2) ButtonType2.Tag.ToString.Equals(NameOfSync))
                                      ChangeButton.StatusCheck = StatusSynk

                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      Dim ChangeButton = BottomStack.Children.OfType(Of ButtonType2).FirstOrDefault(Function(ButtonType2) ButtonType2.Tag.ToString.Equals(NameOfSync))
                                      ChangeButton.StatusCheck = StatusSynk
                                  End Sub)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Shared by b1 to b11. A missing server connection ends the click before the authorization
    ''' check, so guests who are offline see only the connection message. Only the "setting" tag has
    ''' a case, so the other buttons do nothing after both checks pass.
    ''' </summary>
    Private Sub StatSync_Click(sender As ButtonType2) Handles b1.Click, b2.Click, b3.Click, b4.Click, b5.Click, b6.Click, b7.Click, b8.Click, b9.Click, b10.Click, b11.Click
        If Not UserClient.ConnectStatus Then
            GlobalMessageEl.ShowMessage("Для синхронизации необходимо активное соединение с сервером!" & vbNewLine & "Попробуйте переподключится, нажав на ""U"" в верхнем правом углу.", "Синхронизация данных", 1, 0, "", 0)
            Exit Sub
        End If
        If Not UserClient.AutorizationStatus Then
            GlobalMessageEl.ShowMessage("Гости не могут начать синхронизацию. Необходима авторизация!", "Синхронизация данных", 1, 0, "", 0)
        Else
            Select Case sender.Tag.ToString
                Case "setting"
                    ' A value of 0 means settings sync is switched off, and the user is told to
                    ' enable it first.
                    If Parameters.Item("sync_settings").Value = 0 Then
                        GlobalMessageEl.ShowMessage("У вас отключена синхронизация настроек! Включите ее для синхронизации.", "Синхронизация данных", 2, 0, "", 0)
                    Else
                        HideBlock.ShowMessage("Начало синхронизации настроек...", 0, Nothing)
                        ' SyncSettingData runs on a thread-pool thread with the user's ID. Its
                        ' Boolean result is marshalled back through Dispatcher to show success or
                        ' failure in HideBlock.
                        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                   If GlobalMainWindow.UPanel.SyncEl.SyncSettingData(UserClient.myID) Then
                                                                       Dispatcher.Invoke(Sub() HideBlock.ShowMessage("Успешно!", 2, Color.FromRgb(200, 255, 200)))
                                                                   Else
                                                                       Dispatcher.Invoke(Sub() HideBlock.ShowMessage("Синхронизация не удалась...", 3, Color.FromRgb(255, 200, 200)))
                                                                   End If

                                                               End Sub)
                    End If
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Its single Object parameter lets it serve as the RPMChanged handler. It also unsubscribes
    ''' itself, so a later RPMChanged no longer calls it.
    ''' </summary>
    Private Sub Dispose(obj As Object)
        RemoveHandler GlobalMainWindow.UPanel.SyncEl.ChangeSyncStatus, AddressOf onChangeSyncStatus
        RemoveHandler GlobalMainWindow.RPMChanged, AddressOf Dispose
    End Sub

End Class
