' Shows one material's details and lets the user edit them. Init records two elements on MDClass
' and then moves loading to a thread-pool thread. On that thread, _Init reads MDClass.Data and
' sends every control write through Dispatcher.Invoke. SetEditor switches the view between showing
' and editing. GetPercentData and CheckErrorsOnData score the fields and list the gaps, and
' CheckData uses both to either refuse a save or collect the fields into a new dictionary under
' the same keys _Init reads. MDClass must be assigned before any other member or event handler
' runs, because each one dereferences it.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Public Class R4P5_Full
    ''' <summary>
    ''' Public backing field of MDClass, whose property adds no logic, so reading or writing either
    ''' one has the same effect.
    ''' </summary>
    Public _MDClass As MaterialDirector

    Property MDClass As MaterialDirector
        Get
            Return _MDClass
        End Get
        Set(value As MaterialDirector)
            _MDClass = value
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent must come first, since the named elements whose sizes are passed through
    ''' getVSize exist only once the XAML tree has been built.
    ''' </summary>
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Title.FontSize = getVSize(Title.FontSize)
        Logo.MaxWidth = getVSize(Logo.MaxWidth)
        Logo.MaxHeight = getVSize(Logo.MaxHeight)
        tb1.FontSize = getVSize(tb1.FontSize)
        NameExistBlock.FontSize = getVSize(NameExistBlock.FontSize)
        Genre.FontSize = getVSize(Genre.FontSize)
    End Sub

    ''' <summary>
    ''' Prepares the view for a material that has no stored data yet: the owner is the current user,
    ''' the material ID is 0 and the rating is hidden. It sets controls directly instead of through
    ''' Dispatcher, so it has to be called on the UI thread.
    ''' </summary>
    Sub InitEmpty()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.ScreensEl = ScreenShots
        Title.Text = "Заголовок материала"
        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, "", 0, 240, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        RateView.Visibility = Visibility.Collapsed
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
    End Sub

    ''' <summary>
    ''' The two elements are registered on MDClass synchronously, before loading is queued, so
    ''' MDClass can reach NameExistBlock and ScreenShots while _Init is still running. The caller
    ''' returns at once and does not wait for the data.
    ''' </summary>
    Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.ScreensEl = ScreenShots
        ThreadPool.QueueUserWorkItem(Sub() _Init())
    End Sub

    ''' <summary>
    ''' Runs on a pool thread, so control writes go through Dispatcher.Invoke while Logo.Init and
    ''' ScreenShots.Init are called directly. Any failed CInt, CByte or Double.Parse, or an
    ''' exception while reading Data, jumps to the Catch, and steps finished before that point stay
    ''' applied.
    ''' </summary>
    Private Sub _Init()
        Try
            ' The title is built here so the lambda only captures a finished string. For example,
            ' ID 42 and name "Fire" give "[42]:   Fire", with three spaces after the colon.
            Dim dt = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название")
            GlobalRPM.MaterialName = MDClass.Data("Название")
            ' MaterialName is assigned before UpdatePath runs, so the refreshed path already uses
            ' this material's name.
            Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath())

            Dispatcher.Invoke(Sub() Title.Text = dt)

            Logo.Init(MDClass.Razdel, MDClass.Podrazdel, CInt(MDClass.Data("Код добавившего")), MDClass.MaterialID, MDClass.Data("Видео"), CByte(MDClass.Data("Логотип")), 600, "Logo")
            ' Rating data is optional: without the key, the rating widget is hidden instead of
            ' initialised. MaterialID is assigned before Init so the widget knows which material
            ' it rates.
            If MDClass.Data.ContainsKey("Рейтинг") Then
                RateView.MaterialID = MDClass.MaterialID
                Dispatcher.Invoke(Sub() RateView.Init(CInt(MDClass.Data("Рейтинг")), CInt(MDClass.Data("Проголосовало")), CByte(MDClass.Data("Рейтинг свой"))))
            Else
                Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Collapsed)
            End If
            ' The description HTML is converted to a document inside the UI-thread call, so the
            ' document belongs to the same thread as Descr, which displays it.
            Dispatcher.Invoke(Sub()
                                  Descr.Document = El_EditDescrBox.CreateFlowFromHTML(MDClass.Data("Описание"))
                                  OtherInfo.Text = MDClass.Data("Дополнительная информация")
                              End Sub)
            ' Each optional panel is collapsed when its value is null or empty and explicitly
            ' shown otherwise, so reusing the view for another material also reveals panels that
            ' an earlier material had hidden.
            If String.IsNullOrEmpty(MDClass.Data("Описание")) Then
                Dispatcher.Invoke(Sub() DescrPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() DescrPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Дополнительная информация")) Then
                Dispatcher.Invoke(Sub() OtherInfoPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() OtherInfoPanel.Visibility = Visibility.Visible)
            End If
            ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, CInt(MDClass.Data("Код добавившего")), MDClass.MaterialID, CByte(MDClass.Data("Количество скриншотов")), 160, "")
            Dispatcher.Invoke(Sub()
                                  MyName.Text = MDClass.Data("Название")
                                  Author.Text = MDClass.Data("Автор")
                                  Resolutions.Text = MDClass.Data("Разрешение")
                                  Fps.Text = MDClass.Data("Частота")
                                  Alpha.Text = MDClass.Data("Альфа")
                                  Cycle.Text = MDClass.Data("Цикл")
                                  Times.Text = MDClass.Data("Длина")
                                  Codec.Text = MDClass.Data("Видеокодек")
                                  ' Parsed with ICult, the culture CheckData uses to write the
                                  ' value back, so the stored text round-trips without depending
                                  ' on the user's locale.
                                  CreateDate.MyDateOA = Double.Parse(MDClass.Data("Дата создания"), ICult)
                                  LinkSource.Text = MDClass.Data("Источник")
                              End Sub)
            If String.IsNullOrEmpty(MDClass.Data("Автор")) Then
                Dispatcher.Invoke(Sub() AuthorPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() AuthorPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Разрешение")) Then
                Dispatcher.Invoke(Sub() ResolutionsPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() ResolutionsPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Частота")) Then
                Dispatcher.Invoke(Sub() FpsPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() FpsPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Альфа")) Then
                Dispatcher.Invoke(Sub() AlphaPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() AlphaPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Цикл")) Then
                Dispatcher.Invoke(Sub() CyclePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() CyclePanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Длина")) Then
                Dispatcher.Invoke(Sub() TimesPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() TimesPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Видеокодек")) Then
                Dispatcher.Invoke(Sub() CodecPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() CodecPanel.Visibility = Visibility.Visible)
            End If
            ' Only the exact text "0" hides the date panel, which matches what CheckData stores
            ' for an empty date: 0.ToString(ICult) gives "0".
            If MDClass.Data("Дата создания") = "0" Then
                Dispatcher.Invoke(Sub() CreateDatePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() CreateDatePanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Источник")) Then
                Dispatcher.Invoke(Sub() LinkSourcePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() LinkSourcePanel.Visibility = Visibility.Visible)
            End If

            Dispatcher.Invoke(Sub() Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel))

            ' Reached only when every earlier step succeeded, since an exception skips straight to
            ' the Catch.
            BufferTCPFiles.ResetFilesPriority()
        Catch ex As Exception
            ' The console receives the full ex.ToString with the stack trace, while the message
            ' box below shows the user only ex.Message.
            Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
        End Try

    End Sub

    ''' <summary>
    ''' Entering editor mode shows every panel so empty fields can be filled in. Leaving it
    ''' collapses only the panels whose controls are now empty, judged from the controls rather than
    ''' MDClass.Data, so unsaved edits decide what stays visible. Panels that still have content
    ''' keep their current visibility.
    ''' </summary>
    Sub SetEditor(ByVal StatusEditor As Boolean)
        If StatusEditor Then
            DescrPanel.Visibility = Visibility.Visible
            OtherInfoPanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
            AuthorPanel.Visibility = Visibility.Visible
            ResolutionsPanel.Visibility = Visibility.Visible
            FpsPanel.Visibility = Visibility.Visible
            AlphaPanel.Visibility = Visibility.Visible
            CyclePanel.Visibility = Visibility.Visible
            TimesPanel.Visibility = Visibility.Visible
            CodecPanel.Visibility = Visibility.Visible
            CreateDatePanel.Visibility = Visibility.Visible
            LinkSourcePanel.Visibility = Visibility.Visible
        Else
            If Descr.IsEmpty Then DescrPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then OtherInfoPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Author.tData.Text) Then AuthorPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Resolutions.tData.Text) Then ResolutionsPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Codec.tData.Text) Then CodecPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Fps.tData.Text) Then FpsPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Alpha.tData.Text) Then AlphaPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Cycle.tData.Text) Then CyclePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Times.tData.Text) Then TimesPanel.Visibility = Visibility.Collapsed
            If CreateDate.MyDateOA = 0 Then CreateDatePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(LinkSource.tData.Text) Then LinkSourcePanel.Visibility = Visibility.Collapsed
        End If
        ' The editor flag goes to each editable control after the visibility pass. Descr and Logo
        ' are not part of this list.
        OtherInfo.Editor = StatusEditor
        ScreenShots.Editor = StatusEditor
        MyName.Editor = StatusEditor
        Genre.Editor = StatusEditor
        Author.Editor = StatusEditor
        Resolutions.Editor = StatusEditor
        Fps.Editor = StatusEditor
        Alpha.Editor = StatusEditor
        Cycle.Editor = StatusEditor
        Times.Editor = StatusEditor
        Codec.Editor = StatusEditor
        CreateDate.Editor = StatusEditor
        LinkSource.Editor = StatusEditor
    End Sub

    ''' <summary>
    ''' Returns one line per missing field, each prefixed with vbCrLf so the caller can append the
    ''' result directly after its own text, or an empty string when nothing is missing. The texts
    ''' "Укажите название" and "Неизвестно" count as missing, the same as empty. It reads controls,
    ''' so it must run on the UI thread.
    ''' </summary>
    Function CheckErrorsOnData() As String
        Dim ErrorInfo = ""
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then ErrorInfo &= vbCrLf & "Укажите название материала"
        If String.IsNullOrEmpty(Genre.TextData) Then ErrorInfo &= vbCrLf & "Не выбрано ни одной категории материала"
        If CreateDate.MyDateOA = 0 Then ErrorInfo &= vbCrLf & "Не указана дата создания материала"
        If Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Author.Text) Then ErrorInfo &= vbCrLf & "Не указан автор"
        If Resolutions.Text = "Неизвестно" Or String.IsNullOrEmpty(Resolutions.Text) Then ErrorInfo &= vbCrLf & "Укажите разрешение материала"
        If Fps.Text = "Неизвестно" Or String.IsNullOrEmpty(Fps.Text) Then ErrorInfo &= vbCrLf & "Не указана частота кадров"
        If Alpha.Text = "Неизвестно" Or String.IsNullOrEmpty(Alpha.Text) Then ErrorInfo &= vbCrLf & "Укажите наличие альфа-канала"
        If Cycle.Text = "Неизвестно" Or String.IsNullOrEmpty(Cycle.Text) Then ErrorInfo &= vbCrLf & "Укажите является ли видео циклическим"
        If Times.Text = "Неизвестно" Or String.IsNullOrEmpty(Times.Text) Then ErrorInfo &= vbCrLf & "Укажите дополнительные сведения о длине файлов"
        If Codec.Text = "Неизвестно" Or String.IsNullOrEmpty(Codec.Text) Then ErrorInfo &= vbCrLf & "Укажите видеокодек файла"
        If LinkSource.Text = "Неизвестно" Or String.IsNullOrEmpty(LinkSource.Text) Then ErrorInfo &= vbCrLf & "Укажите адрес первоисточника"
        If ScreenShots.Count = 0 Then ErrorInfo &= vbCrLf & "Добавьте дополнительные изображения"
        Return ErrorInfo
    End Function

    ''' <summary>
    ''' Starts at 100 and subtracts a fixed weight for each missing field, while a missing name
    ''' returns 0 outright. The weights add up to 72, so with a name present the lowest score is 28
    ''' and the Byte never goes below zero. For example, a missing date and genre give 100 - 5 - 14
    ''' = 81.
    ''' </summary>
    Function GetPercentData() As Byte
        Dim perc As Byte = 100
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then
            Return 0
        Else
            If CreateDate.MyDateOA = 0 Then perc = perc - 5
            If Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Author.Text) Then perc = perc - 5
            If Resolutions.Text = "Неизвестно" Or String.IsNullOrEmpty(Resolutions.Text) Then perc = perc - 7
            If Fps.Text = "Неизвестно" Or String.IsNullOrEmpty(Fps.Text) Then perc = perc - 8
            If Alpha.Text = "Неизвестно" Or String.IsNullOrEmpty(Alpha.Text) Then perc = perc - 8
            If Cycle.Text = "Неизвестно" Or String.IsNullOrEmpty(Cycle.Text) Then perc = perc - 8
            If Times.Text = "Неизвестно" Or String.IsNullOrEmpty(Times.Text) Then perc = perc - 4
            If Codec.Text = "Неизвестно" Or String.IsNullOrEmpty(Codec.Text) Then perc = perc - 3
            If LinkSource.Text = "Неизвестно" Or String.IsNullOrEmpty(LinkSource.Text) Then perc = perc - 3
            If String.IsNullOrEmpty(Genre.TextData) Then perc = perc - 14
            If ScreenShots.Count = 0 Then perc = perc - 7
            Return perc
        End If

    End Function

    ''' <summary>
    ''' Can be called from any thread: the score and the error list are computed inside
    ''' Dispatcher.Invoke. A score below EditPanelParams.Priority shows the error list and returns
    ''' Nothing, so callers have to test for Nothing before saving. For example, with Priority 80, a
    ''' score of 81 passes and 79 is refused.
    ''' </summary>
    Function CheckData() As ConcurrentDictionary(Of String, String)
        Dim perc As Byte
        Dispatcher.Invoke(Sub() perc = GetPercentData)
        If perc < MDClass.CommonElFull.EditPanelParams.Priority Then
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbCrLf & vbCrLf & "Текущий процент заполнения данными - " & perc, "Сохранение материала", 2, 0, "", 0))

            Return Nothing
        End If
        ' The keys match those _Init reads, so a saved dictionary loads back into the view. Each
        ' TryAdd targets a new dictionary with distinct keys, so none of them is skipped.
        Dim dData As New ConcurrentDictionary(Of String, String)
        Dispatcher.Invoke(Sub()
                              dData.TryAdd("Название", MyName.Text)
                              dData.TryAdd("Описание", El_EditDescrBox.CreateHTMLFromFlow(Descr.Document))
                              dData.TryAdd("Тематика", Genre.TextData)
                              dData.TryAdd("Дополнительная информация", OtherInfo.Text)
                              dData.TryAdd("Частота", Fps.Text)
                              dData.TryAdd("Разрешение", Resolutions.Text)
                              dData.TryAdd("Видеокодек", Codec.Text)
                              dData.TryAdd("Автор", Author.Text)
                              dData.TryAdd("Альфа", Alpha.Text)
                              dData.TryAdd("Цикл", Cycle.Text)
                              dData.TryAdd("Длина", Times.Text)
                              dData.TryAdd("Дата создания", CreateDate.MyDateOA.ToString(ICult))
                              dData.TryAdd("Источник", LinkSource.Text)
                              dData.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                              ' The score is computed again here, inside the same UI-thread call
                              ' that collects the other values.
                              dData.TryAdd("Процент заполнения", GetPercentData.ToString)
                              ' True only for a non-empty name that differs from DefaultText and
                              ' from the trimmed tData text, which is the same condition that
                              ' makes Name_LostFocus ask the server about duplicates.
                              dData.TryAdd("Проверка имени", (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim).ToString)
                          End Sub)
        Return dData
    End Function

    ''' <summary>
    ''' Copies the right-clicked title text to the clipboard. The tooltip is opened at the mouse
    ''' position and is not kept anywhere; with StaysOpen False it closes on its own. Clipboard
    ''' failures are shown as a message instead of being thrown.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(CType(sender, TextBlock).Text)
            Dim infot As New ToolTip With {.IsOpen = True, .Content = "Текст скопирован в буфер обмена!", .Placement = Primitives.PlacementMode.Mouse, .StaysOpen = False}
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the name against the server only in editor mode and only for a name the user actually
    ''' entered. The text is copied into ST on the UI thread before the work is queued, so the pool
    ''' thread never reads the control.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus
        If MDClass.StatusEditor And Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim Then
            Dim ST As String = MyName.Text
            ThreadPool.QueueUserWorkItem(Sub()
                                             ' A result of 0 means the name is free, 1 means a
                                             ' material with that name already exists, and any
                                             ' other value is treated as a failed lookup; in both
                                             ' of the last two cases the warning marker is shown
                                             ' with a different tooltip.
                                             Select Case getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, ST, "")
                                                 Case 0
                                                     Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Collapsed)
                                                 Case 1
                                                     Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Visible)
                                                     Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Материал с таким названием уже существует!")
                                                 Case Else
                                                     Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Visible)
                                                     Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Ошибка сверки имени материала на сервере")
                                             End Select
                                         End Sub)
        Else
            Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' The new rating is written back into MDClass.Data as strings, under the keys _Init reads, so
    ''' reloading the view shows the updated values.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString
        ' PrewEl must be an R4P5_Prew; any other type makes the CType throw.
        If MDClass.PrewEl IsNot Nothing Then Dispatcher.Invoke(Sub() CType(MDClass.PrewEl, R4P5_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
    End Sub
End Class
