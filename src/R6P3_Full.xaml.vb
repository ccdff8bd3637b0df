' Shows and edits the full card of one 3D-model material: controls are filled from the
' MDClass.Data dictionary, switched into edit mode, then checked and read back for saving. Init or
' InitEmpty first hands the name warning block, logo and screenshot controls to MDClass, then
' either loads an existing record on a pool thread through ShowProc or prepares a blank card.
' SetEditor turns editing on or off for every child control and hides empty panels when editing
' ends. CheckData scores how complete the card is with GetPercentData, refuses to save below the
' priority threshold, and otherwise packs the control values back under the same keys ShowProc
' read. MDClass must be assigned before any of these methods is called, since each one reads it
' straight away.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Public Class R6P3_Full
    ''' <summary>
    ''' Shared state for the card: this class reads Data, Razdel, Podrazdel, MaterialID and
    ''' StatusEditor from it, and writes its NameExistBlock, LogoEl and ScreensEl so code holding
    ''' MDClass can reach these controls.
    ''' </summary>
    Public Property MDClass As MaterialDirector

    Public Sub New()
        InitializeComponent()
        ' Each size set in XAML is passed through getVSize and the result replaces it, so the
        ' adjusted sizes are in place before any data is loaded.
        Title.FontSize = getVSize(Title.FontSize)
        Logo.MaxWidth = getVSize(Logo.MaxWidth)
        Logo.MaxHeight = getVSize(Logo.MaxHeight)
        tb1.FontSize = getVSize(tb1.FontSize)
        NameExistBlock.FontSize = getVSize(NameExistBlock.FontSize)
        Genre.FontSize = getVSize(Genre.FontSize)
    End Sub

    ''' <summary>
    ''' Prepares a card for a material that does not exist yet, so nothing is read from
    ''' MDClass.Data.
    ''' </summary>
    Public Sub InitEmpty()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        Title.Text = "Заголовок материала"
        ' A new record has material ID 0 and zero stored images, and the current user
        ' (UserClient.myID) is passed where ShowProc passes the record's "Код добавившего".
        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 240, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        ' A material that has not been saved has no rating to show.
        RateView.Visibility = Visibility.Collapsed
        ' An empty string means no topics are selected, which CheckErrorsOnData and GetPercentData
        ' later report through Genre.TextData.
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
    End Sub


    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        ' Loading runs on a pool thread. Every control change in ShowProc is marshalled through
        ' Dispatcher.Invoke.
        ThreadPool.QueueUserWorkItem(Sub() ShowProc())
    End Sub

    ''' <summary>
    ''' Any exception, including one from a key lookup in MDClass.Data, stops the load at that step;
    ''' controls filled before it keep their values, and the error is reported as error 155 below.
    ''' </summary>
    Private Sub ShowProc()
        Try
            ' For example, MaterialID 42 with the name "Chair" gives "[42]:   Chair".
            Dim TitleText As String = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название")
            ' The name is stored in GlobalRPM before UpdatePath runs on the UI thread, so the path
            ' it builds includes this material.
            GlobalRPM.MaterialName = MDClass.Data("Название")
            Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath())
            Dispatcher.Invoke(Sub() Title.Text = TitleText)



            Logo.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Логотип"), 240, "Logo")

            ' Rating is optional in the record; without the "Рейтинг" key the rating view is
            ' collapsed instead of initialised.
            If MDClass.Data.ContainsKey("Рейтинг") Then
                RateView.MaterialID = MDClass.MaterialID

                Dispatcher.Invoke(Sub()
                                      RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой"))
                                  End Sub)

            Else
                Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Collapsed)
            End If


            ' Only the default values are set here; CheckData later reads BoolStatus and Text and
            ' writes them back under the same keys, so each key makes a round trip.
            Dispatcher.Invoke(Sub()
                                  PrintReady.DefaultBoolStatus = MDClass.Data("Печать")
                                  Animation.DefaultBoolStatus = MDClass.Data("Анимация")
                                  Textures.DefaultBoolStatus = MDClass.Data("Текстуры")
                                  Rigged.DefaultBoolStatus = MDClass.Data("Rigged")
                                  VRAR.DefaultBoolStatus = MDClass.Data("VRAR")
                                  PBR.DefaultBoolStatus = MDClass.Data("PBR")
                                  UVMap.DefaultBoolStatus = MDClass.Data("UVMap")
                                  UVs.DefaultBoolStatus = MDClass.Data("Unwrapped")
                                  PluginsUsed.DefaultBoolStatus = MDClass.Data("Plugins")
                                  PolyCount.DefaultText = MDClass.Data("Полигонов")
                                  VertCount.DefaultText = MDClass.Data("Вершин")
                              End Sub)


            Dispatcher.Invoke(Sub()
                                  Descr.Text = MDClass.Data("Описание")
                                  OtherInfo.Text = MDClass.Data("Дополнительная информация")
                              End Sub)
            ' Each optional panel is set both ways, visible or collapsed, so the result depends
            ' only on this record and not on earlier state.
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
            ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Количество скриншотов"), 160, "")

            Dispatcher.Invoke(Sub()
                                  MyName.Text = MDClass.Data("Название")
                                  Author.Text = MDClass.Data("Автор")
                                  Formats.Text = MDClass.Data("Форматы")
                                  POImports.Text = MDClass.Data("ПО импорта")
                                  Year.Text = MDClass.Data("Создан")
                              End Sub)

            If String.IsNullOrEmpty(MDClass.Data("Автор")) Then
                Dispatcher.Invoke(Sub() AuthorPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() AuthorPanel.Visibility = Visibility.Visible)
            End If

            If String.IsNullOrEmpty(MDClass.Data("Форматы")) Then
                Dispatcher.Invoke(Sub() FormatsPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() FormatsPanel.Visibility = Visibility.Visible)
            End If

            If String.IsNullOrEmpty(MDClass.Data("ПО импорта")) Then
                Dispatcher.Invoke(Sub() POImportsPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() POImportsPanel.Visibility = Visibility.Visible)
            End If

            ' Here "0" marks an unknown year, while CheckErrorsOnData and GetPercentData treat
            ' "1900" as the unset value.
            If MDClass.Data("Создан") = "0" Then
                Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Visible)
            End If

            Dispatcher.Invoke(Sub() Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel))

            ' Reached only when every step above succeeded.
            BufferTCPFiles.ResetFilesPriority()

        Catch ex As Exception
            ' The console log gets the full ex.ToString() with the stack trace, while the user
            ' sees only ex.Message.
            Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString(), 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", VarMessageBox.Icon.Error, 0, "", 0))
        End Try
    End Sub

    ''' <summary>
    ''' Entering edit mode shows every optional panel so empty fields can be filled in.
    ''' </summary>
    Public Sub SetEditor(StatusEditor As Boolean)
        If StatusEditor = True Then
            DescrPanel.Visibility = Visibility.Visible
            OtherInfoPanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
            AuthorPanel.Visibility = Visibility.Visible
            FormatsPanel.Visibility = Visibility.Visible
            POImportsPanel.Visibility = Visibility.Visible
            YearPanel.Visibility = Visibility.Visible
        Else
            ' Leaving edit mode only collapses panels whose field is empty; it never makes a panel
            ' visible again.
            If String.IsNullOrEmpty(Descr.tData.Text) Then DescrPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then OtherInfoPanel.Visibility = Visibility.Collapsed
            ' GenrePanel is changed only here; ShowProc never hides it.
            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Author.tData.Text) Then AuthorPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Formats.tData.Text) Then FormatsPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(POImports.tData.Text) Then POImportsPanel.Visibility = Visibility.Collapsed
            ' The year is treated as empty when it is "0" or blank, matching the "0" test in
            ' ShowProc.
            If Year.Text = "0" Or String.IsNullOrEmpty(Year.Text) Then YearPanel.Visibility = Visibility.Collapsed
        End If
            ' The flag is passed to every editable child in both directions, after the panel
            ' changes above.
            PrintReady.Editor = StatusEditor
            Animation.Editor = StatusEditor
            Textures.Editor = StatusEditor
            Rigged.Editor = StatusEditor
            VRAR.Editor = StatusEditor
            PBR.Editor = StatusEditor
            UVMap.Editor = StatusEditor
            UVs.Editor = StatusEditor
            PluginsUsed.Editor = StatusEditor
            PolyCount.Editor = StatusEditor
            VertCount.Editor = StatusEditor
            Logo.Editor = StatusEditor
            Descr.Editor = StatusEditor
            OtherInfo.Editor = StatusEditor
            ScreenShots.Editor = StatusEditor
            MyName.Editor = StatusEditor
            Genre.Editor = StatusEditor
            Author.Editor = StatusEditor
            Formats.Editor = StatusEditor
            POImports.Editor = StatusEditor
            Year.Editor = StatusEditor

    End Sub
