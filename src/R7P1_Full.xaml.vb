' Shows, edits and checks the full record of one material, with fields such as titles, dates,
' publishers, languages, description, screenshots and rating. Init reads MDClass.Data on a
' thread-pool thread and pushes each value into the controls through Dispatcher.Invoke, collapsing
' panels whose value is empty or "0". InitEmpty prepares the same controls for a new record
' instead. SetEditor switches between viewing and editing, and GetPercentData and
' CheckErrorsOnData score and list missing fields. CheckData collects the control values back into
' a string dictionary under the same keys Init reads. MDClass must be assigned before Init,
' InitEmpty or any event handler that reads it runs.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class R7P1_Full
    ''' <summary>
    ''' Backing field of MDClass; because it is Public it can also be assigned directly, and both
    ''' the field and the property then return the same object.
    ''' </summary>
    Public _MDClass As MaterialDirector
    Public Property MDClass As MaterialDirector
        Get
            Return _MDClass
        End Get
        Set(value As MaterialDirector)
            _MDClass = value
        End Set
    End Property

    ''' <summary>
    ''' Scales sizes taken from the XAML, so every scaling line must come after InitializeComponent;
    ''' LangSoundOff starts hidden and only InitEmpty or SetEditor(True) shows it again.
    ''' </summary>
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Each getVSize call replaces the size set in XAML with the scaled value it returns.
        Title.FontSize = getVSize(Title.FontSize)
        Logo.MaxWidth = getVSize(Logo.MaxWidth)
        Logo.MaxHeight = getVSize(Logo.MaxHeight)
        tb1.FontSize = getVSize(tb1.FontSize)
        ' The in_automarks parameter value is copied once here, so Osob keeps this auto-marking
        ' setting for the life of the view.
        Osob.AutoMarking = Parameters("in_automarks").Value
        Genre.FontSize = getVSize(Genre.FontSize)
        LangSoundOff.Visibility = Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Prepares the view for a material that has no stored data yet, synchronously on the calling
    ''' thread. Unlike Init, it reads nothing from MDClass.Data, which makes it the path to use when
    ''' no record exists.
    ''' </summary>
    Public Sub InitEmpty()
        ' Hands these controls to MDClass so it can reach the duplicate-name marker, logo and
        ' screenshots; Init performs the same registration.
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        Title.Text = "Заголовок материала" & vbNewLine & "Название материала [год / Тип издания]"
        ' Material ID and image count are both 0 here, where Init passes MDClass.MaterialID and
        ' the stored logo or screenshot count in the same argument positions; the owner is the
        ' current user rather than the stored adder code.
        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 240, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        Logo.Editor = True
        ' A date of 0 means "not set": SetEditor(False) collapses the panel and CheckErrorsOnData
        ' and GetPercentData count it as missing.
        EarlyYear.MyDateOA = 0
        Year.MyDateOA = 0
        YearRus.MyDateOA = 0
        ' Init shows the rating only when MDClass.Data has a Рейтинг key, so the control is hidden
        ' for an empty record.
        RateView.Visibility = Visibility.Collapsed
        ' An empty topic string gives Genre no preselected items.
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
        LangSoundOff.Visibility = Visibility.Visible
    End Sub
    ''' <summary>
    ''' Returns at once; the work runs on a thread pool thread, and every direct change to UI
    ''' elements there goes through Dispatcher.Invoke. Any exception raised inside the work item is
    ''' logged and shown as error 155 instead of escaping the thread.
    ''' </summary>
    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             Dim tGod As String
                                             Dim tTitle As String
                                             ' Dates are stored as OLE Automation date numbers in
                                             ' string form. "0" gives no suffix; any other value
                                             ' is converted to Double, passed to Date.FromOADate
                                             ' and reduced to its year, producing a suffix of the
                                             ' form " (year г.)".
                                             If MDClass.Data("Дата выхода") = "0" Then tGod = "" Else tGod = " (" & Date.FromOADate(MDClass.Data("Дата выхода")).Year.ToString & " г.)"
                                             ' Title format is "[ID]:   Name" plus " / Original"
                                             ' when an original name exists, then the year suffix;
                                             ' for example ID 15, name "A", original "B" and date
                                             ' "0" gives "[15]:   A / B". GlobalRPM.MaterialName
                                             ' gets the names without ID or year.
                                             If String.IsNullOrEmpty(MDClass.Data("Оригинальное название")) = True Then
                                                 tTitle = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название") & tGod
                                                 GlobalRPM.MaterialName = MDClass.Data("Название")
                                             Else
                                                 tTitle = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название") & " / " & MDClass.Data("Оригинальное название") & tGod
                                                 GlobalRPM.MaterialName = MDClass.Data("Название") & " / " & MDClass.Data("Оригинальное название")
                                             End If
                                             ' Runs after MaterialName is assigned so that
                                             ' UpdatePath uses the new name.
                                             Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath())
                                             Dispatcher.Invoke(Sub() Title.Text = tTitle)
                                             ' The logo belongs to the adding user's code stored
                                             ' with the material, and its count comes from the
                                             ' Логотип entry, which CheckData writes from
                                             ' Logo.Count.
                                             Logo.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Логотип"), 240, "Logo")
                                             ' Рейтинг is the only key checked for presence before
                                             ' use; without it the rating control is hidden.
                                             If MDClass.Data.ContainsKey("Рейтинг") = True Then
                                                 RateView.MaterialID = MDClass.MaterialID
                                                 Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
                                             Else
                                                 Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Collapsed)
                                             End If
                                             Dispatcher.Invoke(Sub()
                                                                   ' Description and system requirements are stored as
                                                                   ' HTML and turned into FlowDocuments here; CheckData
                                                                   ' converts them back with CreateHTMLFromFlow.
                                                                   Descr.Document = El_EditDescrBox.CreateFlowFromHTML(MDClass.Data("Описание"))
                                                                   Osob.Text = MDClass.Data("Особенности")
                                                                   OtherInfo.Text = MDClass.Data("Дополнительная информация")
                                                                   SystemReq.Document = El_EditDescrBox.CreateFlowFromHTML(MDClass.Data("Системные"))
                                                               End Sub)
                                             ' A section panel is collapsed only when its stored
                                             ' text is exactly empty; SetEditor(True) opens them
                                             ' all again for editing.
                                             Dispatcher.Invoke(Sub() DescrPanel.Visibility = If(MDClass.Data("Описание") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() OsobPanel.Visibility = If(MDClass.Data("Особенности") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() OtherInfoPanel.Visibility = If(MDClass.Data("Дополнительная информация") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() SystemPanel.Visibility = If(MDClass.Data("Системные") = "", Visibility.Collapsed, Visibility.Visible))
                                             ' The screenshot count is the value CheckData saves
                                             ' from ScreenShots.Count.
                                             ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Количество скриншотов"), 160, "")
                                             ' Only the exact value "1" loads the video preview,
                                             ' using section 7, subsection 1 and the name "VidM"
                                             ' written directly rather than taken from MDClass;
                                             ' any other value hides the video panel.
                                             If MDClass.Data("Микротрейлер") = "1" Then
                                                 VideoGame.Rz = 7
                                                 VideoGame.Pz = 1
                                                 VideoGame.Uz = MDClass.Data("Код добавившего")
                                                 VideoGame.Mz = MDClass.MaterialID
                                                 VideoGame.Nz = "VidM"
                                                 VideoGame.LoadImage(7, 1, MDClass.MaterialID, MDClass.Data("Код добавившего"), "VidM")
                                             Else
                                                 Dispatcher.Invoke(Sub() VideoPanel.Visibility = Visibility.Collapsed)
                                             End If
                                             ' All text fields and the three dates are filled in
                                             ' one UI call; the date strings are converted
                                             ' implicitly when assigned to MyDateOA.
                                             Dispatcher.Invoke(Sub()
                                                                   MyName.Text = MDClass.Data("Название")
                                                                   OrigName.Text = MDClass.Data("Оригинальное название")
                                                                   Creator.Text = MDClass.Data("Разработчик")
                                                                   Izdat.Text = MDClass.Data("Издательство")
                                                                   IzdatRus.Text = MDClass.Data("Издатель в России")
                                                                   LangSound.Text = MDClass.Data("Язык озвучки")
                                                                   LangInterface.Text = MDClass.Data("Интерфейс")
                                                                   EarlyYear.MyDateOA = MDClass.Data("Ранний доступ")
                                                                   Year.MyDateOA = MDClass.Data("Дата выхода")
                                                                   YearRus.MyDateOA = MDClass.Data("Дата выхода в России")
                                                                   UserDescr.Text = MDClass.Data("От добавившего")
                                                               End Sub)
                                             ' "Не требуется" is the text LangSoundOff_Checked
                                             ' writes, so a saved record with it re-checks the
                                             ' box. Changing IsChecked raises Checked or
                                             ' Unchecked, which locks LangSound or restores it
                                             ' from the stored value.
                                             If MDClass.Data("Язык озвучки") = "Не требуется" Then
                                                 Dispatcher.Invoke(Sub() LangSoundOff.IsChecked = True)
                                             Else
                                                 Dispatcher.Invoke(Sub() LangSoundOff.IsChecked = False)
                                             End If
                                             ' Text fields are hidden when empty; the three dates
                                             ' below are hidden when their stored string is "0".
                                             If MDClass.Data("Оригинальное название") = "" Then
                                                 Dispatcher.Invoke(Sub() OrigNamePanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() OrigNamePanel.Visibility = Visibility.Visible)
                                             End If
                                             If MDClass.Data("Разработчик") = "" Then
                                                 Dispatcher.Invoke(Sub() CreatorPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() CreatorPanel.Visibility = Visibility.Visible)
                                             End If
                                             If MDClass.Data("Язык озвучки") = "" Then
                                                 Dispatcher.Invoke(Sub() LangSoundPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() LangSoundPanel.Visibility = Visibility.Visible)
                                             End If
                                             If MDClass.Data("Интерфейс") = "" Then
                                                 Dispatcher.Invoke(Sub() LangInterfacePanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() LangInterfacePanel.Visibility = Visibility.Visible)
                                             End If
                                             If String.IsNullOrEmpty(MDClass.Data("Издательство")) = True Then
                                                 Dispatcher.Invoke(Sub() IzdatPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() IzdatPanel.Visibility = Visibility.Visible)
                                             End If
                                             If String.IsNullOrEmpty(MDClass.Data("Издатель в России")) Then
                                                 Dispatcher.Invoke(Sub() IzdatRusPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() IzdatRusPanel.Visibility = Visibility.Visible)
                                             End If
                                             If MDClass.Data("Ранний доступ") = "0" Then
                                                 Dispatcher.Invoke(Sub() EarlyYearPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() EarlyYearPanel.Visibility = Visibility.Visible)
                                             End If
                                             If MDClass.Data("Дата выхода") = "0" Then
                                                 Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Visible)
                                             End If
                                             ' The Russian release panel is also hidden when its
                                             ' date string equals the world release string, for
                                             ' example both "45000"; SetEditor(False) applies the
                                             ' same rule to the numeric values.
                                             If MDClass.Data("Дата выхода в России") = "0" OrElse MDClass.Data("Дата выхода") = MDClass.Data("Дата выхода в России") Then
                                                 Dispatcher.Invoke(Sub() YearRusPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() YearRusPanel.Visibility = Visibility.Visible)
                                             End If
                                             If String.IsNullOrEmpty(MDClass.Data("От добавившего")) Then
                                                 Dispatcher.Invoke(Sub() UserDescrPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Dispatcher.Invoke(Sub() UserDescrPanel.Visibility = Visibility.Visible)
                                             End If
                                             ' Genre receives the stored topic string along with
                                             ' the material's section and subsection.
                                             Dispatcher.Invoke(Sub() Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel))
                                             ' Reached only if every step above succeeded, after
                                             ' the logo, screenshot and video loads were
                                             ' requested.
                                             BufferTCPFiles.ResetFilesPriority()
                                         Catch ex As Exception
                                             ' The console log gets the full exception text, while
                                             ' the user message below gets only ex.Message; the
                                             ' section name comes from GlobalRPM, not MDClass.
                                             Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
                                             Dispatcher.Invoke(Sub()
                                                                   GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
                                                               End Sub)
                                         End Try
                                     End Sub)
    End Sub
    ''' <summary>
    ''' True shows every field panel so empty ones can be filled, and it turns editing on. False
    ''' collapses panels whose field is empty.
    ''' </summary>
    Public Sub SetEditor(StatusEditor As Boolean)
        If StatusEditor = True Then
            DescrPanel.Visibility = Visibility.Visible
            OsobPanel.Visibility = Visibility.Visible
            OtherInfoPanel.Visibility = Visibility.Visible
            SystemPanel.Visibility = Visibility.Visible
            SystemPanel.Visibility = Visibility.Visible
            OrigNamePanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
            CreatorPanel.Visibility = Visibility.Visible
            IzdatPanel.Visibility = Visibility.Visible
            IzdatRusPanel.Visibility = Visibility.Visible
            LangInterfacePanel.Visibility = Visibility.Visible
            LangSoundPanel.Visibility = Visibility.Visible
            LangSoundOff.Visibility = Visibility.Visible
            EarlyYearPanel.Visibility = Visibility.Visible
            YearPanel.Visibility = Visibility.Visible
            YearRusPanel.Visibility = Visibility.Visible
            UserDescrPanel.Visibility = Visibility.Visible
        Else
            ' In view mode panels are only collapsed, never shown, so a panel already hidden stays
            ' hidden even if its field has since been filled.
            If Descr.IsEmpty Then DescrPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Osob.tData.Text) Then OsobPanel.Visibility = Visibility.Collapsed
            ' The system requirements count as empty when the plain text of the whole FlowDocument
            ' is null, empty or only whitespace.
            If String.IsNullOrWhiteSpace(New Documents.TextRange(SystemReq.Document.ContentStart, SystemReq.Document.ContentEnd).Text) Then SystemPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then OtherInfoPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OrigName.tData.Text) Then OrigNamePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Creator.tData.Text) Then CreatorPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Izdat.tData.Text) Then IzdatPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(IzdatRus.tData.Text) Then IzdatRusPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(LangInterface.tData.Text) Then LangInterfacePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(LangSound.tData.Text) Then LangSoundPanel.Visibility = Visibility.Collapsed
            ' The "not required" checkbox is hidden in view mode whatever its state.
            LangSoundOff.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(UserDescr.tData.Text) Then UserDescrPanel.Visibility = Visibility.Collapsed
            If EarlyYear.MyDateOA = 0 Then EarlyYearPanel.Visibility = Visibility.Collapsed
            If Year.MyDateOA = 0 Then YearPanel.Visibility = Visibility.Collapsed
            ' Same rule Init uses: hide the Russian date when it is unset or equals the world
            ' release date.
            If YearRus.MyDateOA = 0 OrElse Year.MyDateOA = YearRus.MyDateOA Then YearRusPanel.Visibility = Visibility.Collapsed
        End If
        ' The editor flags are applied in both modes, so the same call both opens and locks these
        ' controls.
        Izdat.Editor = StatusEditor
        IzdatRus.Editor = StatusEditor
        LangSound.Editor = StatusEditor
        LangInterface.Editor = StatusEditor
        YearRus.Editor = StatusEditor
        UserDescr.Editor = StatusEditor
        Logo.Editor = StatusEditor
        Osob.Editor = StatusEditor
        OtherInfo.Editor = StatusEditor
        ScreenShots.Editor = StatusEditor
        MyName.Editor = StatusEditor
        OrigName.Editor = StatusEditor
        Genre.Editor = StatusEditor
        Year.Editor = StatusEditor
        EarlyYear.Editor = StatusEditor
        Creator.Editor = StatusEditor
    End Sub
    ''' <summary>
    ''' Writes the marker text that Init compares against and disables LangSound so it cannot be
    ''' edited while the box is checked.
    ''' </summary>
    Private Sub LangSoundOff_Checked(sender As Object, e As RoutedEventArgs) Handles LangSoundOff.Checked
        If LangSoundOff.IsChecked = True Then
            LangSound.Text = "Не требуется"
            LangSound.IsEnabled = False
        End If
    End Sub
    ''' <summary>
    ''' Restores the stored voice language when MDClass.Data has that key; otherwise LangSound shows
    ''' its own default text. MDClass must already be set when the box is unchecked.
    ''' </summary>
    Private Sub LangSoundOff_Unchecked(sender As Object, e As RoutedEventArgs) Handles LangSoundOff.Unchecked
        If MDClass.Data.ContainsKey("Язык озвучки") = True Then
            LangSound.Text = MDClass.Data("Язык озвучки")
        Else
            LangSound.Text = LangSound.DefaultText
        End If
        LangSound.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Builds a message for CheckData, one missing item per line, each starting with a line break;
    ''' an empty result means nothing listed here is missing. Placeholder texts such as "Укажите
    ''' название", "Не указано" and "Неизвестно" count as missing. Tags are scored by GetPercentData
    ''' but not listed here.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim txtError As String = ""
        ' Either a world release date or an early-access date is enough; only both being 0 is
        ' reported.
        If Year.MyDateOA = 0 And EarlyYear.MyDateOA = 0 Then txtError &= vbNewLine & "Не указан год выпуска игры в мире или дата раннего доступа"
        If YearRus.MyDateOA = 0 Then txtError &= vbNewLine & "Не указан год выпуска игры в России"
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then txtError &= vbNewLine & "Укажите название игры"
        If String.IsNullOrEmpty(Genre.TextData) = True Then txtError &= vbNewLine & "Не выбрано ни одного жанра материала"
        If Logo.Count = 0 Then txtError &= vbNewLine & "Нет логотипа у материала"
        If Osob.Text = "Не указано" Or String.IsNullOrEmpty(Osob.Text) Then txtError &= vbNewLine & "Не указаны игровые особенности"
        If Izdat.Text = "Неизвестно" Or String.IsNullOrEmpty(Izdat.Text) Then txtError &= vbNewLine & "Укажите издательство"
        If IzdatRus.Text = "Неизвестно" Or String.IsNullOrEmpty(IzdatRus.Text) Then txtError &= vbNewLine & "Укажите издательство в России"
        If LangSound.Text = "Не указано" Or String.IsNullOrEmpty(LangSound.Text) Then txtError &= vbNewLine & "Не указан язык озвучивания в игре"
        If LangInterface.Text = "Не указано" Or String.IsNullOrEmpty(LangInterface.Text) Then txtError &= vbNewLine & "Не указан язык игрового интерфейса"
        If Creator.Text = "Неизвестно" Or String.IsNullOrEmpty(Creator.Text) Then txtError &= vbNewLine & "Не указан разработчик"
        If ScreenShots.Count = 0 Then txtError &= vbNewLine & "Добавьте скриншоты к игре"
        Return txtError
    End Function
    ''' <summary>
    ''' Starts at 100 and subtracts a fixed weight per missing field, for example only screenshots
    ''' and Russian date missing gives 100 - 10 - 2 = 88. All deductions together total 80, so the
    ''' result stays between 20 and 100 and cannot underflow the Byte. Reads controls, so it must
    ''' run on the UI thread.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim Percent As Byte = 100
        ' With neither a release nor an early-access date the score is 0, and the return comes
        ' before SetPercent, so the edit panel keeps its previous figure.
        If Year.MyDateOA = 0 And EarlyYear.MyDateOA = 0 Then Return 0
        If YearRus.MyDateOA = 0 Then Percent -= 2
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then Percent -= 8
        If Osob.Text = "Не указано" Or String.IsNullOrEmpty(Osob.Text) Then Percent -= 7
        If Izdat.Text = "Неизвестно" Or String.IsNullOrEmpty(Izdat.Text) Then Percent -= 5
        If IzdatRus.Text = "Неизвестно" Or String.IsNullOrEmpty(IzdatRus.Text) Then Percent -= 3
        If LangSound.Text = "Не указано" Or String.IsNullOrEmpty(LangSound.Text) Then Percent -= 7
        If LangInterface.Text = "Не указано" Or String.IsNullOrEmpty(LangInterface.Text) Then Percent -= 6
        If Creator.Text = "Неизвестно" Or String.IsNullOrEmpty(Creator.Text) Then Percent -= 6
        ' Missing user tags are read from the shared CommonElFull element rather than from a
        ' control of this view.
        If MDClass.CommonElFull.Tags.IsUserTags() = False Then Percent -= 6
        If String.IsNullOrEmpty(Genre.TextData) = True Then Percent -= 10
        If ScreenShots.Count = 0 Then Percent -= 10
        If Logo.Count = 0 Then Percent -= 10
        ' Pushes the score to the edit panel as a side effect, so every call, including those from
        ' CheckData, updates the displayed percentage.
        MDClass.CommonElFull.EditPanelParams.SetPercent(Percent)
        Return Percent
    End Function
    ''' <summary>
    ''' Recomputes the score whenever one of the listed fields loses focus; MyName, Creator and
    ''' Izdat also have other LostFocus handlers below.
    ''' </summary>
    Private Sub UpdatePercentFill(sender As Object, e As RoutedEventArgs) Handles Descr.LostFocus, Osob.LostFocus, ScreenShots.LostFocus, SystemReq.LostFocus, MyName.LostFocus, Genre.LostFocus, Creator.LostFocus, Izdat.LostFocus, IzdatRus.LostFocus, LangSound.LostFocus, LangInterface.LostFocus, YearRus.LostFocus, Logo.LostFocus, Year.LostFocus
        GetPercentData()
    End Sub
    ''' <summary>
    ''' Can be called from a worker thread because every control access is marshalled through the
    ''' Dispatcher. Returns Nothing when the fill percentage is below the edit panel's Priority,
    ''' after showing the missing items; callers must treat Nothing as "do not save". For example
    ''' Priority 90 and a score of 88 is rejected.
    ''' </summary>
    Public Function CheckData() As ConcurrentDictionary(Of String, String)
        Dim percentNow As Byte
        Me.Dispatcher.Invoke(Sub() percentNow = GetPercentData())
        If percentNow < MDClass.CommonElFull.EditPanelParams.Priority Then
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbNewLine & vbNewLine & "Текущий процент заполнения данными - " & percentNow, "Сохранение материала", 2, 0, "", 0))
            Return Nothing
        Else
            ' Keys match those Init reads from MDClass.Data, so saved values load back into the
            ' same controls.
            Dim resultData As New ConcurrentDictionary(Of String, String)
            Me.Dispatcher.Invoke(Sub()
                                     resultData.TryAdd("Логотип", Logo.Count.ToString)
                                     resultData.TryAdd("Название", MyName.Text)
                                     resultData.TryAdd("Оригинальное название", OrigName.Text)
                                     resultData.TryAdd("Тематика", Genre.TextData)
                                     resultData.TryAdd("Описание", El_EditDescrBox.CreateHTMLFromFlow(Descr.Document))
                                     resultData.TryAdd("Особенности", Osob.Text)
                                     ' Dates are saved as the string form of their OLE Automation
                                     ' number, with 0 meaning not set.
                                     resultData.TryAdd("Ранний доступ", EarlyYear.MyDateOA.ToString)
                                     resultData.TryAdd("Дата выхода", Year.MyDateOA.ToString)
                                     resultData.TryAdd("Дата выхода в России", YearRus.MyDateOA.ToString)
                                     resultData.TryAdd("Дополнительная информация", OtherInfo.Text)
                                     resultData.TryAdd("Системные", El_EditDescrBox.CreateHTMLFromFlow(SystemReq.Document))
                                     resultData.TryAdd("Язык озвучки", LangSound.Text)
                                     resultData.TryAdd("Интерфейс", LangInterface.Text)
                                     resultData.TryAdd("Разработчик", Creator.Text)
                                     resultData.TryAdd("Издательство", Izdat.Text)
                                     resultData.TryAdd("Издатель в России", IzdatRus.Text)
                                     resultData.TryAdd("От добавившего", UserDescr.Text)
                                     resultData.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                                     ' GetPercentData runs a second time here, so the saved
                                     ' percentage and the edit panel both reflect the values
                                     ' collected in this same UI call.
                                     resultData.TryAdd("Процент заполнения", GetPercentData().ToString)
                                     ' AndAlso binds tighter than Or, so this is True when either
                                     ' name is non-empty and differs from both its DefaultText and
                                     ' the trimmed text of its tData; Name_LostFocus uses the same
                                     ' test.
                                     resultData.TryAdd("Проверка имени", (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim() Or Not String.IsNullOrEmpty(OrigName.Text) AndAlso OrigName.Text <> OrigName.DefaultText AndAlso OrigName.Text <> OrigName.tData.Text.Trim).ToString)
                                 End Sub)
            Return resultData
        End If
    End Function
    ''' <summary>
    ''' Right-clicking the title copies its text and shows a tooltip at the mouse that closes on its
    ''' own; a clipboard failure, such as when it is in use, is reported as error 21.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(CType(sender, TextBlock).Text)
            Dim ts As ToolTip = New ToolTip With {.IsOpen = True, .Content = "Текст скопирован в буфер обмена!", .Placement = Primitives.PlacementMode.Mouse, .StaysOpen = False}
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus, OrigName.LostFocus
        ' The server check runs only while editing and only when one of the names passes the same
        ' test used for "Проверка имени"; otherwise the duplicate marker is hidden.
        If MDClass.StatusEditor = True And (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim() Or Not String.IsNullOrEmpty(OrigName.Text) AndAlso OrigName.Text <> OrigName.DefaultText AndAlso OrigName.Text <> OrigName.tData.Text.Trim) Then
            ' The texts are captured on the UI thread because the work item below must not read
            ' the controls itself.
            Dim tName As String = MyName.Text
            Dim tOrigName As String = OrigName.Text
            ThreadPool.QueueUserWorkItem(Sub()
                                             ' Result 0 hides the marker, 1 shows it with a
                                             ' duplicate warning, and any other value shows it
                                             ' with a server-check error text.
                                             Select Case getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, tName, tOrigName)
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
    ''' Stores the new rating in MDClass.Data as strings under the keys Init reads, so a later Init
    ''' shows it. When a preview element exists it is cast to R7P1_Prew and updated too, so PrewEl
    ''' must be of that type.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString
        If MDClass.PrewEl IsNot Nothing Then Dispatcher.Invoke(Sub() CType(MDClass.PrewEl, R7P1_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
    End Sub
    Private Sub Creator_LostFocus(sender As Object, e As RoutedEventArgs) Handles Creator.LostFocus, Izdat.LostFocus
        ' Shows the notice only when developer and publisher have the same non-blank text and the
        ' topic text does not contain "Инди"; Contains is case-sensitive, so other spellings of
        ' that word do not suppress it.
        If Creator.Text = Izdat.Text AndAlso Not String.IsNullOrWhiteSpace(Creator.Text) AndAlso Not String.IsNullOrWhiteSpace(Izdat.Text) AndAlso Not Genre.TextData.Contains("Инди") Then
            NotifBlockIndi.Visibility = Visibility.Visible
        Else
            NotifBlockIndi.Visibility = Visibility.Collapsed
        End If
    End Sub
End Class
