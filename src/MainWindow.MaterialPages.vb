Partial Public Class MainWindow

#Region "Страницы материалов подраздела"
    ''' <summary>
    ''' Number of the latest page load. An older load stops as soon as a newer one has begun.
    ''' </summary>
    Private PageLoadNumber As Integer

    Private Sub Razdel_MenuPanel_MenuChanged(NameMenu As String) Handles Razdel_MenuPanel.MenuChanged
        GoToRPM(GlobalRPM.Razdel, GlobalRPM.Podrazdel, NameMenu)
    End Sub
    Private Sub Razdel_StackTopPagesEl_PageCheck(Number As Integer) Handles Razdel_StackTopPagesEl.PageCheck
        LoadRPMPage()
    End Sub
    Private Sub Razdel_StackTopSortEl_SelectedSort() Handles Razdel_StackTopSortEl.SelectedSort
        LoadRPMPage()
    End Sub

    ''' <summary>
    ''' Shows the previews of the menu entry GlobalRPM.Menu at the current page of the page bar.
    ''' The bar gets the entry's count and the page size r{R}p{P}_prewcount; the material codes
    ''' are fetched on a pool thread.
    ''' </summary>
    Friend Sub LoadRPMPage()
        If GlobalRPM.Podrazdel = 0 OrElse String.IsNullOrEmpty(GlobalRPM.Menu) Then Exit Sub
        Dim R As Byte = GlobalRPM.Razdel, PR As Byte = GlobalRPM.Podrazdel, Menu As String = GlobalRPM.Menu
        Dim LoadNumber As Integer = System.Threading.Interlocked.Increment(PageLoadNumber)
        Dim PageSize As Integer = Parameters("r" & R & "p" & PR & "_prewcount").Value
        Dim CountMenu, Page As Integer
        Dispatcher.Invoke(Sub()
                              Dim Entry = Razdel_MenuPanel.GeneralStack.Children.OfType(Of MenuEl).FirstOrDefault(Function(M) M.NameMenu.ToLower = Menu.ToLower)
                              If Entry IsNot Nothing Then CountMenu = Entry.Count
                              ' A bar without a page yet starts at page 1
                              Razdel_StackTopPagesEl.Init(CountMenu, PageSize, Razdel_StackTopPagesEl.Page > 0)
                              Page = Math.Max(Razdel_StackTopPagesEl.Page, 1)
                              ' Jokes are a list, every other sub-section a wrap of tiles
                              Razdel_MultiCenterContent.Type = If(R = 2 AndAlso PR = 3, 2, 3)
                              Razdel_MultiCenterContent.ChildrenMulti.Clear()
                              GlobalRPM.UpdatePath()
                          End Sub)
        System.Threading.ThreadPool.QueueUserWorkItem(Sub() ShowRPMPage(LoadNumber, R, PR, Menu, Page, PageSize, CountMenu))
    End Sub

    Private Sub ShowRPMPage(LoadNumber As Integer, R As Byte, PR As Byte, Menu As String, Page As Integer, PageSize As Integer, CountMenu As Integer)
        Try
            If Not UserClient.ConnectStatus Then Exit Sub
            Dim IDs As New List(Of Integer)
            ' Codes are fetched block after block until the page is covered or the entry's count is reached
            Dim Need As Integer = Math.Min(Page * PageSize, CountMenu)
            Select Case Menu
                Case "Результаты поиска"
                    ' A running search adds its hits to the page itself
                    If Razdel_StackTopSearchEl.IsSearching Then Exit Sub
                    IDs = Razdel_StackTopSearchEl.FindData.Select(Function(F) F.ID).ToList
                Case "Избранное"
                    Console.WriteConsole("Список избранного не показан: сервер не дает запроса кодов избранных материалов.", 1, 0)
                    Exit Sub
                Case "Мои материалы"
                    Dim FindLast As Integer = 0
                    Do
                        If LoadNumber <> PageLoadNumber Then Exit Sub
                        Dim Metas As New LoadUpdTCP
                        Metas.DataQuery.TryAdd("Раздел", R.ToString)
                        Metas.DataQuery.TryAdd("Подраздел", PR.ToString)
                        Metas.DataQuery.TryAdd("Пользователь", UserClient.myID.ToString)
                        Metas.DataQuery.TryAdd("От", FindLast.ToString)
                        Metas.DataQuery.TryAdd("S", GlobalSortSelected)
                        If Not Metas.SendQuery("FindUserMeta") Then Throw New Exception(Metas.ErrData)
                        Dim Codes = PageCodes(Metas.InDataHash)
                        If Codes.Count = 0 Then Exit Do
                        IDs.AddRange(Codes)
                        FindLast = Codes.Last
                    Loop While IDs.Count < Need
                Case Else
                    ' Тематика is saved by every sub-section: "Все …" lists every material, a category
                    ' the materials whose Тематика holds it
                    Dim IsAll As Boolean = Menu = MFS_getMenuGeneralName(R, PR)
                    Dim Block As Integer = 1
                    Do
                        If LoadNumber <> PageLoadNumber Then Exit Sub
                        Dim FindMeta As New LoadUpdTCP
                        FindMeta.DataQuery.TryAdd("Раздел", R.ToString)
                        FindMeta.DataQuery.TryAdd("Подраздел", PR.ToString)
                        FindMeta.DataQuery.TryAdd("Таблица", getNameRorPR(R, 0) & "-" & getNameRorPR(R, PR))
                        FindMeta.DataQuery.TryAdd("Страница", Block.ToString)
                        FindMeta.DataQuery.TryAdd("Места", "Тематика")
                        FindMeta.DataQuery.TryAdd("Ищем", If(IsAll, "", Menu.ToLower))
                        FindMeta.DataQuery.TryAdd("Новый", "")
                        FindMeta.DataQuery.TryAdd("S", GlobalSortSelected)
                        If Not FindMeta.SendQuery("FindMeta") Then Throw New Exception(FindMeta.ErrData)
                        Dim Codes = PageCodes(FindMeta.InDataHash)
                        If Codes.Count = 0 Then Exit Do
                        IDs.AddRange(Codes)
                        Block += 1
                    Loop While IDs.Count < Need
            End Select

            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("RPMPage", "Загрузка материалов страницы " & Page, 250, 235, 255, 240))
            For Each ID In IDs.Skip((Page - 1) * PageSize).Take(PageSize)
                If LoadNumber <> PageLoadNumber Then Exit For
                Dim Material As New MaterialDirector With {.Razdel = R, .Podrazdel = PR, .MaterialID = ID, .Dispatcher = Dispatcher}
                ' GetUPDByID runs on its own worker; Data is ready once WorkStatus drops
                Material.GetMetaAndUpdate(False)
                System.Threading.SpinWait.SpinUntil(Function() Not Material.WorkStatus)
                If Material.CreatePreview() IsNot Nothing Then
                    Dispatcher.Invoke(Sub()
                                          If LoadNumber = PageLoadNumber Then Razdel_MultiCenterContent.ChildrenMulti.Add(Material.PrewEl)
                                      End Sub)
                End If
            Next
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("RPMPage"))
        Catch ex As Exception
            Console.WriteConsole("Ошибка 142: Показ страницы материалов '" & Menu & "' в подразделе '" & getNameRorPR(R, PR) & "' завершился с ошибкой. Причина - " & ex.Message, 1, 0)
            Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("RPMPage", "Ошибка!", 3, 255, 180, 180))
        End Try
    End Sub

    ''' <summary>
    ''' Material codes of a FindMeta / FindUserMeta reply ("Коды", comma-separated).
    ''' </summary>
    Private Function PageCodes(Reply As System.Collections.Concurrent.ConcurrentDictionary(Of String, String)) As List(Of Integer)
        Return Reply("Коды").Split(","c).Where(Function(C) Not String.IsNullOrEmpty(C)).Select(Function(C) CInt(C)).ToList
    End Function
#End Region

End Class