#Region "Получение данных"
    ''' <summary>
    ''' Each failed check appends a line break plus one message, so an empty result means every
    ''' check passed, and the leading break lets the list follow text directly in the CheckData
    ''' warning. Placeholder texts such as "Укажите название" or "Неизвестно" count as missing
    ''' values.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim ReturnValue As String = ""
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then ReturnValue += vbCrLf & "Укажите название 3D модели"
        If String.IsNullOrEmpty(Genre.TextData) Then ReturnValue += vbCrLf & "Не выбрано ни одного типа / категории материала"
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then ReturnValue += vbCrLf & "Нет описания 3D модели"
        If Logo.Count = 0 Then ReturnValue += vbCrLf & "Нет логотипа у материала"
        If Year.Text = "1900" Or Year.staterr = True Then ReturnValue += vbCrLf & "Не указан год создания материала"
        If PolyCount.Text = "0" Or PolyCount.Text = "--" Or PolyCount.staterr = True Then ReturnValue += vbCrLf & "Не указано количество полигонов"
        If VertCount.Text = "0" Or VertCount.Text = "--" Or VertCount.staterr = True Then ReturnValue += vbCrLf & "Не указано количество вершин"
        If Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Author.Text) Then ReturnValue += vbCrLf & "Не указан автор 3D модели"
        If Formats.Text = "Неизвестно" Or String.IsNullOrEmpty(Formats.Text) Then ReturnValue += vbCrLf & "Укажите форматы файлов 3D модели"
        If POImports.Text = "Неизвестно" Or String.IsNullOrEmpty(POImports.Text) Then ReturnValue += vbCrLf & "Не указаны программы для импортирования"
        If ScreenShots.Count = 0 Then ReturnValue += vbCrLf & "Добавьте скриншоты к игре"
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Starts at 100 and subtracts a weight for each missing field; a missing name returns 0 at
    ''' once. The weights add up to exactly 100 (5+4+4+7+5+15+10+15+15+20), so the Byte never drops
    ''' below 0. For example, a card with no logo and no screenshots but everything else filled
    ''' scores 100 − 20 − 15 = 65.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim PercValue As Byte = 100
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then Return 0
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then PercValue -= 5
        If PolyCount.Text = "0" Or PolyCount.Text = "--" Or PolyCount.staterr = True Then PercValue -= 4
        If VertCount.Text = "0" Or VertCount.Text = "--" Or VertCount.staterr = True Then PercValue -= 4
        If Year.Text = "1900" Or Year.staterr = True Then PercValue -= 7
        If Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Author.Text) Then PercValue -= 5
        If Formats.Text = "Неизвестно" Or String.IsNullOrEmpty(Formats.Text) Then PercValue -= 15
        If POImports.Text = "Неизвестно" Or String.IsNullOrEmpty(POImports.Text) Then PercValue -= 10
        If String.IsNullOrEmpty(Genre.TextData) Then PercValue -= 15
        If ScreenShots.Count = 0 Then PercValue -= 15
        If Logo.Count = 0 Then PercValue -= 20
            Return PercValue
    End Function

    ''' <summary>
    ''' Reads every control through Dispatcher.Invoke, so it can be called from a pool thread.
    ''' Returns Nothing after showing a warning when the card is too incomplete; otherwise returns
    ''' the values keyed as in MDClass.Data.
    ''' </summary>
    Public Function CheckData() As ConcurrentDictionary(Of String, String)
        Dim PercVal As Byte = 100
        Dispatcher.Invoke(Sub() PercVal = GetPercentData())

        ' For example, with a priority of 70 and a score of 65, the user sees the
        ' CheckErrorsOnData list followed by "65", and nothing is returned for saving.
        If PercVal < MDClass.CommonElFull.EditPanelParams.Priority Then
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbCrLf & vbCrLf & "Текущий процент заполнения данными - " & PercVal, "Сохранение материала", VarMessageBox.Icon.Warning, 0, "", 0))
            Return Nothing
        End If
        Dim myData As New ConcurrentDictionary(Of String, String)
        Dispatcher.Invoke(Sub()
                              ' Counts are stored in place of the images themselves, under the
                              ' keys that ShowProc passes to Logo.Init and ScreenShots.Init.
                              myData.TryAdd("Логотип", Logo.Count.ToString())
                              myData.TryAdd("Название", MyName.Text)
                              myData.TryAdd("Тематика", Genre.TextData)
                              myData.TryAdd("Описание", Descr.Text)
                              myData.TryAdd("Дополнительная информация", OtherInfo.Text)
                              myData.TryAdd("ПО импорта", POImports.Text)
                              myData.TryAdd("Форматы", Formats.Text)
                              myData.TryAdd("Автор", Author.Text)
                              myData.TryAdd("Создан", Year.Text)
                              myData.TryAdd("Печать", PrintReady.BoolStatus.ToString())
                              myData.TryAdd("Анимация", Animation.BoolStatus.ToString())
                              myData.TryAdd("Текстуры", Textures.BoolStatus.ToString())
                              myData.TryAdd("Rigged", Rigged.BoolStatus.ToString())
                              myData.TryAdd("VRAR", VRAR.BoolStatus.ToString())
                              myData.TryAdd("PBR", PBR.BoolStatus.ToString())
                              myData.TryAdd("UVMap", UVMap.BoolStatus.ToString())
                              myData.TryAdd("Unwrapped", UVs.BoolStatus.ToString())
                              myData.TryAdd("Plugins", PluginsUsed.BoolStatus.ToString())
                              myData.TryAdd("Полигонов", PolyCount.Text)
                              myData.TryAdd("Вершин", VertCount.Text)
                              myData.TryAdd("Количество скриншотов", ScreenShots.Count.ToString())
                              ' The score is computed again inside the same UI call, so it matches
                              ' the values collected next to it.
                              myData.TryAdd("Процент заполнения", GetPercentData().ToString())
                              ' True only under the same conditions that make Name_LostFocus query
                              ' the server: the name is non-empty and differs from both
                              ' DefaultText and the trimmed tData.Text.
                              myData.TryAdd("Проверка имени", (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim).ToString())
                          End Sub)
        Return myData
    End Function

#End Region

    ''' <summary>
    ''' Wired only to Title, so sender is always the title TextBlock and its text goes to the
    ''' clipboard.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            System.Windows.Clipboard.SetDataObject(CType(sender, TextBlock).Text)

            Dim myToolTip As New ToolTip
            myToolTip.IsOpen = True
            myToolTip.Content = "Текст скопирован в буфер обмена!"
            myToolTip.Placement = PlacementMode.Mouse
            myToolTip.StaysOpen = False

        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", VarMessageBox.Icon.Error, 0, "", 0)
        End Try

    End Sub

    ''' <summary>
    ''' The server lookup is skipped when not editing, or when the name is empty or equals
    ''' DefaultText or the trimmed tData.Text; in those cases the warning is hidden.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus
        If Not MDClass.StatusEditor Or String.IsNullOrEmpty(MyName.Text) Or MyName.Text = MyName.DefaultText Or MyName.Text = MyName.tData.Text.Trim Then
            Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Collapsed)
            Return
        End If
        ' The text is read here on the UI thread, because the pool thread below must not read
        ' controls.
        Dim NameText As String = MyName.Text
        ThreadPool.QueueUserWorkItem(Sub()
                                         ' A result of 0 hides the warning, 1 shows it as a name
                                         ' that already exists, and any other value shows it as a
                                         ' failed server check.
                                         Select Case GetStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, NameText, "")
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
    End Sub

    ''' <summary>
    ''' Writes the new rating back into MDClass.Data so later reads see it, then copies it to the
    ''' RateView of the preview card, cast to R6P3_Prew, when MDClass.PrewEl is set.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString
        If MDClass.PrewEl IsNot Nothing Then Dispatcher.Invoke(Sub() CType(MDClass.PrewEl, R6P3_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
    End Sub

End Class
