' Manages one material's data and the WPF elements that display it: a preview, and a full view
' embedded in a shared Common_FullEl container. Element classes are found by a name built from
' Razdel and Podrazdel and created through reflection. Each element is handed this object through
' its MDClass property and then filled by calling Init, or InitEmpty for a new material. Data is
' the one dictionary these elements are given; GetMetaAndUpdate replaces it from the server and
' UpdateEls re-initialises the existing elements. WorkStatus is raised while an operation runs and
' lowered when it finishes, and UI work started from background threads goes through Dispatcher.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Public Class MaterialDirector
    ''' <summary>
    ''' Must be set before CreatePreview, DeleteMetaEls or GetMetaAndUpdate run, since they create
    ''' elements and show message boxes through it.
    ''' </summary>
    Public Dispatcher As Windows.Threading.Dispatcher
    ''' <summary>
    ''' Material fields keyed by name; the code here reads the keys "Код", "Код добавившего" and
    ''' "Просмотров". InitData, CreateNew and GetMetaAndUpdate replace the whole object rather than
    ''' merging into it.
    ''' </summary>
    Public Data As ConcurrentDictionary(Of String, String)
    Public LinkLoadNotification As New ConcurrentDictionary(Of String, HideMessage) 'Словарь сообщений сервера о загрузке связанных материалов
    'Идентификация 
    Public Razdel, Podrazdel As Byte
    ''' <summary>
    ''' Copied from Data("Код") by InitData and sent by GetMetaAndUpdate and SetViewStatistic; it is
    ''' not re-read when Data is replaced.
    ''' </summary>
    Public MaterialID As Integer
    ''' <summary>
    ''' StatusNew is set only by CreateNew; StatusEditor is changed through SetEditor, which also
    ''' pushes the new mode to the elements.
    ''' </summary>
    Public StatusNew, StatusEditor As Boolean
    'Элементы в менеджере
    Public NameExistBlock As TextBlock
    Public LogoEl As El_EditLogo
    Public ScreensEl As El_ScreenPanel
    ''' <summary>
    ''' The most recently built preview, Nothing until CreatePreview succeeds; UpdateEls and
    ''' DeleteMetaEls work on this reference.
    ''' </summary>
    Public PrewEl As FrameworkElement = Nothing
    'Публичные элементы в менеджере
    Public CommonElFull As Common_FullEl = Nothing
    Public FullEl As FrameworkElement = Nothing
    'Статус работы элемента (если элемент работает - его невозможно открыть/закрыть, подождите завершения обновления и т.д.)
    Public WorkStatus As Boolean

    ''' <summary>
    ''' Passing Nothing keeps the current Data and only re-reads MaterialID. Data must hold "Код" as
    ''' text that converts to an Integer, e.g. "57" gives MaterialID 57; a missing key makes the
    ''' dictionary indexer throw KeyNotFoundException.
    ''' </summary>
    Public Sub InitData(Optional DataMaterial As ConcurrentDictionary(Of String, String) = Nothing)
        'Корректируем локальные данные
        If Not DataMaterial Is Nothing Then Data = DataMaterial
        'Задаем код (для плагинов и другое)
        MaterialID = Data("Код")
    End Sub

    ''' <summary>
    ''' Returns Nothing when Data is missing or empty, or when InvokeMethod reports a missing Init.
    ''' The type name comes from the two numbers, e.g. Razdel 4 and Podrazdel 1 give
    ''' "TalmeLin.R4P1_Prew". Creation and Init run through Dispatcher, so the control belongs to
    ''' the UI thread even when this is called from a worker.
    ''' </summary>
    Public Function CreatePreview() As FrameworkElement
        'Инизциализируем данные материала
        If Not Data Is Nothing AndAlso Data.Count <> 0 Then
            Dim PrewElClass As Type
            'Пробуем создать класс превью для указанного раздела/подраздела
            PrewElClass = Type.GetType("TalmeLin.R" & Razdel.ToString & "P" & Podrazdel.ToString & "_Prew")
            ' The element is created, given this object through MDClass, and only then
            ' initialised, so it already holds the director when Init runs. A type without a
            ' writable MDClass property is still created; the assignment is skipped.
            Dispatcher.Invoke(Sub()
                                  PrewEl = Activator.CreateInstance(PrewElClass)
                              End Sub)

            '-Передаем объект материал(this) в элемент-
            ChangePropertyValue(PrewEl, "MDClass", Me)

            '-Инициализируем элемент наполнением данными-
            Dim Err As String = ""
            Dispatcher.Invoke(Sub()
                                  Err = InvokeMethod(PrewEl, "Init")
                              End Sub)
            '--Обрабатываем ошибки--
            If Not String.IsNullOrEmpty(Err) Then Return Nothing
            '-------------------------------------
            Select Case Razdel.ToString & Podrazdel.ToString
                ' The key joins the two numbers without a separator, e.g. Razdel 1 with Podrazdel
                ' 2 gives "12" and a margin of 10 on every side. Combinations not listed keep the
                ' element's own margin.
                Case "12", "41", "42", "71", "72"
                    Dispatcher.Invoke(Sub()
                                          PrewEl.Margin = New Thickness(10, 10, 10, 10)
                                      End Sub)
                ' "23" only arises from Razdel 2 and Podrazdel 3; it keeps 10 horizontally but
                ' only 3 above and below.
                Case "23"
                    Dispatcher.Invoke(Sub()
                                          PrewEl.Margin = New Thickness(10, 3, 10, 3)
                                      End Sub)
            End Select
            Return PrewEl
        Else
            '---ошибка 200---
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Unlike CreatePreview it makes no Dispatcher calls, so it has to run on the UI thread. It
    ''' copies MaterialID into GlobalRPM and returns the shared container rather than the inner
    ''' element. With empty Data it logs and shows error 154, taking the section name from
    ''' GlobalRPM, and returns Nothing.
    ''' </summary>
    Public Function CreateFull() As FrameworkElement
        'Инициализируем общий элемент
        If Not Data Is Nothing AndAlso Data.Count <> 0 Then
            'Устанавливаем код материала в переменные
            GlobalRPM.MaterialID = MaterialID
            ' The container is built and initialised only on the first call; later calls keep it
            ' and just replace the inner element.
            If CommonElFull Is Nothing Then
                CommonElFull = New Common_FullEl
                'Инициализируем общий элемент в полном просмотре
                CommonElFull.Init(Me, False)
            End If
            'Пробуем создать класс полного элемента для указанного раздела/подраздела
            If Not FullEl Is Nothing Then CommonElFull.FullElStack.Children.Remove(FullEl)
            ' The previous FullEl has just been taken out of FullElStack, so repeated calls leave
            ' a single full element in it.
            Dim FullElClass As Type
            FullElClass = Type.GetType("TalmeLin.R" & Razdel.ToString & "P" & Podrazdel.ToString & "_Full")
            FullEl = Activator.CreateInstance(FullElClass)

            '-Передаем объект материал(this) в элемент-
            ChangePropertyValue(FullEl, "MDClass", Me)

            '-Инициализируем элемент наполнением данными-
            Dim Err As String = InvokeMethod(FullEl, "Init")

            '-Обрабатываем ошибки-
            If Not String.IsNullOrEmpty(Err) Then Return Nothing
            '-Встраиваем элемент в CommonEl-
            If FullEl.Parent Is Nothing Then
                ' A freshly created element has no parent, so this runs after each successful
                ' Init. The attached properties place the container at column 1, row 1, spanning
                ' two rows of whichever Grid hosts it.
                CommonElFull.FullElStack.Children.Add(FullEl)
                Grid.SetColumn(CommonElFull, 1)
                Grid.SetRow(CommonElFull, 1)
                Grid.SetRowSpan(CommonElFull, 2)
            End If
            'Инициализируем форум
            CommonElFull.Forum.Init(Razdel, Podrazdel, MaterialID, Data("Код добавившего"), "MFS")
            Return CommonElFull
        Else
            '---ошибка 200---
            ModFS.Console.WriteConsole("Ошибка 154 Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - не найдены данные материала.", 1, 0)
            GlobalMessageEl.ShowMessage("Ошибка 154: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - не найдены данные материала.", "Ошибка FS Visio", 1, 0, "", 0)
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Prepares an empty material in editing mode. Data gets "Код" = "0", the current user's id as
    ''' creator and an empty "Добавившему". The container is initialised with True, the element
    ''' receives InitEmpty instead of Init, and SetEditor(True) switches both into editing. Like
    ''' CreateFull, it touches elements without Dispatcher.
    ''' </summary>
    Public Function CreateNew(R As Byte, PR As Byte) As FrameworkElement
        'Метод для подготовки элемента к созданию нового материала
        'Устанавливаем режимы
        StatusNew = True
        'Создаём блок данных
        Data = New ConcurrentDictionary(Of String, String)
        'Задаем раздел и подраздел, который был передан
        Razdel = R
        Podrazdel = PR
        'Присваиваем параметры для нового материала
        Data.TryAdd("Код", "0")
        Data.TryAdd("Код добавившего", UserClient.myID.ToString())
        Data.TryAdd("Добавившему", "")
        If CommonElFull Is Nothing Then
            CommonElFull = New Common_FullEl
            CommonElFull.Init(Me, True)
        End If
        Dim FullElClass As Type
        FullElClass = Type.GetType("TalmeLin.R" & Razdel.ToString & "P" & Podrazdel.ToString & "_Full")
        FullEl = Activator.CreateInstance(FullElClass)
        'Присваиваем ранее заданный объект-менеджер в элемент
        ChangePropertyValue(FullEl, "MDClass", Me)
        Dim Err As String = InvokeMethod(FullEl, "InitEmpty")

        '-Обрабатываем ошибки-
        If Not String.IsNullOrEmpty(Err) Then Return Nothing
        '-Встраиваем полный элемент в CommonEl-
        CommonElFull.FullElStack.Children.Add(FullEl)

        ' SetEditor acts only on a change, so the mode switches here only when StatusEditor was
        ' False.
        SetEditor(True)
        Return CommonElFull
    End Function

    ''' <summary>
    ''' Does nothing when Stat already equals StatusEditor. StatusEditor is updated before the
    ''' elements are told, so after a failure it keeps the requested value. A FullEl without a
    ''' public SetEditor yields a message that is turned into an exception. Every failure is logged
    ''' and shown as error 53 and is not rethrown.
    ''' </summary>
    Public Sub SetEditor(Stat As Boolean)
        If StatusEditor <> Stat Then
            WorkStatus = True
            StatusEditor = Stat
            '----Обновляем элементы----
            Try

                CommonElFull.SetEditor(StatusEditor)

                Dim Err As String = ""
                If Not FullEl Is Nothing Then
                    ' The Boolean travels as a one-element argument array, so the element's
                    ' SetEditor must take exactly one compatible parameter, or reflection throws.
                    Err = InvokeMethod(FullEl, "SetEditor", {StatusEditor})
                End If

                '-------Обрабатываем ошибки-------
                If Not String.IsNullOrEmpty(Err) Then Throw New Exception(Err)

                WorkStatus = False
            Catch ex As Exception
                ModFS.Console.WriteConsole("Ошибка 53: не удалось изменить режим редактирования. " & ex.Message, 1, 0)
                ModFS.GlobalMessageEl.ShowMessage("Ошибка 53: не удалось изменить режим редактирования.", "Ошибка FS Visio", 1, 0, "", 0)
                WorkStatus = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: authorisation, then ownership or rights, then the user's
    ''' confirmation, then the server request. Each failing check lowers WorkStatus and returns
    ''' False, and every check except the confirmation also shows a message. On True the menu
    ''' counter is reloaded and the preview is removed from the main window. Message boxes and the
    ''' TCP object are created through Dispatcher, so this can be called from a worker thread.
    ''' </summary>
    Public Function DeleteMetaEls() As Boolean
        'Если не удалось удалить, код вернет, что false
        WorkStatus = True
        If UserClient.AutorizationStatus = False Then
            ModFS.Console.WriteConsole("Ошибка 130: Не удалось удалить материал по пути """ & getNameRorPR(Razdel, 0) & " - " & getNameRorPR(Razdel, Podrazdel) & """. Причина - необходима авторизация!", 1, 0)
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Невозможно удалить материал. Необходима авторизация!" & vbNewLine & "Зайдите под своей учетной записью и повторите попытку", "Ошибка FS Visio", 1, 0, "", 0)
                              End Sub)
            WorkStatus = False
            Return False
        End If
        ' A non-owner passes only with myPrivilegies of 30 or more; level 30 goes on to the
        ' confirmation, while level 29 stops here. The creator id is converted with CInt, so "Код
        ' добавившего" must hold digits.
        If CInt(Data("Код добавившего")) <> UserClient.myID AndAlso UserClient.myPrivilegies < 30 Then
            ModFS.Console.WriteConsole("Ошибка 131: Не удалось удалить материал по пути """ & getNameRorPR(Razdel, 0) & " - " & getNameRorPR(Razdel, Podrazdel) & """. Причина - недостаточно прав!", 1, 0)
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Невозможно удалить материал. " & vbNewLine & "Вы не можете удалить материал другого пользователя!", "Ошибка FS Visio", 1, 0, "", 0)
                              End Sub)
            WorkStatus = False
            Return False
        End If
        ' Non-owners who got past the rights check see a warning that the material belongs to
        ' another user; owners get the plain question.
        If CInt(Data("Код добавившего")) <> UserClient.myID Then
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Внимание! Материал другого пользователя! Вы действительно желаете удалить этот материал?", "Удаление материала", 2, 2, "", 0)
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Вы действительно желаете удалить материал?", "Удаление материала", 2, 2, "", 0)
                              End Sub)
        End If
        ' The answer is read from lastResult after ShowMessage returns; a value of 1 ends the
        ' operation before anything is sent to the server.
        If GlobalMessageEl.lastResult = 1 Then
            WorkStatus = False
            Return False
        End If
        ' The query carries the section numbers from the new object's saveR and saveP fields and
        ' the material code from Data.
        Dim Tcp As LoadUpdTCP = Nothing
        Dispatcher.Invoke(Sub()
                              Tcp = New LoadUpdTCP
                          End Sub)
        Tcp.DataQuery.TryAdd("Раздел", Tcp.saveR.ToString)
        Tcp.DataQuery.TryAdd("Подраздел", Tcp.saveP.ToString)
        Tcp.DataQuery.TryAdd("Код материала", Data("Код").ToString)
        ' When SendQuery returns False, its ErrData is shown as the reason and the preview stays
        ' in the window.
        If Tcp.SendQuery("DeleteMaterial") = False Then
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Материал не удален. Причина:" & vbNewLine & Tcp.ErrData, "Ошибка FS Visio", 1, 0, "", 0)
                              End Sub)
            WorkStatus = False
            Return False
        End If
        ' The section counter is reloaded, and the preview is then taken out of ChildrenMulti on
        ' the UI thread.
        GlobalMenuPanelEl.MenuCount_Load(Razdel, Podrazdel)
        Dispatcher.Invoke(Sub()
                              GlobalMessageEl.ShowMessage("Данные материала удалены!", "Удаление материала", 3, 0, "", 0)
                          End Sub)
        Dispatcher.Invoke(Sub()
                              GlobalMainWindow.Razdel_MultiCenterContent.ChildrenMulti.Remove(PrewEl)
                          End Sub)
        WorkStatus = False
        Return True
    End Function

    ''' <summary>
    ''' Returns at once; the work runs on a thread-pool thread, so element and message access inside
    ''' goes through Dispatcher. WorkStatus is raised before queuing, so callers see the busy state
    ''' immediately.
    ''' </summary>
    Public Sub GetMetaAndUpdate(Optional UpdateMenu As Boolean = False)
        'Обновление данных материала и перерисовка данных
        'Параметры:
        'UpdateMenu - обновлять ли счетчик в панельке
        WorkStatus = True
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             'Проверяем подключение клиента
                                             If UserClient.ConnectStatus = False Then
                                                 Dispatcher.Invoke(Sub()
                                                                       ModFS.GlobalMessageEl.ShowMessage("Невозможно получить данные материала - нет соединения с сервером. Попробуйте позже.", "Ошибка обновления", 1, 0, "", 0)
                                                                   End Sub)
                                                 WorkStatus = False
                                                 Exit Sub
                                             End If
                                             Dispatcher.Invoke(Sub()
                                                                   ModFS.GlobalDownMessageEl.SetMessage("UpdateMaterial", "Обновляем данные материала №" & CStr(MaterialID) & "...", 250, 235, 255, 240)
                                                               End Sub)
                                             Dim TcpUPD As New LoadUpdTCP
                                             Dim DESCR As String = ModFS.getNameRorPR(Razdel, 0) & "-" & ModFS.getNameRorPR(Razdel, Podrazdel)
                                             TcpUPD.DataQuery.TryAdd("Раздел", Razdel.ToString)
                                             TcpUPD.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
                                             TcpUPD.DataQuery.TryAdd("Код материала", MaterialID.ToString)

                                             '-Отправляем запрос-
                                             If TcpUPD.SendQuery("GetUPDByID") = False Then
                                                 Dispatcher.Invoke(Sub()
                                                                       ModFS.GlobalDownMessageEl.SetMessage("UpdateMaterial", "Ошибка обновления!", 3, 255, 180, 180)
                                                                   End Sub)
                                                 ModFS.Console.WriteConsole("Ошибка обновления метаданных материала: " & TcpUPD.ErrData, 1, 0)
                                                 Dispatcher.Invoke(Sub()
                                                                       GlobalMessageEl.ShowMessage("При обновлении метаданных материала сервер прислал ошибку:" & vbNewLine & TcpUPD.ErrData, "Ошибка FS Visio", 1, 0, "", 0)
                                                                   End Sub)
                                                 WorkStatus = False
                                                 Exit Sub
                                             End If
                                             ' The reply dictionary replaces Data outright, so
                                             ' keys missing from the reply are gone for all later
                                             ' readers.
                                             Data = TcpUPD.InDataHash
                                             Dispatcher.Invoke(Sub()
                                                                   ModFS.GlobalDownMessageEl.RemoveMessage("UpdateMaterial")
                                                               End Sub)
                                         Catch ex As Exception
                                             ' An exception here is only logged. Execution falls
                                             ' through to UpdateEls below, which then works with
                                             ' whatever Data holds.
                                             ModFS.Console.WriteConsole("Ошибка 15: не удалось обновить материал. Причина - " & ex.Message, 1, 0)
                                         End Try

                                         ' UpdateEls touches WPF elements, so it runs
                                         ' synchronously on the UI thread before the menu step.
                                         Dispatcher.Invoke(Sub()
                                                               UpdateEls()
                                                           End Sub)
                                         'Нужно ли обновить данные в меню? 
                                         If UpdateMenu = True Then
                                             ' The counter is reloaded only when UpdateMenu is
                                             ' True and GlobalOptionRazdelStatusShow is False,
                                             ' using the globally selected section rather than
                                             ' this material's.
                                             If ModFS.GlobalOptionRazdelStatusShow = False Then 'Только если режим обычный
                                                 ModFS.GlobalMenuPanelEl.MenuCount_Load(ModFS.GlobalRPM.Razdel, ModFS.GlobalRPM.Podrazdel)
                                             End If
                                         End If
                                         WorkStatus = False
                                     End Sub)
    End Sub
    ''' <summary>
    ''' Re-runs Init on the container, the full element and the preview, in that order, from the
    ''' current Data. Editing mode is switched off first. An error from the full element stops the
    ''' work before the preview; errors are logged as error 51 and not rethrown. It touches elements
    ''' directly, so it must run on the UI thread.
    ''' </summary>
    Public Sub UpdateEls()
        'Этот код переинициализирует все элементы при изменении данных, так что зовите его просто так
        If Data Is Nothing OrElse Data.Count = 0 Then
            ModFS.Console.WriteConsole("Ошибка 51: невозможно выполнить инициализацию элементов. Отсутствуют данные.", 1, 0)
            Exit Sub
        End If
        Try
            WorkStatus = True
            ' False matches the flag CreateFull passes; only CreateNew initialises the container
            ' with True.
            If Not CommonElFull Is Nothing Then CommonElFull.Init(Me, False)

            ' Reached only when editing is on, so this is SetEditor(False).
            If StatusEditor = True Then SetEditor(Not StatusEditor)

            '----Обновляем элементы----
            'Обновляем полный элемент
            Dim Err As String = ""
            If Not FullEl Is Nothing Then
                Err = InvokeMethod(FullEl, "Init")
            End If
            '-------Обрабатываем ошибки-------
            If Not String.IsNullOrEmpty(Err) Then Throw New Exception(Err)
            'Обновляем преью
            If Not PrewEl Is Nothing Then Err = InvokeMethod(PrewEl, "Init")
            '-------Обрабатываем ошибки-------
            If Not String.IsNullOrEmpty(Err) Then Throw New Exception(Err)
            WorkStatus = False
        Catch ex As Exception
            ModFS.Console.WriteConsole("Ошибка 51: невозможно выполнить инициализацию элементов. " & ex.Message, 1, 0)
            WorkStatus = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string on success and a message when the object is Nothing or has no public
    ''' method of that name; callers only test for empty. The method's own return value is dropped,
    ''' and exceptions it throws propagate wrapped in TargetInvocationException. Parameters left as
    ''' Nothing suits methods without parameters.
    ''' </summary>
    Public Shared Function InvokeMethod(ClassIn As Object, NameMethod As String, Optional Parameters() As Object = Nothing) As String
        'Выполняет метод класса по переданному имени.
        If ClassIn Is Nothing Then Return "Объект не определен"
        Dim typ As Type = ClassIn.GetType()
        Dim meth As Reflection.MethodInfo = typ.GetMethod(NameMethod)
        If meth Is Nothing Then Return "Отсутствует метод у объекта"
        meth.Invoke(ClassIn, Parameters)
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same lookup but returns the method's result. A Nothing result can mean a missing
    ''' object, a missing method, a Sub or a genuine Nothing value, and these cannot be told apart.
    ''' </summary>
    Public Shared Function InvokeMethodForFunction(ClassIn As Object, NameMethod As String, Optional Parameters() As Object = Nothing) As Object
        'Выполняет метод класса по переданному имени - методы возвращают результат.
        If ClassIn Is Nothing Then Return Nothing
        Dim typ As Type = ClassIn.GetType()
        Dim meth As Reflection.MethodInfo = typ.GetMethod(NameMethod)
        If meth Is Nothing Then Return Nothing
        Return meth.Invoke(ClassIn, Parameters)
    End Function

    ''' <summary>
    ''' Sets a public property by name. A missing or read-only property is ignored without error.
    ''' ClassIn must not be Nothing, since GetType is called on it.
    ''' </summary>
    Public Shared Sub ChangePropertyValue(ClassIn As Object, propertyName As String, newValue As Object)
        'Установка значения элемента класса по переданному имени.
        'Параметры:
        '- ClassIn - Класс который будет использоваться
        '- propertyName - имя переменной
        '- newValue - новое значение
        Dim typ As Type = ClassIn.GetType()
        Dim prp As Reflection.PropertyInfo = typ.GetProperty(propertyName)
        If Not prp Is Nothing Then
            If prp.CanWrite Then
                prp.SetValue(ClassIn, newValue)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The Dispatcher parameter hides the field, so the counter update goes through the caller's
    ''' dispatcher. The view count in Data is raised only when statiscticSend_Go returns True, e.g.
    ''' "41" becomes "42"; "Просмотров" must hold an integer string.
    ''' </summary>
    Public Sub SetViewStatistic(Dispatcher As Windows.Threading.Dispatcher, CounterEl As El_SDCInfoMaterial)
        'Отправляем статистику просмотра (всегда просто увеличивает счетчик просмотров)
        ThreadPool.QueueUserWorkItem(Sub()
                                         If statiscticSend_Go(Razdel.ToString, Podrazdel.ToString, ">>", MaterialID.ToString) = True Then
                                             Data("Просмотров") = CStr(CInt(Data("Просмотров")) + 1)
                                             If Not CounterEl Is Nothing Then
                                                 Dispatcher.Invoke(Sub()
                                                                       CounterEl.CountData = Data("Просмотров")
                                                                   End Sub)
                                             End If
                                         End If
                                     End Sub)
    End Sub
End Class
