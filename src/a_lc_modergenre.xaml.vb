' Moderation panel for the menu categories (genres) of one section and one subsection. Init checks
' the user's privilege, fades in the seven section buttons and can open a section on its own.
' Picking a section runs ViewRPanel on a pool thread to build the subsection buttons. Picking a
' subsection runs ViewPRPanel, which asks the server for the current categories and then for user
' proposals, and fills two stacks. All UI work goes through Dispatcher.Invoke, and the loadLock
' flag, set by the click handlers and cleared by the worker, keeps these loads from overlapping.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class A_LC_ModerGenre
    ''' <summary>
    ''' Number of a subsection to open once, after the section's subsection buttons are built. Zero
    ''' means none, unless some subsection is numbered 0.
    ''' </summary>
    Dim firstLoadPR As Byte

    ''' <summary>
    ''' Title of the chosen section. It is shown to the user and is also the key passed to
    ''' ModFS.getNumRorPR to get section and subsection numbers for the filter and the server
    ''' queries.
    ''' </summary>
    Dim selectR As String
    Dim selectPR As String
    ''' <summary>
    ''' Colour code of the chosen section button, copied to each subsection button built for it.
    ''' </summary>
    Dim selectColor As Byte
    ''' <summary>
    ''' Set once the section-level elements (separator, subsection title, selection text) have been
    ''' faded in; they stay visible afterwards.
    ''' </summary>
    Dim rCheck As Boolean = False
    ''' <summary>
    ''' Whether PRSelect and GenresStack are shown for the current section. It is reset on every
    ''' section pick because those two are hidden again then.
    ''' </summary>
    Dim prCheck As Boolean = False
    ''' <summary>
    ''' Busy flag shared by the UI thread and pool threads. While it is set, section and subsection
    ''' clicks are ignored. The worker that finishes the load clears it.
    ''' </summary>
    Dim loadLock As Boolean = False

    Public Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Fonts and sizes are scaled through ModFS.getVSize so the layout follows the
        ' application's view scale.
        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
        tb2.FontSize = ModFS.getVSize(tb2.FontSize)
        tb3.FontSize = ModFS.getVSize(tb3.FontSize)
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
        PRSelect.FontSize = ModFS.getVSize(PRSelect.FontSize)
        SeparatorAction.Height = ModFS.getVSize(SeparatorAction.Height)
        CurrentGStack.MinWidth = ModFS.getVSize(CurrentGStack.MinWidth)
        NewGStack.MinWidth = ModFS.getVSize(NewGStack.MinWidth)

        ' Everything below starts transparent and is revealed later with ModFS.A_ShowUI fade-ins.
        SubTitle.Opacity = 0
        AddButton1.Opacity = 0
        AddButton2.Opacity = 0
        AddButton3.Opacity = 0
        AddButton4.Opacity = 0
        AddButton5.Opacity = 0
        AddButton6.Opacity = 0
        AddButton7.Opacity = 0
        RSelect.Opacity = 0
        SeparatorPR.Opacity = 0
        PRTitle.Opacity = 0
        PRSelect.Opacity = 0
        GenresStack.Opacity = 0
        SeparatorAction.Opacity = 0

        ActionPanel.initActions({"Exit"}, True)
        AddHandler ActionPanel("Exit").Click,
            Sub()
                ' Exit hides the whole view through the main window.
                ModFS.GlobalMainWindow.SetVisibleAbout(False)
            End Sub
        AddHandler ActionPanel("Close").Click,
            Sub()
                ' Close detaches this control from the host grid and drops the last breadcrumb
                ' step. For example, "A >> B" becomes "A". The path text must contain " >>".
                ModFS.GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
                Dim currentPath As String = ModFS.GlobalMainWindow.OptionTop_Path.Text
                ModFS.GlobalMainWindow.OptionTop_Path.Text = currentPath.Remove(currentPath.LastIndexOf(" >>"))
            End Sub
    End Sub

    ''' <summary>
    ''' LoadR picks a section to open at once (0 means none). LoadPR is kept in firstLoadPR so
    ''' ViewRPanel can then open that subsection too.
    ''' </summary>
    Public Sub Init(Optional LoadR As Byte = 0, Optional LoadPR As Byte = 0)
        firstLoadPR = LoadPR

        Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ModerGenre", "Загрузка...", 10, 235, 255, 240))
        ThreadPool.QueueUserWorkItem(Sub()
                                         ' Users below privilege 30 get only a notice; the section
                                         ' panel is collapsed and nothing else loads.
                                         If ModFS.UserClient.myPrivilegies < 30 Then
                                             Me.Dispatcher.Invoke(Sub()
                                                                      SubTitle.Text = "У вас нет прав для изменения элементов меню!"
                                                                      SubTitle.Opacity = 1
                                                                      ModFS.GlobalDownMessageEl.RemoveMessage("ModerGenre")
                                                                      RPanel.Visibility = Visibility.Collapsed
                                                                  End Sub)
                                             Exit Sub
                                         End If

                                         Me.Dispatcher.Invoke(Sub() SubTitle.Opacity = 1)
                                         Dim NewThisRP As String = ""

                                         ' Section buttons fade in one after another in the order
                                         ' 1,5,2,6,3,7,4, with 80 ms between them, so the reveal
                                         ' takes about half a second.
                                         Me.Dispatcher.Invoke(Sub() ModFS.A_ShowUI(AddButton1, 0.3, -1))
                                         Thread.Sleep(80)
                                         Me.Dispatcher.Invoke(Sub() ModFS.A_ShowUI(AddButton5, 0.3, -1))
                                         Thread.Sleep(80)
                                         Me.Dispatcher.Invoke(Sub() ModFS.A_ShowUI(AddButton2, 0.3, -1))
                                         Thread.Sleep(80)
                                         Me.Dispatcher.Invoke(Sub() ModFS.A_ShowUI(AddButton6, 0.3, -1))
                                         Thread.Sleep(80)
                                         Me.Dispatcher.Invoke(Sub() ModFS.A_ShowUI(AddButton3, 0.3, -1))
                                         Thread.Sleep(80)
                                         Me.Dispatcher.Invoke(Sub() ModFS.A_ShowUI(AddButton7, 0.3, -1))
                                         Thread.Sleep(80)
                                         Me.Dispatcher.Invoke(Sub() ModFS.A_ShowUI(AddButton4, 0.3, -1))

                                         ' With no preselection the loading message can go now.
                                         ' Otherwise the simulated click below takes over the
                                         ' message and the lock.
                                         If LoadR = 0 Then
                                             Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ModerGenre"))
                                         Else
                                             ' Values 1 to 6 map to their buttons, and any other
                                             ' nonzero value opens AddButton7. For example, LoadR
                                             ' = 9 opens AddButton7.
                                             Select Case LoadR
                                                 Case 1
                                                     ' Nothing is passed as event args; the handler never
                                                     ' reads e.
                                                     Me.Dispatcher.Invoke(Sub() RButton_MouseDown(AddButton1, Nothing))
                                                 Case 2
                                                     Me.Dispatcher.Invoke(Sub() RButton_MouseDown(AddButton2, Nothing))
                                                 Case 3
                                                     Me.Dispatcher.Invoke(Sub() RButton_MouseDown(AddButton3, Nothing))
                                                 Case 4
                                                     Me.Dispatcher.Invoke(Sub() RButton_MouseDown(AddButton4, Nothing))
                                                 Case 5
                                                     Me.Dispatcher.Invoke(Sub() RButton_MouseDown(AddButton5, Nothing))
                                                 Case 6
                                                     Me.Dispatcher.Invoke(Sub() RButton_MouseDown(AddButton6, Nothing))
                                                 Case Else
                                                     Me.Dispatcher.Invoke(Sub() RButton_MouseDown(AddButton7, Nothing))
                                             End Select
                                             LoadR = 0
                                         End If
                                     End Sub)
    End Sub

    '   GLOBAL
    Private Sub RButton_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles AddButton1.MouseDown, AddButton5.MouseDown, AddButton2.MouseDown, AddButton6.MouseDown, AddButton3.MouseDown, AddButton7.MouseDown, AddButton4.MouseDown
        ' A click during a running load is dropped, not queued.
        If loadLock Then Exit Sub

        Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ModerGenre", "Загружаем подразделы...", 10, 235, 255, 240))

        loadLock = True

        ' The "Design" section is refused with a list of the editable places. The lock and the
        ' message are released here because no worker is started.
        If DirectCast(sender, Button_ModerGenreEl).myTitle.Text = "Design" Then
            ModFS.GlobalMessageEl.ShowMessage("В текущей версии нельзя изменять меню в данном разделе." &
                                              vbCrLf & "Доступны:" &
                                              vbCrLf & "Music > Lossless" &
                                              vbCrLf & "Books > Юмор" &
                                              vbCrLf & "X-Files > Фильмы" &
                                              vbCrLf & "X-Files > Мультфильмы" &
                                              vbCrLf & "Soft > Программы" &
                                              vbCrLf & "Soft > Образы систем" &
                                              vbCrLf & "Picture > 3D модели" &
                                              vbCrLf & "Games > Игры на ПК", "Информация FS Visio", 2, 0, "", 0)
            ModFS.GlobalDownMessageEl.RemoveMessage("ModerGenre")
            loadLock = False
            Exit Sub
        End If
        ' The section title text doubles as the lookup key for getNumRorPR, so the button captions
        ' must match the names that function knows.
        selectR = DirectCast(sender, Button_ModerGenreEl).myTitle.Text
        selectColor = DirectCast(sender, Button_ModerGenreEl).ColorEl
        RSelect.Text = "Выбран раздел """ & selectR & """"


        ' Subsection details from the previous section are hidden and will fade in again on the
        ' next subsection pick.
        prCheck = False
        PRSelect.Opacity = 0
        GenresStack.Opacity = 0
        ' The lock stays set; ViewRPanel clears it once the buttons are built or a preselected
        ' subsection has been handed on.
        ThreadPool.QueueUserWorkItem(AddressOf ViewRPanel)
    End Sub

    '   Определение StackPanle-списка для отображение доступных Жанров в выбранном разделе
    Private Sub PRButton_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Same guard as for sections. When ViewRPanel opens a preselected subsection, it clears
        ' the lock first so this check passes.
        If loadLock Then Exit Sub

        loadLock = True
        ' Subsection buttons carry their name in Title, unlike section buttons, which are read
        ' through myTitle.Text.
        selectPR = DirectCast(sender, Button_ModerGenreEl).Title

        PRSelect.Text = "Выбран подраздел """ & selectPR & """"

        If Not prCheck Then
            ModFS.A_ShowUI(PRSelect, 0.5, -1)
            ModFS.A_ShowUI(GenresStack, 0.5, -1)
            prCheck = True
        End If

        ' Child 0 of each stack is kept and everything after it is cleared, so each stack must
        ' already hold at least one child.
        CurrentGStack.Children.RemoveRange(1, CurrentGStack.Children.Count - 1)
        NewGStack.Children.RemoveRange(1, NewGStack.Children.Count - 1)

        ' The lists are cleared before the connection check, so an offline user sees empty lists,
        ' not data from another subsection.
        If Not ModFS.UserClient.ConnectStatus Then
            ModFS.GlobalMessageEl.ShowMessage("Изменение элементов меню невозможна. Трубуется подключение к серверу AMETHYST.", "Ошибка FS Visio", 1, 0, "", 0)
            loadLock = False
            Exit Sub
        End If

        ModFS.GlobalDownMessageEl.SetMessage("ModerGenre", "Получение текущих категорий", 10, 235, 255, 240)

        ' The lock stays set until ViewPRPanel ends.
        ThreadPool.QueueUserWorkItem(AddressOf ViewPRPanel)
    End Sub


    '   Создание списка кнопок подразделов
    Private Sub ViewRPanel(stateInfo As Object)
        ' Runs on a pool thread; each UI touch is marshalled through the dispatcher.
        If Not rCheck Then
            Me.Dispatcher.Invoke(Sub()
                                     ModFS.A_ShowUI(SeparatorPR, 0.5, -1)
                                     ModFS.A_ShowUI(PRTitle, 0.5, -1)
                                     ModFS.A_ShowUI(RSelect, 0.5, -1)
                                 End Sub)
            rCheck = True
        End If
        Me.Dispatcher.Invoke(Sub() PRPanel.Children.Clear())

        Dim firstLoaded As Boolean = False

        ' Only subsections whose Razdel equals the chosen section's number are listed.
        For Each thisPR In ModFS.GlobalPodrazdelsData.OfType(Of ModFS.GlobalPodrazdelStructure).Where(Function(podrazdel) podrazdel.Razdel = ModFS.getNumRorPR(selectR, ""))
            Dim thisButton As Button_ModerGenreEl = Nothing
            ' The button is created inside Dispatcher.Invoke because WPF elements belong to the
            ' thread that creates them and this method runs off that thread.
            Me.Dispatcher.Invoke(Sub() thisButton = New Button_ModerGenreEl With {.Margin = New Thickness(10, 5, 10, 5), .Title = thisPR.NamePR, .ColorEl = selectColor})
            AddHandler thisButton.MouseDown, AddressOf PRButton_MouseDown

            Me.Dispatcher.Invoke(Sub()
                                     PRPanel.Children.Add(thisButton)
                                     ModFS.A_ShowUI(thisButton, 0.3, 0)
                                 End Sub)
            ' The 80 ms pause staggers the fade-in of the buttons.
            Thread.Sleep(80)
            ' Matching the requested subsection opens it once: firstLoadPR is zeroed so later
            ' section picks don't reopen it. The lock is cleared so the simulated click is
            ' accepted, and the loop goes on adding the remaining buttons.
            If firstLoadPR = thisPR.Number Then
                firstLoadPR = 0
                loadLock = False
                firstLoaded = True
                Me.Dispatcher.Invoke(Sub() PRButton_MouseDown(thisButton, Nothing))
            End If
        Next
        ' With no subsection opened, this worker ends the load itself. Otherwise the subsection
        ' load now owns the lock and the message.
        If Not firstLoaded Then
            loadLock = False
            Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ModerGenre"))
        End If
    End Sub

    '   Получение списка Текущих и Предлагаемых
    Private Sub ViewPRPanel(stateInfo As Object)
        Try
            Dim ListSQuery As LoadUpdTCP = Nothing

            Me.Dispatcher.Invoke(Sub() ListSQuery = New LoadUpdTCP)
            ' The current menu is requested with "Дата" set to "0", under the same section and
            ' subsection numbers as the proposal query below.
            ListSQuery.DataQuery.TryAdd("Дата", "0")
            ListSQuery.DataQuery.TryAdd("Раздел", ModFS.getNumRorPR(selectR, "").ToString)
            ListSQuery.DataQuery.TryAdd("Подраздел", ModFS.getNumRorPR(selectR, selectPR).ToString)

            ' A failure here is reported, but the method still goes on to fetch proposals.
            If Not ListSQuery.SendQuery("GetUpdMenu") Then
                Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 17: Не удалось получить элементы меню с сервера. Причина - " & ListSQuery.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
                Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ModerGenre"))
            Else
                ' The count comes back as text, so a zero is checked as the string "0".
                If ListSQuery.InDataHash("Количество") <> "0" Then
                    Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ModerGenre", "Отображение " & ListSQuery.InDataHash("Количество") & " категорий", 250, 235, 255, 240))
                    ' The payload is split on ChrW(3) into records, and each field is read by key.
                    ' A missing key or a bad "Уникальное" value raises an exception that the Catch
                    ' below handles.
                    For Each thisSTR In ModUserClient.getBlockFromMessages(ListSQuery.InDataHash("Данные"), ChrW(3))
                        Me.Dispatcher.Invoke(Sub()
                                                 Dim newGC As New ModerGenre_Current
                                                 ' Each current category gets its own row control
                                                 ' built from the subject, link and unique flag.
                                                 newGC.Init(ModFS.getNumRorPR(selectR, ""), ModFS.getNumRorPR(selectR, selectPR), thisSTR("Тематика"), thisSTR("Связь"), CBool(thisSTR("Уникальное")))

                                                 CurrentGStack.Children.Add(newGC)
                                                 ModFS.A_ShowUI(newGC, 0.3, 0)
                                             End Sub)
                        ' The 40 ms pause staggers the row fade-ins.
                        Thread.Sleep(40)
                    Next

                End If
            End If

            '   Поиск предложений от пользователей
            Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ModerGenre", "Получение новых предложений", 10, 235, 255, 240))
            ' A fresh query object is made for the second request instead of reusing the first
            ' one.
            Me.Dispatcher.Invoke(Sub() ListSQuery = New LoadUpdTCP)
            ListSQuery.DataQuery.TryAdd("Раздел", ModFS.getNumRorPR(selectR, "").ToString)
            ListSQuery.DataQuery.TryAdd("Подраздел", ModFS.getNumRorPR(selectR, selectPR).ToString)

            If Not ListSQuery.SendQuery("GetModerG") Then
                Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 17: Не удалось получить предложения пользователей с сервера. Причина - " & ListSQuery.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
                Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ModerGenre"))
            Else
                '   Получение контента
                If ListSQuery.InDataHash("Количество") = "0" Then
                    Me.Dispatcher.Invoke(Sub()
                                             Dim newTB As New TextBlock
                                             newTB.HorizontalAlignment = HorizontalAlignment.Center
                                             newTB.FontSize = 15
                                             newTB.Text = "Нет предложений от пользователей."
                                             newTB.TextWrapping = TextWrapping.Wrap
                                             newTB.FontFamily = New FontFamily("Georgia")
                                             newTB.Foreground = New SolidColorBrush(Color.FromRgb(160, 160, 160))

                                             NewGStack.Children.Add(newTB)
                                         End Sub)
                Else
                    Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ModerGenre", "Отображение " & ListSQuery.InDataHash("Количество") & " предложений", 250, 235, 255, 240))
                    For Each thisSTR In ModUserClient.getBlockFromMessages(ListSQuery.InDataHash("Данные"), ChrW(3))
                        Me.Dispatcher.Invoke(Sub()
                                                 Dim newGC As New ModerGenre_NewG
                                                 ' CurrentGStack is handed to each proposal row, so
                                                 ' the row has the stack of current categories next
                                                 ' to it.
                                                 newGC.Init(ModFS.getNumRorPR(selectR, ""),
                                                            ModFS.getNumRorPR(selectR, selectPR),
                                                            thisSTR("Название"),
                                                            thisSTR("Связь"),
                                                            CInt(thisSTR("Код пользователя")),
                                                            thisSTR("Имя пользователя"),
                                                            DateTime.FromOADate(Double.Parse(thisSTR("Дата добавления"), ModFS.ICult)).ToString,
                                                            CurrentGStack)

                                                 NewGStack.Children.Add(newGC)
                                                 ModFS.A_ShowUI(newGC, 0.3, 0)
                                             End Sub)
                        Thread.Sleep(40)
                    Next
                End If
            End If

            ' Reached after both requests, even when one of them failed.
            Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ModerGenre"))

        Catch ex As Exception
            ' Any exception is logged to the console, shown to the user, and left as an error note
            ' in the bottom message bar.
            ModFS.Console.WriteConsole("Ошибка 140: Загрузка элементов для редактирования меню подраздела '" & selectPR & "' завершилась с ошибкой. Причина - " & ex.Message, 1, 0)
            Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 140: Загрузка элементов для редактирования меню подраздела '" & selectPR & "' завершилась с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
            Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ModerGenre", "Ошибка!", 3, 255, 180, 180))

        End Try

        ' Runs after both a normal finish and a caught exception, so a failed load does not leave
        ' the panel locked.
        loadLock = False
    End Sub
End Class
