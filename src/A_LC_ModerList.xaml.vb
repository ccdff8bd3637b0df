' A WPF control that shows the materials awaiting moderation, one page at a time, and opens a
' clicked material in the main window's content grid. Init does its loading on a thread-pool
' thread. It checks authorization and privilege, sends a "getModerList" query with a page size and
' page number, passes the returned count to PageSelecter, and builds one Ab_ModerListEl per block
' of the reply. A shared generation counter lets a newer Init stop an older one from clearing or
' filling ContentPanel. Both the page selector and the Update action call Init again. A click on
' an item queues a "GetUPDByID" query, and a MaterialDirector turns the reply into content.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Threading
Imports System.Windows.Media.Animation
Imports TalmeLin.ModFS

Public Class A_LC_ModerList

    ''' <summary>
    ''' Each Init increments this atomically, and its worker keeps the value it got. Workers compare
    ''' that value with this field before changing ContentPanel. Example: Init(1) takes 1 and
    ''' Init(2) then takes 2, so worker 1 sees 2≠1, adds nothing more and leaves its loop.
    ''' </summary>
    Private LoadGeneration As Integer = 0

    Public Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' The selector starts with zero items and zero page size, and the first reply sets real
        ' values in the visibility check further down.
        PageSelecter.Init(0, 0, False)
        tb1.FontSize = getVSize(tb1.FontSize)
        WaitBlock.FontSize = getVSize(WaitBlock.FontSize)
        ' These action names are matched in lowercase by APanel_OnAction, so "Exit" and "Update"
        ' must keep the spelling used there.
        Me.ActionPanel.initActions(New String() {"Exit", "Update"}, True)
    End Sub

    Public Sub Init(Optional Page As Integer = 1)
        ' The status message is keyed "ModerList", and the later RemoveMessage calls use the same
        ' key to clear it.
        Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("ModerList", "Загрузка...", 20, 235, 255, 240))
        ' The increment happens on the calling thread before the work is queued, so call order,
        ' not thread start order, decides which load is newest.
        Dim myGen As Integer = Interlocked.Increment(LoadGeneration)
        ThreadPool.QueueUserWorkItem(Sub()
                                         '========
                                         If ModFS.UserClient.AutorizationStatus = False OrElse ModFS.UserClient.myPrivilegies < 30 Then
                                             Me.Dispatcher.Invoke(Sub()
                                                                      SetDescrTitle("У вас нет прав для просмотра списков на модерацию!", True)
                                                                      GlobalDownMessageEl.RemoveMessage("ModerList")
                                                                  End Sub)
                                             Exit Sub
                                         End If
                                         '=======
                                         Me.Dispatcher.Invoke(Sub()
                                                                  ' Only the newest load clears the list, so a stale
                                                                  ' worker cannot wipe items that a newer one has
                                                                  ' added.
                                                                  If Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Clear()
                                                              End Sub)
                                         '=========
                                         Dim newLoadTCP As New LoadUpdTCP


                                         ' Page size comes from the "ab_modlistcount" parameter
                                         ' and is sent as text, and Page defaults to 1 when Init
                                         ' is called without an argument.
                                         newLoadTCP.DataQuery.TryAdd("Количество", ModFS.Parameters("ab_modlistcount").Value.ToString) 'Количество записей на странице
                                         newLoadTCP.DataQuery.TryAdd("Страница", Page.ToString)
                                         ' On failure the reply's "Ошибка" entry is shown.
                                         ' SetDescrTitle does its own Dispatcher.Invoke, so it can
                                         ' be called directly from this worker.
                                         If Not newLoadTCP.SendQuery("getModerList") Then
                                             SetDescrTitle("Ошибка получения списка: " + newLoadTCP.InDataHash("Ошибка"), True)
                                             Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("ModerList"))

                                             Exit Sub
                                         End If


                                         ' A reply without a "Данные" key is treated as an empty
                                         ' list, and the count overload shows its zero message.
                                         If newLoadTCP.InDataHash.ContainsKey("Данные") = False Then
                                             SetDescrTitle(0, False)  'Материалов для отображения нет...
                                             Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("ModerList"))
                                             Exit Sub
                                         End If
                                         Me.Dispatcher.Invoke(Sub()
                                                                  ' A selector that is already visible is updated in
                                                                  ' place. Otherwise it is initialized from the reply
                                                                  ' count and the page size.
                                                                  If PageSelecter.IsVisible Then
                                                                      PageSelecter.UpdateItem(newLoadTCP.InDataHash("Количество"), Parameters("ab_modlistcount").Value)
                                                                  Else
                                                                      PageSelecter.Init(newLoadTCP.InDataHash("Количество"), (Parameters("ab_modlistcount").Value), False)
                                                                  End If
                                                              End Sub)
                                         Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("ModerList", "Отображение списка..", 20, 235, 255, 240))
                                         ' The same "Количество" value drives both the page
                                         ' selector and the wording tier chosen in SetDescrTitle.
                                         SetDescrTitle(CInt(newLoadTCP.InDataHash("Количество")), False)
                                         '=====Cоздаем коллекцию моделей
                                         For Each ListID In ModUserClient.getBlockFromMessages(newLoadTCP.InDataHash("Данные"), ChrW(3))
                                             Dim newModel As Ab_ModerListEl = Nothing
                                             ' The element is created on the UI thread because WPF
                                             ' elements belong to the thread that creates them.
                                             Me.Dispatcher.Invoke(Sub()
                                                                      newModel = New Ab_ModerListEl With {.Margin = New Thickness(0, 3, 0, 3)}
                                                                      newModel.Init(ListID)
                                                                  End Sub)
                                             AddHandler newModel.MouseLeftButtonDown, AddressOf OnList_MouseLeftButtonDown
                                             Me.Dispatcher.Invoke(Sub()
                                                                      If Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Add(newModel)
                                                                  End Sub)
                                             ' Once a newer Init has started, this worker stops
                                             ' building items.
                                             If Thread.VolatileRead(LoadGeneration) <> myGen Then Exit Sub
                                             ' A 30 ms pause between items makes them appear one
                                             ' after another, so 20 items take about 0.6 s in
                                             ' pauses alone.
                                             Thread.Sleep(30)
                                         Next
                                         Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("ModerList"))


                                         '======
                                     End Sub)
    End Sub

    ''' <summary>
    ''' Opens the clicked list element's material. The sender is cast to Ab_ModerListEl, and all
    ''' network work runs on a thread-pool thread.
    ''' </summary>
    Private Sub OnList_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        '====
        GlobalDownMessageEl.SetMessage("MLShow", "Загрузка...", 20, 235, 255, 240)
        Dim selModel As Ab_ModerListEl = sender
        ThreadPool.QueueUserWorkItem(Sub()
                                         Dim ShowAsk As New Action(Sub() GlobalDownMessageEl.SetMessage("MLShow", "Загружаем данные материала № " & selModel.Material & "...", 250, 235, 255, 240))
                                         Try
                                             ' The connection is checked before any query. Without
                                             ' a connection only a popup is shown, and the
                                             ' "MLShow" message set above stays in place.
                                             If ModFS.UserClient.ConnectStatus = False Then
                                                 Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Невозможно получить данные материала - нет соединения с сервером. Попробуйте позже.", "Ошибка отображения", 1, 0, "", 0))
                                                 Exit Sub
                                             End If
                                             Me.Dispatcher.Invoke(ShowAsk)
                                             '=====Получаем данные об ответе сервера
                                             Dim newLoadTCP As New LoadUpdTCP
                                             ' The element's properties are read on the UI thread,
                                             ' since it is a dispatcher-bound object.
                                             Me.Dispatcher.Invoke(Sub() newLoadTCP.DataQuery.TryAdd("Раздел", selModel.Razdel.ToString))
                                             Me.Dispatcher.Invoke(Sub() newLoadTCP.DataQuery.TryAdd("Подраздел", selModel.Podrazdel.ToString))
                                             Me.Dispatcher.Invoke(Sub() newLoadTCP.DataQuery.TryAdd("Код материала", selModel.Material.ToString))

                                             ' On failure the status turns red, and the server's
                                             ' ErrData is both logged and shown in a popup.
                                             If newLoadTCP.SendQuery("GetUPDByID") = False Then
                                                 Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("MLShow", "Ошибка отображения!", 3, 255, 180, 180))
                                                 ModFS.Console.WriteConsole("Ошибка загрузки метаданных материала: " + newLoadTCP.ErrData, 1, 0)
                                                 Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("При загрузке метаданных материала сервер прислал ошибку:" + vbCrLf + newLoadTCP.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
                                                 Exit Sub
                                             End If
                                             '===Сформируем материал
                                             '===Сформируем материал
                                             Dim newMatDirector = New MaterialDirector With {.Razdel = selModel.Razdel,
                                                                                             .Podrazdel = selModel.Podrazdel,
                                                                                             .Data = newLoadTCP.InDataHash,
                                                                                             .Dispatcher = Me.Dispatcher}
                                             ' The director is filled from the reply before
                                             ' CreateFull builds its element on the UI thread
                                             ' below.
                                             newMatDirector.InitData(Nothing)

                                             ' This assumes the main window is a MainWindow. Any
                                             ' exception here or above is caught below, written to
                                             ' the console and shown to the user.
                                             Me.Dispatcher.Invoke(Sub() DirectCast(My.Application.MainWindow, MainWindow).OptionRazdel_GridContent.Children.Add(newMatDirector.CreateFull()))
                                             ' The log records section, subsection and material
                                             ' numbers only after the content has been added.
                                             ModFS.Console.WriteConsole("Показ материала [ R:" & selModel.Razdel & ", PR:" & selModel.Podrazdel & ",M:" & selModel.Material & " ]", 0, 0)
                                             Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("MLShow"))
                                         Catch ex As Exception
                                             ' Any exception from the steps above, including the
                                             ' main-window cast, ends here, where it is logged,
                                             ' marked red in the status and shown in a popup.
                                             ModFS.Console.WriteConsole("Ошибка 15: не удалось отобразить материал. Причина - " + ex.Message, 1, 0)
                                             Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("MLShow", "Ошибка отображения!", 3, 255, 180, 180))
                                             Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Не удалось отобразить материал:" + vbCrLf + ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
                                         End Try
                                     End Sub)
        '===
    End Sub

    ''' <summary>
    ''' Choosing a page starts a new load generation, so a list still being filled for the previous
    ''' page stops adding items.
    ''' </summary>
    Private Sub PageSelecter_PageCheck(Number As Integer) Handles PageSelecter.PageCheck
        Init(Number)
    End Sub

    ''' <summary>
    ''' Puts text either in WaitBlock (WaitText True) or in SubTitle. The two panels are passed to
    ''' A_ShowAfterHideUI in opposite order for each case. Every UI access is marshalled here, so
    ''' any thread may call it.
    ''' </summary>
    Private Sub SetDescrTitle(Descr As String, WaitText As Boolean)
        If WaitText Then
            Me.Dispatcher.Invoke(Sub() A_ShowAfterHideUI(BottomPanel, WaitBlock, 0.3, 0.5))
            Me.Dispatcher.Invoke(Sub() WaitBlock.Text = Descr)
        Else
            Me.Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, BottomPanel, 0.3, 0.5))
            Me.Dispatcher.Invoke(Sub() SubTitle.Text = Descr)
        End If
    End Sub

    ''' <summary>
    ''' Turns a count into a message tier: 0, under 50, under 200, under 500, under 1000, under
    ''' 2500, or larger. Example: 120 fails "&lt; 50" and matches "&lt; 200". Case 0 is tested
    ''' first, so a negative count falls into the "&lt; 50" tier.
    ''' </summary>
    Private Sub SetDescrTitle(Count As Integer, WaitText As Boolean)
        Dim Descr As String = ""
        Select Case Count
            Case 0
                Descr = "Нет материалов на модерацию! Никто ничего не добавлял и не обновлял в клиенте."

            Case Is < 50
                Descr = "Всего " & Count & " материалов требующих проверки!"
            Case Is < 200
                Descr = "Уже насобиралось " & Count & " материалов требующих проверки!"
            Case Is < 500
                Descr = "Нужно проверять! Насобиралось " & Count & " материалов требующих проверки!"
            Case Is < 1000
                Descr = "Где все модераторы?! В клиенте уже " & Count & " материалов требующих проверки!"
            Case Is < 2500
                Descr = "Похоже модераторов вообще нет... " & Count & " материалов нужно проверить."
            Case Else
                Descr = "Просто напишу количество материалов для проверки... " & Count
        End Select
        If WaitText Then
            Me.Dispatcher.Invoke(Sub() A_ShowAfterHideUI(BottomPanel, WaitBlock, 0.3, 0.5))
            Me.Dispatcher.Invoke(Sub() WaitBlock.Text = Descr)
        Else
            Me.Dispatcher.Invoke(Sub() A_ShowAfterHideUI(WaitBlock, BottomPanel, 0.3, 0.5))
            Me.Dispatcher.Invoke(Sub() SubTitle.Text = Descr)
        End If
    End Sub

    ''' <summary>
    ''' The name is lowercased before matching, and names other than exit and update are ignored.
    ''' Update reloads page 1, because Init is called without an argument.
    ''' </summary>
    Public Sub APanel_OnAction(Name As String) Handles ActionPanel.ButtonClick
        Select Case Name.ToLower
            Case "exit"
                GlobalMainWindow.SetVisibleAbout(False)
            Case "update"
                Init()
        End Select
    End Sub

End Class
