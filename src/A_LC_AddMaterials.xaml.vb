''' <summary>
''' Lets a signed-in user pick one of seven sections, then a subsection, and then fill in a material
''' editor for that pair. The constructor scales the XAML sizes, hides every animated element and
''' wires the action panel. InitAdd must be called next: on a worker thread it fetches one count per
''' section, fades the section buttons in, and can open a given section and subsection by itself.
''' RButton_MouseDown builds the subsection buttons with their own counts, PRButton_MouseDown puts a
''' MaterialDirector editor into MaterialsStack, and OnMaterialAdded raises the visible counters
''' after a save. These handlers share loadLock, the selection fields and the "AddMaterials" status
''' key, which is set when a load starts and removed when it ends.
''' </summary>
Public Class A_LC_AddMaterials
    ''' <summary>
    ''' Number of the subsection to open by itself once its button has been built during a section
    ''' load. 0 means none, and it is reset to 0 after it is used, so it fires at most once per
    ''' InitAdd call.
    ''' </summary>
    Private firstLoadPR As Byte
    Public Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Each size set in XAML goes through ModFS.getVSize exactly once per instance, before
        ' anything is shown. Running these lines again on the same instance would scale the values
        ' a second time.
        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
        SubTitle.FontSize = ModFS.getVSize(SubTitle.FontSize)
        AddButton1.Height = ModFS.getVSize(AddButton1.Height)
        AddButton2.Height = ModFS.getVSize(AddButton2.Height)
        AddButton3.Height = ModFS.getVSize(AddButton3.Height)
        AddButton4.Height = ModFS.getVSize(AddButton4.Height)
        AddButton5.Height = ModFS.getVSize(AddButton5.Height)
        AddButton6.Height = ModFS.getVSize(AddButton6.Height)
        AddButton7.Height = ModFS.getVSize(AddButton7.Height)
        AddButton1.Width = ModFS.getVSize(AddButton1.Width)
        AddButton2.Width = ModFS.getVSize(AddButton2.Width)
        AddButton3.Width = ModFS.getVSize(AddButton3.Width)
        AddButton4.Width = ModFS.getVSize(AddButton4.Width)
        AddButton5.Width = ModFS.getVSize(AddButton5.Width)
        AddButton6.Width = ModFS.getVSize(AddButton6.Width)
        AddButton7.Width = ModFS.getVSize(AddButton7.Width)
        RSelect.FontSize = ModFS.getVSize(RSelect.FontSize)
        SeparatorPR.Height = ModFS.getVSize(SeparatorPR.Height)
        PRTitle.FontSize = ModFS.getVSize(PRTitle.FontSize)
        PRNotif.FontSize = ModFS.getVSize(PRNotif.FontSize)
        PRSelect.FontSize = ModFS.getVSize(PRSelect.FontSize)
        PRCount.FontSize = ModFS.getVSize(PRCount.FontSize)
        SeparatorAction.Height = ModFS.getVSize(SeparatorAction.Height)

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        SubTitle.Opacity = 0
        ' Everything starts at opacity 0 and is revealed later by ModFS.A_ShowUI. Only Opacity
        ' changes, not Visibility, so the layout keeps room for these elements while they are
        ' hidden.
        AddButton1.Opacity = 0
        AddButton2.Opacity = 0
        AddButton3.Opacity = 0
        AddButton4.Opacity = 0
        AddButton5.Opacity = 0
        AddButton6.Opacity = 0
        AddButton7.Opacity = 0
        RSelect.Opacity = 0
        SeparatorPR.Opacity = 0
        PRNotif.Opacity = 0
        PRTitle.Opacity = 0
        PRSelect.Opacity = 0
        PRCount.Opacity = 0
        SeparatorAction.Opacity = 0

        ' Handlers are found by name through ActionPanel's default indexer. Both the "Exit" entry
        ' and the "Close" entry are subscribed below.
        Me.ActionPanel.initActions(New String() {"Exit"}, True)
        AddHandler Me.ActionPanel("Exit").Click, Sub()
                                                     ModFS.GlobalMainWindow.SetVisibleAbout(False)
                                                 End Sub
        ' Close removes this panel from the host grid and cuts the breadcrumb in OptionTop_Path at
        ' its last " >>". For example, "Options >> Add" becomes "Options". The text must contain
        ' that marker, because LastIndexOf gives -1 otherwise and Remove(-1) throws.
        AddHandler Me.ActionPanel("Close").Click, Sub()
                                                      ModFS.GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
                                                      Dim CloseS As String = ModFS.GlobalMainWindow.OptionTop_Path.Text
                                                      ModFS.GlobalMainWindow.OptionTop_Path.Text = CloseS.Remove(CloseS.LastIndexOf(" >>"))
                                                  End Sub
    End Sub
    ''' <summary>
    ''' LoadR picks a section button to open after the counts arrive: 0 means none, 1 to 6 map to
    ''' buttons 1 to 6, and any other value falls to button 7 through Case Else. LoadPR is kept in
    ''' firstLoadPR and compared with subsection numbers while RButton_MouseDown builds that
    ''' section.
    ''' </summary>
    Public Sub InitAdd(Optional LoadR As Byte = 0, Optional LoadPR As Byte = 0)
        firstLoadPR = LoadPR
        ' Dispatcher.Invoke runs synchronously on the UI thread, so the status message is visible
        ' before the worker is queued.
        Dispatcher.Invoke(Sub()
                              ModFS.GlobalDownMessageEl.SetMessage("AddMaterials", "Загрузка...", 10, 235, 255, 240)
                          End Sub)
        ' The server calls run on a thread-pool thread so the window stays responsive. Every
        ' access to a WPF element inside it is marshalled back through Dispatcher.Invoke.
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   ' Without authorization no request is sent. The
                                                   ' explanation goes into SubTitle and RPanel is
                                                   ' collapsed, so the section buttons are never shown
                                                   ' or clicked.
                                                   If ModFS.UserClient.AutorizationStatus = False Then
                                                       Dispatcher.Invoke(Sub()
                                                                             SubTitle.Text = "Для добавления новых материалов необходима авторизация и соединение с сервером!"
                                                                             SubTitle.Opacity = 1
                                                                             ModFS.GlobalDownMessageEl.RemoveMessage("AddMaterials")
                                                                             RPanel.Visibility = Visibility.Collapsed
                                                                         End Sub)
                                                   Else
                                                       Dispatcher.Invoke(Sub()
                                                                             SubTitle.Opacity = 1
                                                                         End Sub)

                                                       Dim ErrorCode As Byte = 0
                                                       ' Maps section number 1 to 7 to the count text
                                                       ' returned by the server.
                                                       Dim DataM As New Collections.Concurrent.ConcurrentDictionary(Of Byte, String)
                                                       Dim LoadUDTCP As LoadUpdTCP = Nothing
                                                       ' The LoadUpdTCP object is created on the UI thread.
                                                       ' Because Invoke is synchronous, the captured
                                                       ' variable already holds it when the worker goes on
                                                       ' to use it below.
                                                       Dispatcher.Invoke(Sub()
                                                                             LoadUDTCP = New LoadUpdTCP()
                                                                         End Sub)
                                                       ' One query object is reused for all seven requests:
                                                       ' the user id, subsection "0" and section "1". Only
                                                       ' "Раздел" changes between calls.
                                                       LoadUDTCP.DataQuery.TryAdd("Пользователь", ModFS.UserClient.myID.ToString)
                                                       LoadUDTCP.DataQuery.TryAdd("Подраздел", "0")
                                                       LoadUDTCP.DataQuery.TryAdd("Раздел", "1")
                                                       ' Seven requests are sent one after another. After
                                                       ' each success the count is stored under i and the
                                                       ' section parameter moves to i + 1, so request i
                                                       ' asks about section i. The first failure shows
                                                       ' error 17, clears the status and ends the whole
                                                       ' worker, which leaves every section button hidden.
                                                       For i = 1 To 7
                                                           If LoadUDTCP.SendQuery("getCountMeta") = False Then
                                                               Dim ErrText2 As String = LoadUDTCP.ErrData
                                                               Dispatcher.Invoke(Sub()
                                                                                     ModFS.GlobalMessageEl.ShowMessage("Ошибка 17: Не удалось получить количество материалов с сервера. Причина - " & ErrText2, "Ошибка FS Visio", 1, 0, "", 0)
                                                                                 End Sub)
                                                               Dispatcher.Invoke(Sub()
                                                                                     ModFS.GlobalDownMessageEl.RemoveMessage("AddMaterials")
                                                                                 End Sub)
                                                               Exit Sub
                                                           Else
                                                               DataM.TryAdd(i, LoadUDTCP.InDataHash("Количество"))
                                                               LoadUDTCP.DataQuery("Раздел") = (i + 1).ToString
                                                           End If
                                                       Next
                                                       ' Makes sure each key from 1 to 7 exists before the
                                                       ' indexed reads below. DataM(n) would throw
                                                       ' KeyNotFoundException for a missing key.
                                                       For i = 1 To 7
                                                           If DataM.ContainsKey(i) = False Then
                                                               DataM.TryAdd(i, "0")
                                                           End If
                                                       Next
                                                       Dim TextBTemp As String = ""
                                                       Dispatcher.Invoke(Sub()
                                                                             TextBTemp = AddButton1.myTitle.Text
                                                                         End Sub)
                                                       ' The buttons are revealed one at a time in the
                                                       ' order 1, 5, 2, 6, 3, 7, 4. Each gets its count
                                                       ' text and a 0.3 fade, with 80 ms between buttons.
                                                       Dispatcher.Invoke(Sub()
                                                                             AddButton1.myCountItem.Text = DataM(1)
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ModFS.A_ShowUI(AddButton1, 0.3, -1)
                                                                         End Sub)
                                                       ' The pause runs on the worker thread, so the UI
                                                       ' thread keeps animating the fade that was just
                                                       ' started.
                                                       Threading.Thread.Sleep(80)
                                                       Dispatcher.Invoke(Sub()
                                                                             TextBTemp = AddButton5.myTitle.Text
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             AddButton5.myCountItem.Text = DataM(5)
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ModFS.A_ShowUI(AddButton5, 0.3, -1)
                                                                         End Sub)
                                                       Threading.Thread.Sleep(80)
                                                       Dispatcher.Invoke(Sub()
                                                                             TextBTemp = AddButton2.myTitle.Text
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             AddButton2.myCountItem.Text = DataM(2)
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ModFS.A_ShowUI(AddButton2, 0.3, -1)
                                                                         End Sub)
                                                       Threading.Thread.Sleep(80)
                                                       Dispatcher.Invoke(Sub()
                                                                             TextBTemp = AddButton6.myTitle.Text
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             AddButton6.myCountItem.Text = DataM(6)
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ModFS.A_ShowUI(AddButton6, 0.3, -1)
                                                                         End Sub)
                                                       Threading.Thread.Sleep(80)
                                                       Dispatcher.Invoke(Sub()
                                                                             TextBTemp = AddButton3.myTitle.Text
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             AddButton3.myCountItem.Text = DataM(3)
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ModFS.A_ShowUI(AddButton3, 0.3, -1)
                                                                         End Sub)
                                                       Threading.Thread.Sleep(80)
                                                       Dispatcher.Invoke(Sub()
                                                                             TextBTemp = AddButton7.myTitle.Text
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             AddButton7.myCountItem.Text = DataM(7)
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ModFS.A_ShowUI(AddButton7, 0.3, -1)
                                                                         End Sub)
                                                       Threading.Thread.Sleep(80)
                                                       Dispatcher.Invoke(Sub()
                                                                             TextBTemp = AddButton4.myTitle.Text
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             AddButton4.myCountItem.Text = DataM(4)
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ModFS.A_ShowUI(AddButton4, 0.3, -1)
                                                                         End Sub)
                                                       ' The status message is removed here only when no
                                                       ' section is to be opened. Otherwise a click on the
                                                       ' chosen button is simulated with Nothing as the
                                                       ' event arguments, which RButton_MouseDown never
                                                       ' reads, and that method's worker removes the status
                                                       ' when it finishes.
                                                       If LoadR = 0 Then
                                                           Dispatcher.Invoke(Sub()
                                                                                 ModFS.GlobalDownMessageEl.RemoveMessage("AddMaterials")
                                                                             End Sub)
                                                       Else
                                                           Select Case LoadR
                                                               Case 1
                                                                   Dispatcher.Invoke(Sub()
                                                                                         RButton_MouseDown(AddButton1, Nothing)
                                                                                     End Sub)
                                                               Case 2
                                                                   Dispatcher.Invoke(Sub()
                                                                                         RButton_MouseDown(AddButton2, Nothing)
                                                                                     End Sub)
                                                               Case 3
                                                                   Dispatcher.Invoke(Sub()
                                                                                         RButton_MouseDown(AddButton3, Nothing)
                                                                                     End Sub)
                                                               Case 4
                                                                   Dispatcher.Invoke(Sub()
                                                                                         RButton_MouseDown(AddButton4, Nothing)
                                                                                     End Sub)
                                                               Case 5
                                                                   Dispatcher.Invoke(Sub()
                                                                                         RButton_MouseDown(AddButton5, Nothing)
                                                                                     End Sub)
                                                               Case 6
                                                                   Dispatcher.Invoke(Sub()
                                                                                         RButton_MouseDown(AddButton6, Nothing)
                                                                                     End Sub)
                                                               Case Else
                                                                   Dispatcher.Invoke(Sub()
                                                                                         RButton_MouseDown(AddButton7, Nothing)
                                                                                     End Sub)
                                                           End Select
                                                       End If
                                                   End If
                                               End Sub)
    End Sub
    ''' <summary>
    ''' Becomes True once the subsection area has been faded in, so later section clicks do not
    ''' replay that animation. It is set from the worker thread.
    ''' </summary>
    Dim rCheck As Boolean = False
    ''' <summary>
    ''' Handles all seven section buttons. While loadLock is True the click is dropped, not queued.
    ''' The "Design" title is refused with an information message, and the lock is released again
    ''' straight away.
    ''' </summary>
    Private Sub RButton_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles AddButton1.MouseDown, AddButton5.MouseDown, AddButton2.MouseDown, AddButton6.MouseDown, AddButton3.MouseDown, AddButton7.MouseDown, AddButton4.MouseDown
        If loadLock = False Then
            Dispatcher.Invoke(Sub()
                                  ModFS.GlobalDownMessageEl.SetMessage("AddMaterials", "Загружаем подразделы...", 10, 235, 255, 240)
                              End Sub)
            ' Taken here on the UI thread and released on the worker after the last subsection
            ' button is built. This keeps a second section click from rebuilding PRPanel while it
            ' is still being filled.
            loadLock = True

            ' Exact, case-sensitive comparison with the title text shown on the button.
            If CType(sender, Button_AddMaterialsEl).myTitle.Text = "Design" Then
                ModFS.GlobalMessageEl.ShowMessage("В текущей версии нельзя добавить материал в данный раздел.", "Информация FS Visio", 2, 0, "", 0)
                ModFS.GlobalDownMessageEl.RemoveMessage("AddMaterials")
                loadLock = False
                Exit Sub
            End If
            ' selectR holds the section's display title. ModFS.getNumRorPR(selectR, "") turns it
            ' into the section number used both for the query and for filtering
            ' GlobalPodrazdelsData. selectColor is passed on to the subsection buttons.
            selectR = CType(sender, Button_AddMaterialsEl).myTitle.Text
            selectColor = CType(sender, Button_AddMaterialsEl).ColorEl
            RSelect.Text = "Выбран раздел """ & selectR & """"

            ' Resets the subsection state of the previous section. prCheck goes back to False so
            ' the next subsection click fades PRSelect in again, the count and selection texts are
            ' hidden, and any open editor is removed.
            prCheck = False
            PRCount.Opacity = 0
            PRSelect.Opacity = 0
            MaterialsStack.Children.Clear()
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       If rCheck = False Then
                                                           Dispatcher.Invoke(Sub()
                                                                                 ModFS.A_ShowUI(SeparatorPR, 0.5, -1)
                                                                                 ModFS.A_ShowUI(PRTitle, 0.5, -1)
                                                                                 ModFS.A_ShowUI(PRNotif, 0.5, -1)
                                                                                 ModFS.A_ShowUI(RSelect, 0.5, -1)
                                                                             End Sub)
                                                           rCheck = True
                                                       End If
                                                       ' Clears the previous section's subsection buttons
                                                       ' before the new ones are built.
                                                       Dispatcher.Invoke(Sub()
                                                                             PRPanel.Children.Clear()
                                                                         End Sub)
                                                       ' Unlike InitAdd, this query object is built
                                                       ' directly on the worker thread. Its "Подраздел"
                                                       ' value is replaced for each subsection in the loop.
                                                       Dim LCTCP As New LoadUpdTCP()
                                                       LCTCP.DataQuery.TryAdd("Пользователь", ModFS.UserClient.myID.ToString)
                                                       LCTCP.DataQuery.TryAdd("Раздел", ModFS.getNumRorPR(selectR, "").ToString)
                                                       LCTCP.DataQuery.TryAdd("Подраздел", "")
                                                       ' Goes through the subsections of the chosen section
                                                       ' in the order of GlobalPodrazdelsData. OfType skips
                                                       ' entries of any other type, and getNumRorPR is
                                                       ' evaluated again for each element inside Where.
                                                       For Each thisPR As ModFS.GlobalPodrazdelStructure In ModFS.GlobalPodrazdelsData.OfType(Of ModFS.GlobalPodrazdelStructure).Where(Function(p) p.Razdel = ModFS.getNumRorPR(selectR, ""))
                                                           Dim TempNewButton As Button_AddMaterialsEl = Nothing

                                                           ' The button is a WPF element, so it is constructed
                                                           ' on the UI thread. It receives the subsection name
                                                           ' as its Title and the colour of the chosen section.
                                                           Dispatcher.Invoke(Sub()
                                                                                 TempNewButton = New Button_AddMaterialsEl() With {.Title = thisPR.NamePR, .Margin = New Thickness(10, 5, 10, 0), .ColorEl = selectColor}
                                                                             End Sub)
                                                           AddHandler TempNewButton.MouseDown, AddressOf PRButton_MouseDown
                                                           LCTCP.DataQuery("Подраздел") = thisPR.Number.ToString
                                                           ' A failed count request shows error 17 but does not
                                                           ' stop the loop. That button shows "0" and the
                                                           ' remaining subsections are still queried, so
                                                           ' several failures produce one message each.
                                                           If LCTCP.SendQuery("getCountMeta") = False Then
                                                               Dim ErrText2 As String = LCTCP.ErrData
                                                               Dispatcher.Invoke(Sub()
                                                                                     ModFS.GlobalMessageEl.ShowMessage("Ошибка 17: Не удалось получить количество материалов с сервера. Причина - " & ErrText2, "Ошибка FS Visio", 1, 0, "", 0)
                                                                                 End Sub)
                                                               Dispatcher.Invoke(Sub()
                                                                                     TempNewButton.myCountItem.Text = "0"
                                                                                 End Sub)
                                                           Else
                                                               Dispatcher.Invoke(Sub()
                                                                                     TempNewButton.myCountItem.Text = LCTCP.InDataHash("Количество")
                                                                                 End Sub)
                                                           End If
                                                           ' Each button is added and faded in as soon as its
                                                           ' count is known, with an 80 ms pause before the
                                                           ' next one.
                                                           Dispatcher.Invoke(Sub()
                                                                                 PRPanel.Children.Add(TempNewButton)
                                                                                 ModFS.A_ShowUI(TempNewButton, 0.3, 0)
                                                                             End Sub)
                                                           Threading.Thread.Sleep(80)
                                                           ' Matches LoadPR against the subsection Number right
                                                           ' after that button is added, so the editor opens
                                                           ' while the later buttons are still being built. For
                                                           ' example, InitAdd(2, 5) opens section 2 and then
                                                           ' the subsection numbered 5.
                                                           If firstLoadPR = thisPR.Number Then
                                                               firstLoadPR = 0
                                                               ' PRButton_MouseDown does nothing while loadLock is
                                                               ' True, so the lock is released on the UI thread for
                                                               ' the automatic open only and then taken again.
                                                               Dispatcher.Invoke(Sub()
                                                                                     loadLock = False
                                                                                     PRButton_MouseDown(TempNewButton, Nothing)
                                                                                     loadLock = True
                                                                                 End Sub)
                                                           End If
                                                       Next
                                                       ' The lock is released only after every subsection
                                                       ' button is built.
                                                       loadLock = False
                                                       Dispatcher.Invoke(Sub()
                                                                             ModFS.GlobalDownMessageEl.RemoveMessage("AddMaterials")
                                                                         End Sub)
                                                   End Sub)
        End If
    End Sub
    ''' <summary>
    ''' True once PRSelect has been faded in for the current section. Every section click resets it.
    ''' </summary>
    Private prCheck As Boolean = False
    ''' <summary>
    ''' selectR and selectPR hold the titles of the chosen section and subsection.
    ''' PRButton_MouseDown turns them into numbers with getNumRorPR and compares them as
    ''' "section-subsection".
    ''' </summary>
    Private selectR As String
    Private selectPR As String
    Private selectColor As Byte
    ''' <summary>
    ''' Attached to each subsection button when it is built. It is also called directly for the
    ''' automatic open and after a save. The name is read from Title, while section buttons are
    ''' identified by myTitle.Text.
    ''' </summary>
    Private Sub PRButton_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If loadLock = False Then
            selectPR = CType(sender, Button_AddMaterialsEl).Title
            PRSelect.Text = "Выбран подраздел """ & selectPR & """"
            ' The count shown is copied from the clicked button's myCountItem at the moment of the
            ' click.
            PRCount.Text = "Количество ваших материалов в подразделе - " & CType(sender, Button_AddMaterialsEl).myCountItem.Text

            ' MaterialsStack holds at most one editor; opening a subsection replaces the one
            ' before.
            MaterialsStack.Children.Clear()
            If prCheck = False Then
                ModFS.A_ShowUI(PRSelect, 0.5, -1)
                prCheck = True
            End If
            ModFS.A_ShowUI(PRCount, 0.5, 0)

            ' A new MaterialDirector is made for each open. CreateNew receives the section number
            ' and the subsection number, and its result is placed in MaterialsStack. CommonElFull
            ' is used right afterwards, so it must already be set when CreateNew returns.
            Dim NewMDirector As New MaterialDirector
            MaterialsStack.Children.Add(NewMDirector.CreateNew(ModFS.getNumRorPR(selectR, ""), ModFS.getNumRorPR(selectR, selectPR)))
            ' For the exact pair "Books" and "Юмор", OnMaterialAdded runs as soon as
            ' AddMaterialComplete is raised. For every other pair, that event only attaches a
            ' SaveButton.Click handler, so the counters rise on a later SaveButton click. Each
            ' further raise of AddMaterialComplete attaches one more such handler.
            If selectR & "-" & selectPR = "Books-Юмор" Then
                AddHandler NewMDirector.CommonElFull.AddMaterialComplete, Sub()
                                                                              OnMaterialAdded()
                                                                          End Sub
            Else
                AddHandler NewMDirector.CommonElFull.AddMaterialComplete, Sub()
                                                                              AddHandler NewMDirector.CommonElFull.SaveButton.Click, Sub()
                                                                                                                                         OnMaterialAdded()
                                                                                                                                     End Sub
                                                                          End Sub
            End If
            ' Fades the editor in, then scrolls so the subsection count line is on screen.
            ModFS.A_ShowUI(NewMDirector.CommonElFull, 0.5, 0)
            PRCount.BringIntoView()
        End If
    End Sub

    ''' <summary>
    ''' Adds one to the count of the section button whose myTitle.Text equals selectR and to the
    ''' subsection button whose Title equals selectPR, for example "12" becomes "13". It then
    ''' reopens that subsection, which swaps in a fresh, empty editor. Both panels must hold only
    ''' Button_AddMaterialsEl items with numeric count text, since the typed loops and CInt throw
    ''' otherwise.
    ''' </summary>
    Private Sub OnMaterialAdded()
        Dispatcher.Invoke(Sub()
                              For Each thisPR As Button_AddMaterialsEl In RPanel.Children
                                  If thisPR.myTitle.Text = selectR Then
                                      thisPR.myCountItem.Text = CInt(thisPR.myCountItem.Text) + 1
                                      Exit For
                                  End If
                              Next
                              For Each thisPR As Button_AddMaterialsEl In PRPanel.Children
                                  If thisPR.Title = selectPR Then
                                      thisPR.myCountItem.Text = CInt(thisPR.myCountItem.Text) + 1
                                      PRCount.Text = "Количество ваших материалов в подразделе - " & thisPR.myCountItem.Text
                                      ' Reopening goes through PRButton_MouseDown, so it has no
                                      ' effect while a section load holds loadLock.
                                      PRButton_MouseDown(thisPR, Nothing)
                                      Exit For
                                  End If
                              Next
                          End Sub)
    End Sub
    ''' <summary>
    ''' True from an accepted section click until all of its subsection buttons are built. While it
    ''' is True, both RButton_MouseDown and PRButton_MouseDown return without doing anything.
    ''' </summary>
    Private loadLock As Boolean = False
End Class
