' A WPF view that shows and edits the full card of one material whose values live as strings in
' the MaterialDirector's Data dictionary. The caller sets MDClass first, then calls InitEmpty for
' a new material or Init to fill the controls from existing Data. Init runs on a thread-pool
' thread and passes control updates to the UI thread through Dispatcher.Invoke. SetEditor switches
' every child control between viewing and editing. GetPercentData scores how complete the fields
' are, CheckErrorsOnData lists the missing ones, and CheckData uses both to allow or refuse a save
' and to build the dictionary of values to store.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class R7P2_Full
    'Входящие параметры
    Public Property MDClass As MaterialDirector

    ''' <summary>
    ''' Sizes from the XAML are base values, so each is passed through getVSize once after
    ''' InitializeComponent. Auto-marking in the features field is on when the "in_automarks"
    ''' parameter is nonzero.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Title.FontSize = getVSize(Title.FontSize)
        Logo.MaxWidth = getVSize(Logo.MaxWidth)
        Logo.MaxHeight = getVSize(Logo.MaxHeight)
        tb1.FontSize = getVSize(tb1.FontSize)
        Osob.AutoMarking = Parameters("in_automarks").Value <> 0
        Genre.FontSize = getVSize(Genre.FontSize)
    End Sub

    ''' <summary>
    ''' Set-up for a new material: the name-exists indicator, logo and screenshot controls are
    ''' handed to MDClass so it can reach them, the title shows placeholder text, and the rating is
    ''' hidden. A Year value of 0 is the "no date" marker that SetEditor, GetPercentData and
    ''' CheckErrorsOnData test for.
    ''' </summary>
    Public Sub InitEmpty()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        Title.Text = "Заголовок материала" + vbNewLine + "Название материала [год / Тип издания]"
        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 240, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        Logo.Editor = True
        Year.MyDateOA = 0
        RateView.Visibility = Visibility.Collapsed
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
    End Sub
    ''' <summary>
    ''' The same hand-off as InitEmpty happens on the calling thread. Loading then moves to the
    ''' thread pool so the caller is not blocked. Any exception inside is logged and reported as
    ''' error 155, and the remaining steps are skipped.
    ''' </summary>
    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        ThreadPool.QueueUserWorkItem(
    Sub()
        Try
            '------------Обновление основных данных материала-------------------
            If IsNumeric(MDClass.Data("Дата выхода")) Then MDClass.Data("Дата выхода") = New Date(CInt(MDClass.Data("Дата выхода")), 1, 1).ToString("d")
            Dim SmallYear As String
            ' Builds a title suffix such as " (2015 г.)", or nothing when there is no date.
            If MDClass.Data("Дата выхода") = "" Then
                SmallYear = ""
            Else
                SmallYear = " (" & Date.Parse(MDClass.Data("Дата выхода")).Year.ToString & " г.)"
            End If
            Dim TitleText As String
            ' Example: with ID 12, name "A" and original name "B", the title is "[12]:   A / B
            ' (2015 г.)". GlobalRPM.MaterialName gets only "A / B", without the ID or year, and
            ' UpdatePath then runs on the UI thread.
            If String.IsNullOrEmpty(MDClass.Data("Оригинальное название")) Then
                TitleText = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название") & SmallYear
                GlobalRPM.MaterialName = MDClass.Data("Название")
            Else
                TitleText = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название") & " / " & MDClass.Data("Оригинальное название") & SmallYear
                GlobalRPM.MaterialName = MDClass.Data("Название") & " / " & MDClass.Data("Оригинальное название")
            End If
            Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath())
            Dispatcher.Invoke(Sub() Title.Text = TitleText)
            '-------Обновляем логотип------------
            Logo.Init(MDClass.Razdel, MDClass.Podrazdel, CType(MDClass.Data("Код добавившего"), Integer), MDClass.MaterialID, CType(MDClass.Data("Логотип"), Byte), 240, "Logo")
            ' Rating values are read only when the key exists. Otherwise the rating view is
            ' collapsed.
            If MDClass.Data.ContainsKey("Рейтинг") Then
                RateView.MaterialID = MDClass.MaterialID
                Dispatcher.Invoke(Sub() RateView.Init(CInt(MDClass.Data("Рейтинг")), CInt(MDClass.Data("Проголосовало")), CType(MDClass.Data("Рейтинг свой"), Byte)))
            Else
                Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Collapsed)
            End If
            Dispatcher.Invoke(Sub()
                                  Descr.Text = MDClass.Data("Описание")

                                  Osob.Text = MDClass.Data("Особенности")
                                  OtherInfo.Text = MDClass.Data("Дополнительная информация")
                              End Sub)
            ' Each text panel is collapsed when its value is empty and made visible otherwise.
            ' Setting Visible explicitly undoes a collapse left over from an earlier Init or
            ' SetEditor call.
            Dispatcher.Invoke(Sub() DescrPanel.Visibility = If(MDClass.Data("Описание") = "", Visibility.Collapsed, Visibility.Visible))
            Dispatcher.Invoke(Sub() OsobPanel.Visibility = If(MDClass.Data("Особенности") = "", Visibility.Collapsed, Visibility.Visible))
            Dispatcher.Invoke(Sub() OtherInfoPanel.Visibility = If(MDClass.Data("Дополнительная информация") = "", Visibility.Collapsed, Visibility.Visible))
            '-------Обновляем скриншоты
            ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, CType(MDClass.Data("Код добавившего"), Integer), MDClass.MaterialID, CType(MDClass.Data("Количество скриншотов"), Byte), 160, "")

            Dispatcher.Invoke(Sub()
                                  MyName.Text = MDClass.Data("Название")
                                  OrigName.Text = MDClass.Data("Оригинальное название")
                                  Platform.Text = MDClass.Data("Платформа")
                                  Creator.Text = MDClass.Data("Разработчик")
                                  Izdat.Text = MDClass.Data("Издательство")
                                  Age.Text = MDClass.Data("Возраст")
                                  ' An empty date becomes 0, the "no date" marker. Otherwise the
                                  ' text is parsed and stored as an OLE Automation date number.
                                  If IsNumeric(MDClass.Data("Дата выхода")) Then
                                      Year.MyDateOA = New Date(CInt(MDClass.Data("Дата выхода")), 1, 1).ToOADate
                                  ElseIf MDClass.Data("Дата выхода") = "" Then
                                      Year.MyDateOA = 0
                                  Else
                                      Year.MyDateOA = Date.Parse(MDClass.Data("Дата выхода")).ToOADate
                                  End If
                              End Sub)

            ' Players is assigned only when text is present, so an empty value leaves its current
            ' value in place. Elsewhere, 255 in Players means "not specified".
            If Not String.IsNullOrEmpty(MDClass.Data("Мультиплеер")) Then Multiplayer.Players = MDClass.Data("Мультиплеер")

            ' Each optional detail panel is shown only when its value is non-empty, using the same
            ' Visible/Collapsed pairing as the text panels above.
            If MDClass.Data("Оригинальное название") = "" Then
                Dispatcher.Invoke(Sub() OrigNamePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() OrigNamePanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("Платформа") = "" Then
                Dispatcher.Invoke(Sub() PlatformPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() PlatformPanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("Разработчик") = "" Then
                Dispatcher.Invoke(Sub() CreatorPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() CreatorPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Возраст")) Then
                Dispatcher.Invoke(Sub() AgePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() AgePanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Мультиплеер")) Then
                Dispatcher.Invoke(Sub() MultiplayerPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() MultiplayerPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Издательство")) Then
                Dispatcher.Invoke(Sub() IzdatPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() IzdatPanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("Дата выхода") = "" Then
                Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Visible)
            End If

            Dispatcher.Invoke(Sub() Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel))

            ' Reached only when every earlier step succeeded.
            BufferTCPFiles.ResetFilesPriority()
        Catch ex As Exception
            ' The console log gets the full exception text, while the user message shows only
            ' ex.Message.
            Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
        End Try
    End Sub)
    End Sub
    ''' <summary>
    ''' In edit mode, every panel is shown so that empty fields can be filled in. When leaving edit
    ''' mode, panels are only collapsed, never reopened: a panel is hidden when its control holds
    ''' nothing, judged by OldText, tData.Text, Genre.DefaultText, Players = 255 or a Year value of
    ''' 0. GenrePanel is handled only here, not in Init.
    ''' </summary>
    Public Sub SetEditor(StatusEditor As Boolean)
        If StatusEditor = True Then
            DescrPanel.Visibility = Visibility.Visible
            OsobPanel.Visibility = Visibility.Visible
            OtherInfoPanel.Visibility = Visibility.Visible
            OrigNamePanel.Visibility = Visibility.Visible
            PlatformPanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
            CreatorPanel.Visibility = Visibility.Visible
            IzdatPanel.Visibility = Visibility.Visible
            AgePanel.Visibility = Visibility.Visible
            MultiplayerPanel.Visibility = Visibility.Visible
            YearPanel.Visibility = Visibility.Visible
        Else
            If String.IsNullOrEmpty(Descr.OldText) Then DescrPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Osob.tData.Text) Then OsobPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then OtherInfoPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OrigName.tData.Text) Then OrigNamePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Platform.tData.Text) Then PlatformPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Creator.tData.Text) Then CreatorPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Izdat.tData.Text) Then IzdatPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Age.tData.Text) Then AgePanel.Visibility = Visibility.Collapsed
            If Multiplayer.Players = 255 Then MultiplayerPanel.Visibility = Visibility.Collapsed
            If Year.MyDateOA = 0 Then YearPanel.Visibility = Visibility.Collapsed
        End If
        ' The edit flag is pushed to every editable child, including the logo and screenshot
        ' lists. Title, RateView and NameExistBlock are left unchanged.
        Izdat.Editor = StatusEditor
        Logo.Editor = StatusEditor
        Descr.Editor = StatusEditor
        Osob.Editor = StatusEditor
        OtherInfo.Editor = StatusEditor
        ScreenShots.Editor = StatusEditor
        MyName.Editor = StatusEditor
        OrigName.Editor = StatusEditor
        Platform.Editor = StatusEditor
        Genre.Editor = StatusEditor
        Age.Editor = StatusEditor
        Multiplayer.Editor = StatusEditor
        Year.Editor = StatusEditor
        Creator.Editor = StatusEditor
    End Sub

    ''' <summary>
    ''' Each missing field adds a line that starts with a newline, so the result can be appended
    ''' directly after a sentence. An empty string means nothing is missing. Placeholder texts such
    ''' as "Укажите название", "Неизвестно" and "Не указано" count as missing, just like empty text.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim Errors As String = ""
        If Year.MyDateOA = 0 Then Errors &= vbNewLine & "Не указана дата выхода игры"
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then Errors &= vbNewLine & "Укажите название игры"
        If String.IsNullOrEmpty(Genre.TextData) Then Errors &= vbNewLine & "Не выбрано ни одного жанра материала"
        If Platform.Text = "Неизвестно" Or String.IsNullOrEmpty(Platform.Text) Then Errors &= vbNewLine & "Укажите платформу"
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then Errors &= vbNewLine & "Нет игрового описания"
        If Logo.Count = 0 Then Errors &= vbNewLine & "Нет логотипа у материала"
        If Osob.Text = "Не указано" Or String.IsNullOrEmpty(Osob.Text) Then Errors &= vbNewLine & "Не указаны игровые особенности"
        If Izdat.Text = "Неизвестно" Or String.IsNullOrEmpty(Izdat.Text) Then Errors &= vbNewLine & "Укажите издательство"
        If Creator.Text = "Неизвестно" Or String.IsNullOrEmpty(Creator.Text) Then Errors &= vbNewLine & "Не указан разработчик"
        If Age.Text = "Неизвестно" Or String.IsNullOrEmpty(Age.Text) Then Errors &= vbNewLine & "Укажите возрастные ограничения"
        If Multiplayer.Players = 255 Then Errors &= vbNewLine & "Укажите наличие мультиплеера"
        If ScreenShots.Count = 0 Then Errors &= vbNewLine & "Добавьте скриншоты к игре"

        Return Errors
    End Function
    ''' <summary>
    ''' Starts at 100 and subtracts a fixed weight for each missing item. The weights add up to 90,
    ''' so a named material scores at least 10 and the Byte never underflows. Example: a material
    ''' missing only its logo and screenshots scores 100 − 10 − 10 = 80. An empty or placeholder
    ''' name returns 0 straight away and skips SetPercent.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim PercentFile As Byte = 100
        If MyName.Text = "Укажите название" OrElse String.IsNullOrEmpty(MyName.Text) Then
            Return 0
        End If
        If Year.MyDateOA = 0 Then PercentFile -= 8
        If Platform.Text = "Неизвестно" Or String.IsNullOrEmpty(Platform.Text) Then PercentFile -= 7
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then PercentFile -= 10
        If Osob.Text = "Не указано" Or String.IsNullOrEmpty(Osob.Text) Then PercentFile -= 4
        If Izdat.Text = "Неизвестно" Or String.IsNullOrEmpty(Izdat.Text) Then PercentFile -= 5
        If Creator.Text = "Неизвестно" Or String.IsNullOrEmpty(Creator.Text) Then PercentFile -= 6
        If Age.Text = "Неизвестно" Or String.IsNullOrEmpty(Age.Text) Then PercentFile -= 7
        If Multiplayer.Players = 255 Then PercentFile -= 6
        ' The user tags live on the shared edit panel, not on this view, but they still count
        ' toward the score.
        If MDClass.CommonElFull.Tags.IsUserTags = False Then PercentFile -= 7
        If String.IsNullOrEmpty(Genre.TextData) Then PercentFile -= 10
        If ScreenShots.Count = 0 Then PercentFile -= 10
        If Logo.Count = 0 Then PercentFile -= 10
        ' Sends the score to the edit panel's indicator as well as returning it.
        MDClass.CommonElFull.EditPanelParams.SetPercent(PercentFile)
        Return PercentFile
    End Function
    ''' <summary>
    ''' Recomputing whenever any scored field loses focus keeps the edit panel's percentage current
    ''' while the user types.
    ''' </summary>
    Private Sub UpdatePercentFill(sender As Object, e As RoutedEventArgs) Handles Logo.LostFocus, MyName.LostFocus, Platform.LostFocus,
        Genre.LostFocus, Descr.LostFocus, Osob.LostFocus, Izdat.LostFocus, Creator.LostFocus, Age.LostFocus, Multiplayer.LostFocus, Year.LostFocus, ScreenShots.LostFocus
        GetPercentData()
    End Sub
    ''' <summary>
    ''' Both the score and the field values are read through Dispatcher.Invoke, so this can be
    ''' called from a worker thread. If the score is below the panel's Priority, the user sees the
    ''' list of missing fields and the method returns Nothing, which callers must treat as "do not
    ''' save". Example: with Priority 80 and a score of 70, no dictionary is built.
    ''' </summary>
    Public Function CheckData() As Concurrent.ConcurrentDictionary(Of String, String)
        Dim PercentFile As Byte
        Dispatcher.Invoke(Sub() PercentFile = GetPercentData)
        If PercentFile < MDClass.CommonElFull.EditPanelParams.Priority Then
            Dispatcher.Invoke(
                Sub()
                    GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() _
                                                & vbNewLine & vbNewLine _
                                                & "Текущий процент заполнения данными - " & PercentFile, "Сохранение материала", 2, 0, "", 0)
                End Sub)
            Return Nothing
        End If
        ' All keys match the Data keys that Init reads back, so a saved dictionary can be loaded
        ' into MDClass.Data again.
        Dim MyDict As New Concurrent.ConcurrentDictionary(Of String, String)
        Dispatcher.Invoke(Sub()
                              MyDict.TryAdd("Логотип", Logo.Count.ToString)
                              MyDict.TryAdd("Название", MyName.Text)
                              MyDict.TryAdd("Оригинальное название", OrigName.Text)
                              MyDict.TryAdd("Тематика", Genre.TextData)
                              MyDict.TryAdd("Платформа", Platform.Text)
                              MyDict.TryAdd("Описание", Descr.Text)
                              MyDict.TryAdd("Особенности", Osob.Text)
                              MyDict.TryAdd("Возраст", Age.Text)
                              MyDict.TryAdd("Мультиплеер", Multiplayer.Players.ToString)
                              ' Saved as a date text that Init parses back in any culture, with ""
                              ' when no date is set.
                              MyDict.TryAdd("Дата выхода", If(Year.MyDateOA = 0, "", Date.FromOADate(Year.MyDateOA).ToString("yyyy-MM-dd")))
                              MyDict.TryAdd("Дополнительная информация", OtherInfo.Text)
                              MyDict.TryAdd("Разработчик", Creator.Text)
                              MyDict.TryAdd("Издательство", Izdat.Text)
                              MyDict.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                              ' Calling GetPercentData again here stores the same score and also
                              ' refreshes the edit panel's indicator.
                              MyDict.TryAdd("Процент заполнения", GetPercentData().ToString)
                              ' True when either name is non-empty, differs from its DefaultText,
                              ' and differs from its trimmed tData text. This is the same test
                              ' Name_LostFocus uses before running the server name check.
                              MyDict.TryAdd("Проверка имени", ((Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim) Or (Not String.IsNullOrEmpty(OrigName.Text) AndAlso OrigName.Text <> OrigName.DefaultText AndAlso OrigName.Text <> OrigName.tData.Text.Trim)).ToString)
                          End Sub)
        Return MyDict
    End Function
    ''' <summary>
    ''' A right-click on the title copies its text and shows a tooltip at the mouse pointer.
    ''' StaysOpen = False lets the tooltip close on the next click elsewhere. Clipboard failures are
    ''' reported as error 21.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(DirectCast(sender, TextBlock).Text)
            Dim CopyTooTip = New ToolTip
            CopyTooTip.IsOpen = True
            CopyTooTip.Content = "Текст скопирован в буфер обмена!"
            CopyTooTip.Placement = Primitives.PlacementMode.Mouse
            CopyTooTip.StaysOpen = False
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only in editor mode when one of the names passes the same change test as "Проверка
    ''' имени". Both texts are copied on the UI thread before queueing, because the worker must not
    ''' read the controls. The check result 0 hides the indicator, 1 shows "already exists", and any
    ''' other value shows a server-check error. When the test fails, the indicator is hidden.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus, OrigName.LostFocus
        If MDClass.StatusEditor And ((Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim) Or (Not String.IsNullOrEmpty(OrigName.Text) AndAlso OrigName.Text <> OrigName.DefaultText AndAlso OrigName.Text <> OrigName.tData.Text.Trim)) Then
            Dim MyG = MyName.Text
            Dim OrigG = OrigName.Text
            ThreadPool.QueueUserWorkItem(
        Sub()
            Select Case getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, MyG, OrigG)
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
    ''' The new rating is written back into MDClass.Data as strings so a later Init shows it. It is
    ''' also mirrored onto the preview element when one is attached, which must be an R7P2_Prew for
    ''' the cast to succeed.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString
        If Not MDClass.PrewEl Is Nothing Then Dispatcher.Invoke(Sub() DirectCast(MDClass.PrewEl, R7P2_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
    End Sub

End Class
