' Builds and maintains the vertical list of menu entries for the chosen section and subsection.
' Init starts a load on a thread-pool worker: MenuDescr_Load fetches the category records from the
' server, MenuSortFunction orders them so each child follows its parent, MenuShow turns them into
' indented MenuEl entries, and MenuCount_Load then fills in item counts. All UI work goes through
' Dispatcher, and the LoadId counter stops an outdated worker from adding entries once a newer
' Init has begun. Clicks set GlobalRPM.Menu, the selection and the page number before raising
' MenuChanged. Right-clicks on parent entries expand or collapse their children with a scale
' animation.
Imports TalmeLin.ModFS
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class MenuPanelEl

    ''' <summary>
    ''' Section number from the last Init that got past the early return; compared with the next
    ''' request to decide whether to reload and whether to clear the list.
    ''' </summary>
    Private OldR As Byte
    ''' <summary>
    ''' Subsection number from the last accepted Init; a value of 0 means only the placeholder entry
    ''' is shown.
    ''' </summary>
    Private OldPR As Byte
    ''' <summary>
    ''' Menu name passed to the last accepted Init; it is stored here and not compared anywhere in
    ''' this class.
    ''' </summary>
    Private OldMenu As String

    Public Event MenuChanged(ByVal NameMenu As String)

    ''' <summary>
    ''' One search-results entry, created once and re-added at the end of every completed load, so
    ''' it keeps a single click handler across reloads.
    ''' </summary>
    Private SearchMenuEl As MenuEl

    ''' <summary>
    ''' Re-entrance guard for OnMenuRightClick; it is set and cleared within one call on the UI
    ''' thread.
    ''' </summary>
    Private LockEnjoy As Boolean = False

    ' Raised on every Init that passes the early return. A worker whose number is no longer
    ' current adds nothing to GeneralStack.
    Private LoadId As Integer
    ''' <summary>
    ''' Set only by the worker of the current load when MenuDescr_Load returns Nothing; it lets the
    ''' next Init for the same section reload instead of returning early.
    ''' </summary>
    Private LoadFailed As Boolean = False

    Public Sub New()
        InitializeComponent()

        ' The top margin separates the search entry from the last category entry above it.
        SearchMenuEl = New MenuEl With {.Margin = New Thickness(0, 10, 0, 0)}
        AddHandler SearchMenuEl.mClick, AddressOf OnMenuClick

    End Sub

    ''' <summary>
    ''' Entry point for showing a section's menu; it may be called from any thread because all list
    ''' changes go through Dispatcher. The real loading happens on a thread-pool worker, so it
    ''' returns before the entries appear.
    ''' </summary>
    Public Sub Init(ByVal R As Byte, ByVal PR As Byte, Optional ByVal SelectedM As String = "")

        ' A repeat call for the same section does nothing unless its last load failed, including
        ' one made while a load for it is still running.
        If PR = OldPR AndAlso R = OldR AndAlso Not LoadFailed Then
            Return
        Else
            ' Taking the new number before queuing the worker means any worker still running for
            ' an earlier call now sees LoadNo <> LoadId and stops adding entries.
            Dim LoadNo As Integer = Interlocked.Increment(LoadId)
            LoadFailed = False
            ' The list is cleared only when R is 0 or the section differs from the last one. A
            ' retry of the same section after a failed load keeps the current children.
            If R = 0 Or Not R = OldR Or Not PR = OldPR Then
                Dispatcher.Invoke(Sub()
                                      GeneralStack.Children.Clear()
                                  End Sub)
            End If

            ' A subsection of 0 means nothing is chosen yet, so one disabled hint entry is shown
            ' and no server request is made.
            If PR = 0 Then

                Dim Default_Enjoy As MenuEl
                Dispatcher.Invoke(Sub()
                                      Default_Enjoy = New MenuEl
                                      Default_Enjoy.Init("Выберите подраздел, наведя курсор на синие лучи выше.", False)
                                      Default_Enjoy.IsEnabled = False
                                      GeneralStack.Children.Add(Default_Enjoy)
                                  End Sub)

                ' The section is recorded before returning, so a repeat call with the same R and
                ' PR 0 hits the early return.
                OldR = R
                OldPR = PR
                OldMenu = SelectedM

                Return
            Else
                ' These are recorded before the worker starts; a second Init for this section made
                ' while the load is still running returns early.
                OldR = R
                OldPR = PR
                OldMenu = SelectedM

                Call ThreadPool.QueueUserWorkItem(Sub()

                                                      ' The null-conditional keeps a failed load as
                                                      ' Nothing; an empty set, which MenuDescr_Load
                                                      ' returns when offline, becomes an empty array and
                                                      ' is shown as zero categories.
                                                      Dim TempMenusData = MenuDescr_Load(R, PR)?.ToArray

                                                      If TempMenusData Is Nothing Then
                                                          ' Only the current load marks a failure, so a stale
                                                          ' worker cannot make a later section reload on its
                                                          ' next Init.
                                                          If LoadNo = LoadId Then LoadFailed = True
                                                          Exit Sub
                                                      End If

                                                      ' The stale check comes after the network call
                                                      ' because that call is the slow part; a newer Init
                                                      ' may have started meanwhile.
                                                      If LoadNo <> LoadId Then
                                                          Exit Sub
                                                      End If

                                                      Try

                                                          Call Dispatcher.Invoke(Sub()
                                                                                     ' Status line showing how many category records
                                                                                     ' arrived, for example "Отображение 12 категорий"
                                                                                     ' for 12 records.
                                                                                     ModFS.GlobalDownMessageEl.SetMessage("PRLoad", "Отображение " & TempMenusData.Count & " категорий", 10, 235, 255, 240)
                                                                                 End Sub)

                                                          ' The three fixed entries are added in one
                                                          ' dispatcher call, so the stale check inside it
                                                          ' stops all three together. Their order (general
                                                          ' entry, favourites, own materials) puts them above
                                                          ' the categories, and the bottom margin of 15 sets
                                                          ' them apart.
                                                          Dispatcher.Invoke(Sub()
                                                                                If LoadNo <> LoadId Then Exit Sub
                                                                                Dim MenuEl As New MenuEl
                                                                                ' The general entry's title comes from GlobalRPM's
                                                                                ' current section and subsection, not from the R and
                                                                                ' PR passed to Init.
                                                                                MenuEl.Init(MFS_getMenuGeneralName(GlobalRPM.Razdel, GlobalRPM.Podrazdel), False)
                                                                                AddHandler MenuEl.mClick, AddressOf OnMenuClick
                                                                                GeneralStack.Children.Add(MenuEl)

                                                                                MenuEl = New MenuEl
                                                                                MenuEl.Init("Избранное", False)
                                                                                AddHandler MenuEl.mClick, AddressOf OnMenuClick
                                                                                GeneralStack.Children.Add(MenuEl)

                                                                                MenuEl = New MenuEl
                                                                                MenuEl.Init("Мои материалы", False)
                                                                                MenuEl.Margin = New Thickness(0, 0, 0, 15)
                                                                                AddHandler MenuEl.mClick, AddressOf OnMenuClick
                                                                                GeneralStack.Children.Add(MenuEl)
                                                                            End Sub)

                                                          ' For this one subsection, top-level categories
                                                          ' (empty "Связь") are first ordered by name length
                                                          ' before grouping. The exchange sort compares each
                                                          ' top-level item with every later top-level item.
                                                          ' For name lengths 5, 3, 8 the first pass swaps 5
                                                          ' and 3, giving 3, 5, 8. Linked items are skipped
                                                          ' and keep their slots until MenuSortFunction
                                                          ' regroups them.
                                                          If getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) = "Мультфильмы" Then

                                                              'СОРТИРОВКА ПО ДЛИННЕ ЕСЛИ Родитель-Родитель
                                                              Dim TempArrayDop = TempMenusData.ToArray
                                                              For i As Integer = 0 To TempArrayDop.Length - 2

                                                                  If String.IsNullOrEmpty(TempArrayDop(i).Item("Связь")) Then

                                                                      For i2 As Integer = i + 1 To TempArrayDop.Length - 1

                                                                          If String.IsNullOrEmpty(TempArrayDop(i2).Item("Связь")) AndAlso TempArrayDop(i).Item("Тематика").Length > TempArrayDop(i2).Item("Тематика").Length Then

                                                                              Dim T = TempArrayDop(i)
                                                                              TempArrayDop(i) = TempArrayDop(i2)
                                                                              TempArrayDop(i2) = T
                                                                          End If
                                                                      Next

                                                                  End If

                                                              Next
                                                              ' Grouping runs after the length sort, so the
                                                              ' top-level order found here is kept and each
                                                              ' parent's children are placed directly after it.
                                                              TempArrayDop = MenuSortFunction(TempArrayDop)

                                                              'ДЛЯ ПОЯВЛЕНИЯ

                                                              Call MenuShow(TempArrayDop, LoadNo)


                                                          Else
                                                              ' Without the length sort, top-level items keep the
                                                              ' order the array came in.
                                                              TempMenusData = MenuSortFunction(TempMenusData)

                                                              'ДЛЯ ПОЯВЛЕНИЯ

                                                              Call MenuShow(TempMenusData, LoadNo)

                                                          End If

                                                          ' The search entry always goes last, after every
                                                          ' category. It is added only while this load is
                                                          ' current, so a stale worker never puts it into a
                                                          ' newer list.
                                                          Call Dispatcher.Invoke(Sub()
                                                                                     If LoadNo = LoadId Then GeneralStack.Children.Add(SearchMenuEl)
                                                                                 End Sub)

                                                          Call Dispatcher.Invoke(Sub()
                                                                                     ' Initialised and collapsed on every load, so search
                                                                                     ' results stay hidden until ShowSearchMenuAndSelect
                                                                                     ' makes the entry visible.
                                                                                     SearchMenuEl.Init("Результаты поиска", False)
                                                                                 End Sub)

                                                          Call Dispatcher.Invoke(Sub()
                                                                                     SearchMenuEl.Visibility = Visibility.Collapsed
                                                                                 End Sub)

                                                          Call Dispatcher.Invoke(Sub()
                                                                                     ModFS.GlobalDownMessageEl.RemoveMessage("PRLoad")
                                                                                 End Sub)


                                                      Catch ex As Exception
                                                          ' Any exception while building the list is logged,
                                                          ' shown in a message box and flagged in the status
                                                          ' line; the count load below still runs.
                                                          ModFS.Console.WriteConsole("Ошибка 141: Отображение меню подраздела '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилась с ошибкой. Причина - " & ex.Message, 1, 0)
                                                          Call Dispatcher.Invoke(Sub()
                                                                                     GlobalMessageEl.ShowMessage("Ошибка 141: Отображение меню подраздела '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилась с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
                                                                                 End Sub)
                                                          Call Dispatcher.Invoke(Sub()
                                                                                     ModFS.GlobalDownMessageEl.SetMessage("PRLoad", "Ошибка!", 3, 255, 180, 180)
                                                                                 End Sub)
                                                      End Try

                                                      'ЗАГРУЖАЕМ КОЛИЧЕСТВО ЭЛЕМЕНТОВ В ПОРЯДОКЕ ОЧЕРЕДИ

                                                      If LoadNo = LoadId Then Call MenuCount_Load(GlobalRPM.Razdel, GlobalRPM.Podrazdel)

                                                  End Sub)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Fetches the category records for one section and subsection. It returns Nothing when the
    ''' server query fails or an exception occurs, and an empty set when the client is not
    ''' connected, so callers can tell "failed" from "nothing to show". Each record is a dictionary
    ''' with keys such as "Тематика", "Связь" and "Родитель".
    ''' </summary>
    Public Function MenuDescr_Load(ByVal Razdel As Byte, ByVal Podrazdel As Byte) As HashSet(Of Collections.Concurrent.ConcurrentDictionary(Of String, String))

        Try

            Dim MenusData As New HashSet(Of Collections.Concurrent.ConcurrentDictionary(Of String, String))

            ' When offline, no query is sent and the empty set created above is returned as a
            ' success.
            If UserClient.ConnectStatus Then

                Call Dispatcher.Invoke(Sub()
                                           GlobalDownMessageEl.SetMessage("PRLoadMenu", "Получение категорий", 250, 235, 255, 240)
                                       End Sub)

                Dim MenuDescr_LoadedTCP As New LoadUpdTCP
                MenuDescr_LoadedTCP.DataQuery.TryAdd("Раздел", Razdel.ToString())
                MenuDescr_LoadedTCP.DataQuery.TryAdd("Подраздел", Podrazdel.ToString())


                ' The section and subsection go as strings under "Раздел" and "Подраздел"; the
                ' "GetUpdMenu" query name selects the server operation.
                If Not MenuDescr_LoadedTCP.SendQuery("GetUpdMenu") Then

                    Call Dispatcher.Invoke(Sub()
                                               GlobalMessageEl.ShowMessage("Ошибка 79: Не удалось получить элементы меню с сервера. Причина - " & MenuDescr_LoadedTCP.ErrData, "Ошибка FS Visio", 1, 0, "", 0)
                                           End Sub)
                    Call Dispatcher.Invoke(Sub()
                                               GlobalDownMessageEl.RemoveMessage("PRLoadMenu")
                                           End Sub)

                    Return Nothing
                Else
                    ' The "Данные" payload holds several records separated by character code 3;
                    ' getBlockFromMessages splits it into one dictionary per record.
                    MenusData = getBlockFromMessages(MenuDescr_LoadedTCP.InDataHash.Item("Данные"), ChrW(3))
                    Call Dispatcher.Invoke(Sub()
                                               GlobalDownMessageEl.RemoveMessage("PRLoadMenu")
                                           End Sub)
                End If

            End If

            Return MenusData

        Catch ex As Exception
            ModFS.Console.WriteConsole("Ошибка 140: Загрузка элементов меню подраздела '" & getNameRorPR(Razdel, Podrazdel) & "' завершилась с ошибкой. Причина - " & ex.Message, 1, 0)
            Call Dispatcher.Invoke(Sub()
                                       GlobalMessageEl.ShowMessage("Ошибка 140: Загрузка элементов меню подраздела '" & getNameRorPR(Razdel, Podrazdel) & "' завершилась с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
                                   End Sub)
            Call Dispatcher.Invoke(Sub()
                                       GlobalDownMessageEl.SetMessage("PRLoadMenu", "Ошибка!", 3, 255, 180, 180)
                                   End Sub)

            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Fetches per-menu item counts from the server and writes them into the matching entries
    ''' already in GeneralStack. It runs on the Init worker thread and waits between updates.
    ''' </summary>
    Sub MenuCount_Load(ByVal Razdel As Byte, ByVal Podrazdel As Byte)
        Try

            Call Dispatcher.Invoke(Sub()
                                       GlobalDownMessageEl.SetMessage("PRLoadCountMenu", "Получение количества элементов", 250, 235, 255, 240)
                                   End Sub)

            Dim AllMenus() As String = {MFS_getMenuGeneralName(Razdel, Podrazdel), "Избранное", "Мои материалы"}

            If UserClient.ConnectStatus Then
                Dim MetaViews_LoadedTCP As New LoadUpdTCP
                MetaViews_LoadedTCP.DataQuery.TryAdd("Раздел", Razdel.ToString())
                MetaViews_LoadedTCP.DataQuery.TryAdd("Подраздел", Podrazdel.ToString())

                ' The reply's InDataHash maps a menu name to its count as a string.
                If Not MetaViews_LoadedTCP.SendQuery("GetCountMetaView") Then

                    Call Dispatcher.Invoke(Sub()
                                               GlobalMessageEl.ShowMessage("Ошибка 81: Не удалось получить количество материалов с сервера. Причина - " & MetaViews_LoadedTCP.ErrData, "Ошибка FS Visio", 1, 0, "", 0)
                                           End Sub)
                    Call Dispatcher.Invoke(Sub()
                                               GlobalDownMessageEl.RemoveMessage("PRLoadCountMenu")
                                           End Sub)
                    Exit Sub
                Else

                    ' Each count is posted with BeginInvoke, so the worker does not wait for the
                    ' UI. The pause of 20 ms after each one spaces the updates out, so the counts
                    ' appear one after another.
                    For Each e In MetaViews_LoadedTCP.InDataHash

                        Call Dispatcher.BeginInvoke(Sub()
                                                        For Each M As MenuEl In GeneralStack.Children.OfType(Of MenuEl)
                                                            ' Names are compared without regard to case. The key
                                                            ' "Все" also matches an entry whose name starts with
                                                            ' "Все ", which covers the general entry built from
                                                            ' MFS_getMenuGeneralName. Only the first matching
                                                            ' entry is updated.
                                                            If M.NameMenu.ToLower = e.Key.ToLower OrElse
                                                                ((e.Key = "Все") AndAlso M.NameMenu.StartsWith("Все ")) Then

                                                                ' CInt converts the server's count string; the
                                                                ' mouse-leave handler is then run on the entry after
                                                                ' its count changes.
                                                                M.Count = CInt(e.Value)

                                                                M.Me_MouseLeave(Nothing, Nothing)
                                                                Exit For
                                                            End If
                                                        Next
                                                    End Sub)


                        System.Threading.Thread.Sleep(20)
                    Next

                    Call Dispatcher.Invoke(Sub()
                                               GlobalDownMessageEl.RemoveMessage("PRLoadCountMenu")
                                           End Sub)
                End If
            Else

                ' When offline, no counts are fetched and only the status line is cleared.
                Call Dispatcher.Invoke(Sub()
                                           GlobalDownMessageEl.RemoveMessage("PRLoadCountMenu")
                                       End Sub)

            End If

        Catch ex As Exception
            ModFS.Console.WriteConsole("Ошибка 1401: Загрузка количества материалов в меню подраздела '" & ModFS.getNameRorPR(ModFS.GlobalRPM.Razdel, ModFS.GlobalRPM.Podrazdel) & "' завершилась с ошибкой. Причина - " & ex.Message, 1, 0)
            Call Dispatcher.Invoke(Sub()
                                       GlobalMessageEl.ShowMessage("Ошибка 1401: Загрузка количества материалов в меню подраздела '" & ModFS.getNameRorPR(ModFS.GlobalRPM.Razdel, ModFS.GlobalRPM.Podrazdel) & "' завершилась с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
                                   End Sub)
            Call Dispatcher.Invoke(Sub()
                                       GlobalDownMessageEl.SetMessage("PRLoadCountMenu", "Ошибка!", 3, 255, 180, 180)
                                   End Sub)
        End Try

    End Sub

    '-------------------------------------ГРУППИРОВКА-----------------------------------

    Function MenuSortFunction(ByVal MenusData() As Concurrent.ConcurrentDictionary(Of String, String), Optional ByVal OldData() As Concurrent.ConcurrentDictionary(Of String, String) = Nothing, Optional Parent As String = "") As Concurrent.ConcurrentDictionary(Of String, String)()
        ' OldData carries the result built so far through the recursion; an empty array starts the
        ' first call.
        If OldData Is Nothing Then
            ReDim OldData(-1)
        End If

        For I = 0 To MenusData.Length - 1

            If String.IsNullOrEmpty(Parent) Then

                If String.IsNullOrEmpty(MenusData(I).Item("Связь")) Then

                    ' "Родитель" is a string converted implicitly to Boolean, so it must hold a
                    ' value such as "True" or "False"; any other text throws.
                    If MenusData(I).Item("Родитель") Then 'Если родитель
                        ' The array grows by one slot per appended record, and the record goes
                        ' into the new last slot.
                        ReDim Preserve OldData(OldData.Length)
                        OldData(OldData.Length - 1) = MenusData(I)

                        ' Recursing right after appending a parent is what places its children
                        ' directly after it.
                        OldData = MenuSortFunction(MenusData, OldData, MenusData(I).Item("Тематика"))
                    Else
                        ReDim Preserve OldData(OldData.Length)
                        OldData(OldData.Length - 1) = MenusData(I)
                    End If

                End If

            Else 'если это дочерний элемент

                ' Every record is scanned again at each level, so children keep their order from
                ' the input array.
                If MenusData(I).Item("Связь") = Parent Then
                    If MenusData(I).Item("Родитель") Then

                        ReDim Preserve OldData(OldData.Length)
                        OldData(OldData.Length - 1) = MenusData(I)
                        OldData = MenuSortFunction(MenusData, OldData, MenusData(I).Item("Тематика"))

                    Else

                        ReDim Preserve OldData(OldData.Length)
                        OldData(OldData.Length - 1) = MenusData(I)

                    End If
                End If

            End If

        Next

        Return OldData

    End Function

    ''' <summary>
    ''' Creates one MenuEl per record in the grouped order and sets its left margin from the
    ''' nesting. MargLeft grows by 10 per nested parent, at most three times (up to 30). Entries are
    ''' added only while LoadNo is still current.
    ''' </summary>
    Private Sub MenuShow(ByVal MenusData() As Concurrent.ConcurrentDictionary(Of String, String), ByVal LoadNo As Integer)

        Dim OldParent As String = ""
        Dim MargLeft As Integer = 0
        Dim MargMaxCount As Byte = 0

        For Each e In MenusData

            ' Each entry is created and initialised on the UI thread, because it is a WPF element
            ' added to GeneralStack.
            Dim MenuEl As MenuEl = Nothing
            Call Dispatcher.Invoke(Sub()
                                       MenuEl = New MenuEl
                                   End Sub)

            Call Dispatcher.Invoke(Sub()
                                       MenuEl.Init(e)
                                   End Sub)

            ' An entry with a Link is a child, so it starts collapsed to zero height;
            ' OnMenuRightClick later animates it open.
            If Not String.IsNullOrEmpty(MenuEl.Link) Then
                Call Dispatcher.Invoke(Sub()
                                           MenuEl.Scaler.ScaleY = 0
                                       End Sub)
            End If

            ' First parent after a reset: for parent A it gets margin 0, OldParent becomes A and
            ' MargLeft becomes 10 for A's children.
            If String.IsNullOrEmpty(OldParent) Then
                If e.Item("Родитель") Then
                    OldParent = e.Item("Тематика")
                    Call Dispatcher.Invoke(Sub()
                                               MenuEl.Margin = New Thickness(MargLeft, 0, 0, 0)
                                           End Sub)
                    If MargMaxCount < 3 Then
                        MargLeft += 10
                        MargMaxCount += 1
                    End If
                End If
            Else
                If e.Item("Родитель") Then

                    ' A parent linked to the current parent is one level deeper. For A then P
                    ' linked to A, P gets margin 10 and MargLeft becomes 20 for P's children.
                    If e.Item("Связь") = OldParent Then
                        OldParent = e.Item("Тематика")
                        Call Dispatcher.Invoke(Sub()
                                                   MenuEl.Margin = New Thickness(MargLeft, 0, 0, 0)
                                               End Sub)
                        If MargMaxCount < 3 Then
                            MargLeft += 10
                            MargMaxCount += 1
                        End If

                    Else
                        ' A parent not linked to the current parent becomes the new current parent
                        ' and gets margin MargLeft minus 10; MargLeft itself stays the same.
                        OldParent = e.Item("Тематика")
                        If MargMaxCount > 0 Then
                            Call Dispatcher.Invoke(Sub()
                                                       MenuEl.Margin = New Thickness(MargLeft - 10, 0, 0, 0)
                                                   End Sub)
                        End If
                    End If
                Else

                    If Not String.IsNullOrEmpty(e.Item("Связь")) Then
                        ' A child of a parent other than the current one steps back one level:
                        ' MargLeft goes down by 10 before its margin is set.
                        If Not e.Item("Связь") = OldParent Then
                            OldParent = e.Item("Связь")
                            If MargMaxCount > 0 Then
                                MargLeft -= 10
                                MargMaxCount -= 1
                            End If
                            Call Dispatcher.Invoke(Sub()
                                                       MenuEl.Margin = New Thickness(MargLeft, 0, 0, 0)
                                                   End Sub)
                        Else
                            Call Dispatcher.Invoke(Sub()
                                                       MenuEl.Margin = New Thickness(MargLeft, 0, 0, 0)
                                                   End Sub)
                        End If
                    Else

                        ' A non-parent with no link is a top-level entry, so the nesting state
                        ' resets and it gets margin 0.
                        OldParent = ""
                        MargLeft = 0
                        MargMaxCount = 0
                        Call Dispatcher.Invoke(Sub()
                                                   MenuEl.Margin = New Thickness(MargLeft, 0, 0, 0)
                                               End Sub)
                    End If
                End If
            End If


            AddHandler MenuEl.mClick, AddressOf OnMenuClick
            ' Only parent entries get the right-click handler, since only they have children to
            ' expand or collapse.
            If MenuEl.IsParent Then AddHandler MenuEl.mRightClick, AddressOf OnMenuRightClick

            Call Dispatcher.Invoke(Sub()
                                       ' The stale check happens at each add, so a newer Init
                                       ' stops an older list in the middle without mixing the two.
                                       If LoadNo = LoadId Then GeneralStack.Children.Add(MenuEl)
                                   End Sub)

        Next

    End Sub

    ''' <summary>
    ''' Sets the count on the first entry matching by name, case-insensitively, with "Все" matching
    ''' an entry starting with "Все ". It reads GeneralStack directly, so it must be called on the
    ''' UI thread.
    ''' </summary>
    Public Sub SetCountMenu(ByVal Menu As String, ByVal Count As Integer)

        For Each e In GeneralStack.Children.OfType(Of MenuEl)
            If e.NameMenu.ToLower = Menu.ToLower OrElse (Menu = "Все" AndAlso e.NameMenu.StartsWith("Все ")) Then
                e.Count = Count
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same matching as SetCountMenu, but adds Count to the current value; a negative Count lowers
    ''' it.
    ''' </summary>
    Public Sub AddCountMenu(ByVal Menu As String, ByVal Count As Integer)

        For Each e In GeneralStack.Children.OfType(Of MenuEl)
            If e.NameMenu.ToLower = Menu.ToLower OrElse (Menu = "Все" AndAlso e.NameMenu.StartsWith("Все ")) Then
                e.Count += Count
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Shows the search-results entry that each load adds collapsed, and resets its count to 0.
    ''' </summary>
    Public Sub ShowSearchMenuAndSelect()
        SearchMenuEl.Visibility = Visibility.Visible
        SearchMenuEl.Count = 0
    End Sub

    ''' <summary>
    ''' Selects every entry matching NameMenu (same rule as SetCountMenu, with "Все" for the general
    ''' entry) and clears the selection on every other entry that was selected. Unlike SetCountMenu,
    ''' it marks all matches, not only the first.
    ''' </summary>
    Public Sub SelectMenu(ByVal NameMenu As String)

        For Each e In GeneralStack.Children.OfType(Of MenuEl)

            If e.IsSelected AndAlso (Not e.NameMenu.ToLower = NameMenu.ToLower AndAlso (Not NameMenu = "Все" OrElse Not e.NameMenu.StartsWith("Все "))) Then
                e.IsSelected = False
            Else

                If e.NameMenu.ToLower = NameMenu.ToLower OrElse (NameMenu = "Все" AndAlso e.NameMenu.StartsWith("Все ")) Then
                    e.IsSelected = True
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Same as the name overload but compares by reference, so only M itself ends up selected even
    ''' if another entry has the same name.
    ''' </summary>
    Public Sub SelectMenu(ByVal M As MenuEl)

        For Each e In GeneralStack.Children.OfType(Of MenuEl)

            If e.IsSelected AndAlso (Not e Is M) Then
                e.IsSelected = False
            Else

                If e Is M Then
                    e.IsSelected = True
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' GlobalRPM.Menu and the selection are set before MenuChanged is raised, and the page goes
    ''' back to 1, so handlers see the new menu starting on its first page.
    ''' </summary>
    Private Sub OnMenuClick(ByVal M As MenuEl)
        GlobalRPM.Menu = M.NameMenu
        SelectMenu(M)
        GlobalMainWindow.Razdel_StackTopPagesEl.Page = 1
        RaiseEvent MenuChanged(M.NameMenu)
    End Sub

    ''' <summary>
    ''' Toggles a parent's children, relying on MenuShow's order where descendants come after their
    ''' parent in GeneralStack.
    ''' </summary>
    Private Sub OnMenuRightClick(ByVal M As MenuEl)

        If M.IsParent = False Or LockEnjoy = True Then Return

        LockEnjoy = True

        ' The state before the toggle decides the direction: open means collapse, closed means
        ' expand.
        Dim IsOpen As Boolean = M.myListButton.IsOpen
        M.myListButton.IsOpen = Not IsOpen

        ' When collapsing, AllLink gathers the names of collapsed parents. Because descendants
        ' follow their parent, one pass in list order reaches every level. For A (open) with open
        ' child P and grandchild Q, hiding P adds P, so Q is hidden as well.
        Dim AllLink As New List(Of String) From {M.NameMenu}

        For Each e In GeneralStack.Children.OfType(Of MenuEl)

            If Not String.IsNullOrEmpty(e.Link) Then

                If IsOpen Then
                    If AllLink.Contains(e.Link) Then
                        e.Scaler.BeginAnimation(ScaleTransform.ScaleYProperty, New DoubleAnimation With {.To = 0, .Duration = TimeSpan.FromSeconds(0.4), .EasingFunction = New CircleEase With {.EasingMode = EasingMode.EaseOut}})
                        e.Me_MouseLeave(Nothing, Nothing)
                        ' A nested parent that was open is closed as it hides, so expanding its
                        ' own parent later does not show its grandchildren.
                        If e.IsParent And e.myListButton.IsOpen = True Then
                            AllLink.Add(e.NameMenu)
                            e.myListButton.IsOpen = False
                        End If
                    End If
                Else
                    ' Expanding shows only direct children. Nested parents come back closed, so
                    ' their children stay hidden until they are opened.
                    If e.Link = M.NameMenu Then
                        e.Scaler.BeginAnimation(ScaleTransform.ScaleYProperty, New DoubleAnimation With {.To = 1, .Duration = TimeSpan.FromSeconds(0.4), .EasingFunction = New CircleEase With {.EasingMode = EasingMode.EaseOut}})
                        e.Me_MouseLeave(Nothing, Nothing)
                    End If
                End If

            End If
        Next

        LockEnjoy = False

    End Sub

    ''' <summary>
    ''' Same steps as OnMenuClick but chosen by name, for code outside the list; selection uses the
    ''' name rule, so "Все" selects the general entry.
    ''' </summary>
    Public Sub ManualMenuClick(ByVal MenuName As String)
        GlobalRPM.Menu = MenuName
        SelectMenu(MenuName)
        GlobalMainWindow.Razdel_StackTopPagesEl.Page = 1
        RaiseEvent MenuChanged(MenuName)
    End Sub

End Class
