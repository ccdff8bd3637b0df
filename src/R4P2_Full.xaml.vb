' Shows the full card of one material and lets it be edited in a WPF view. The constructor scales
' the visual sizes. InitEmpty prepares a blank card for a new entry, while Init passes the loading
' of an existing one to ShowProc on a pool thread, which reads MDClass.Data and writes each value
' into the controls through Dispatcher.Invoke. SetEditor switches between editing and viewing,
' GetPercentData and CheckErrorsOnData score and list missing fields, and CheckData packs the
' field values for a server check once the score reaches the required priority. Losing focus on
' either name field asks the server whether that name already exists.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class R4P2_Full
    ''' <summary>
    ''' Must be assigned before InitEmpty or Init: both register NameExistBlock, Logo and
    ''' ScreenShots on it, and the handlers below read its Data, Razdel, Podrazdel, StatusEditor and
    ''' PrewEl.
    ''' </summary>
    Public Property MDClass As MaterialDirector

    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Title.FontSize = getVSize(Title.FontSize)
        ' The title font, logo limits, tb1 font and genre font are each passed through getVSize,
        ' replacing the markup values; this has to come after InitializeComponent, because the
        ' named elements exist only once it has run.
        Logo.MaxWidth = getVSize(Logo.MaxWidth)
        Logo.MaxHeight = getVSize(Logo.MaxHeight)
        tb1.FontSize = getVSize(tb1.FontSize)
        Genre.FontSize = getVSize(Genre.FontSize)
    End Sub

    ''' <summary>
    ''' Prepares a card for a material that does not exist yet, so nothing is read from MDClass.Data
    ''' and everything runs synchronously on the calling thread.
    ''' </summary>
    Public Sub InitEmpty()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots

        Title.Text = "Заголовок материала:" & vbCrLf & "[Название материала (год)]"
        ' The current user's ID is given as the owner, and 0 is given as the material ID; the logo
        ' uses 240 as its size argument and the screenshots use 160.
        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 240, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        ' A new material has no rating yet, so the rating view is hidden instead of initialised.
        RateView.Visibility = Visibility.Collapsed
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
        Duration.Init(0, 0)
    End Sub


    ''' <summary>
    ''' MDClass and its Data must be filled before this call. The load itself runs on a pool thread
    ''' in ShowProc, so this returns at once.
    ''' </summary>
    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        ' The element references are set on MDClass before the work is queued, so they are already
        ' in place when ShowProc and the rest of the program use them.
        ThreadPool.QueueUserWorkItem(AddressOf ShowProc)
    End Sub

    ''' <summary>
    ''' Editor mode shows every optional panel. View mode only collapses the panels whose field is
    ''' empty and never shows one. NamePanel is never hidden.
    ''' </summary>
    Public Sub SetEditor(StatusEditor As Boolean)
        ' Editor mode forces the panels visible even when their fields are empty, so every value
        ' can be filled in.
        If StatusEditor Then
            DescrPanel.Visibility = Windows.Visibility.Visible
            OrigNamePanel.Visibility = Windows.Visibility.Visible
            GenrePanel.Visibility = Windows.Visibility.Visible
            YearPanel.Visibility = Windows.Visibility.Visible
            AnnouncePanel.Visibility = Windows.Visibility.Visible
            AnnounceRusPanel.Visibility = Windows.Visibility.Visible
            CreatorPanel.Visibility = Windows.Visibility.Visible
            CountryPanel.Visibility = Windows.Visibility.Visible
            CostPanel.Visibility = Windows.Visibility.Visible
            DurationPanel.Visibility = Windows.Visibility.Visible
            ActorsPanel.Visibility = Windows.Visibility.Visible
            DopInfoPanel.Visibility = Windows.Visibility.Visible
        Else
            ' These checks read the controls' current contents, so they reflect only what ShowProc
            ' has filled in by the time this runs; the date and duration panels test for 0 instead
            ' of an empty string.
            If String.IsNullOrEmpty(Descr.tData.Text) Then DescrPanel.Visibility = Windows.Visibility.Collapsed
            If String.IsNullOrEmpty(OrigName.tData.Text) Then OrigNamePanel.Visibility = Windows.Visibility.Collapsed
            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Windows.Visibility.Collapsed
            If String.IsNullOrEmpty(Creator.tData.Text) Then CreatorPanel.Visibility = Windows.Visibility.Collapsed
            If String.IsNullOrEmpty(Year.tData.Text) Then YearPanel.Visibility = Windows.Visibility.Collapsed
            If Announce.MyDateOA = 0 Then AnnouncePanel.Visibility = Windows.Visibility.Collapsed
            If AnnounceRus.MyDateOA = 0 Then AnnounceRusPanel.Visibility = Windows.Visibility.Collapsed
            If String.IsNullOrEmpty(Country.tData.Text) Then CountryPanel.Visibility = Windows.Visibility.Collapsed
            If String.IsNullOrEmpty(Cost.tData.Text) Then CostPanel.Visibility = Windows.Visibility.Collapsed
            If Duration.TimeData = 0 Then DurationPanel.Visibility = Windows.Visibility.Collapsed
            If String.IsNullOrEmpty(Actors.tData.Text) Then ActorsPanel.Visibility = Windows.Visibility.Collapsed
            If String.IsNullOrEmpty(DopInfo.tData.Text) Then DopInfoPanel.Visibility = Windows.Visibility.Collapsed
        End If

        ' Each field control gets the same flag, including MyName and ScreenShots, which have no
        ' panel toggled above.
        Logo.Editor = StatusEditor
        Descr.Editor = StatusEditor
        MyName.Editor = StatusEditor
        OrigName.Editor = StatusEditor
        Genre.Editor = StatusEditor
        Year.Editor = StatusEditor
        Announce.Editor = StatusEditor
        AnnounceRus.Editor = StatusEditor
        Creator.Editor = StatusEditor
        Cost.Editor = StatusEditor
        Country.Editor = StatusEditor
        Duration.Editor = StatusEditor
        Actors.Editor = StatusEditor
        ScreenShots.Editor = StatusEditor
        DopInfo.Editor = StatusEditor

    End Sub

    ''' <summary>
    ''' Builds one message line per missing or placeholder field, each prefixed with a line break,
    ''' and returns an empty string when nothing is missing; CheckData appends the result directly
    ''' after its own sentence.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        CheckErrorsOnData = ""

        ' A year counts as missing when it is the placeholder "1700" or when the year control
        ' reports staterr.
        If Year.Text = "1700" Or Year.staterr Then CheckErrorsOnData &= vbCrLf & "Не указан год создания материала"
        If Announce.MyDateOA = 0 Then CheckErrorsOnData &= vbCrLf & "Не указана дата премьеры мультфильма в мире"
        If AnnounceRus.MyDateOA = 0 Then CheckErrorsOnData &= vbCrLf & "Не указана дата премьеры мультфильма в России"
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then CheckErrorsOnData &= vbCrLf & "Укажите название материала"
        If String.IsNullOrEmpty(Genre.TextData) Then CheckErrorsOnData &= vbCrLf & "Не выбрано ни одного жанра материала"
        If Duration.TimeData = 0 Then CheckErrorsOnData &= vbCrLf & "Не указана продолжительность видео"
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then CheckErrorsOnData &= vbCrLf & "Нет описания к видео материалу"
        If Logo.Count = 0 Then CheckErrorsOnData &= vbCrLf & "Нет логотипа у материала"
        If Country.Text = "---" Or String.IsNullOrEmpty(Country.Text) Then CheckErrorsOnData &= vbCrLf & "Не указана страна, которая принимала участие в создании мультфильма"
        If Cost.Text = "Неизвестно" Or String.IsNullOrEmpty(Cost.Text) Then CheckErrorsOnData &= vbCrLf & "Не указан бюджет мультфильма"
        If Creator.Text = "---" Or String.IsNullOrEmpty(Creator.Text) Then CheckErrorsOnData &= vbCrLf & "Не указан режиссер"
        If Actors.Text = "---" Or String.IsNullOrEmpty(Actors.Text) Then CheckErrorsOnData &= vbCrLf & "Укажите актеров и роли, которые они озвучивали"
        If ScreenShots.Count = 0 Then CheckErrorsOnData &= vbCrLf & "Добавьте скриншоты к видео"
    End Function

    Public Function GetPercentData() As Byte
        ' The deductions below add up to exactly 100, so the result falls to 0 when every field is
        ' missing and never goes below zero in the Byte. For example, a card lacking only its logo
        ' and screenshots scores 100 − 12 − 15 = 73.
        GetPercentData = 100
        ' Если не указана дата создания, то нет смысла проверять дальше
        If Year.staterr Then Return 0

        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then GetPercentData -= 10
        If String.IsNullOrEmpty(Genre.TextData) Then GetPercentData -= 12
        If Duration.TimeData = 0 Then GetPercentData -= 8
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then GetPercentData -= 9
        If Logo.Count = 0 Then GetPercentData -= 12
        If Year.Text = "1700" Or String.IsNullOrEmpty(Year.Text) Then GetPercentData -= 4
        If Announce.MyDateOA = 0 Then GetPercentData -= 4
        If AnnounceRus.MyDateOA = 0 Then GetPercentData -= 2
        If Country.Text = "Не указана" Or String.IsNullOrEmpty(Country.Text) Then GetPercentData -= 4
        If Cost.Text = "Неизвестно" Or String.IsNullOrEmpty(Cost.Text) Then GetPercentData -= 4
        If Creator.Text = "Не указан" Or String.IsNullOrEmpty(Creator.Text) Then GetPercentData -= 7
        If Actors.Text = "Не указано" Or String.IsNullOrEmpty(Actors.Text) Then GetPercentData -= 9
        ' Screenshots carry the largest single weight at 15, followed by genre and logo at 12
        ' each.
        If ScreenShots.Count = 0 Then GetPercentData -= 15

        Return GetPercentData
    End Function


#Region "Проверка данных на сервере"
    ''' <summary>
    ''' Can be called from any thread, because every control read goes through Dispatcher.Invoke. It
    ''' returns Nothing when the card is not filled in enough; otherwise it returns the field values
    ''' keyed by their Russian labels.
    ''' </summary>
    Public Function CheckData() As Concurrent.ConcurrentDictionary(Of String, String)
        Dim perc As Byte
        ' The score is computed on the UI thread and captured in a local variable, so the
        ' comparison below does not need to touch the controls.
        Dispatcher.Invoke(Sub() perc = GetPercentData())
        ' For example, with a required priority of 80 and a score of 73, the user sees the list
        ' from CheckErrorsOnData together with the current percentage, and nothing is sent.
        If perc < MDClass.CommonElFull.EditPanelParams.Priority Then
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbCrLf & vbCrLf & "Текущий процент заполнения данными - " & perc, "Сохранение материала", 2, 0, "", 0))
            Return Nothing
        End If

        ' Every value is converted to a string: counts and dates via ToString, and text fields as
        ' they appear in the controls.
        Dim CheckResult As New Concurrent.ConcurrentDictionary(Of String, String)
        Dispatcher.Invoke(Sub()
                              CheckResult.TryAdd("Логотип", Logo.Count.ToString)
                              CheckResult.TryAdd("Название", MyName.Text)
                              CheckResult.TryAdd("Оригинальное название", OrigName.Text)
                              CheckResult.TryAdd("Описание", Descr.Text)
                              CheckResult.TryAdd("Тематика", Genre.TextData)
                              CheckResult.TryAdd("Год", Year.Text)
                              CheckResult.TryAdd("Премьера", Announce.MyDateOA.ToString)
                              CheckResult.TryAdd("Премьера в России", AnnounceRus.MyDateOA.ToString)
                              CheckResult.TryAdd("Страна", Country.Text)
                              CheckResult.TryAdd("Бюджет", Cost.Text)
                              CheckResult.TryAdd("Продолжительность", Duration.TimeData.ToString)
                              CheckResult.TryAdd("Режиссер", Creator.Text)
                              CheckResult.TryAdd("В ролях", Actors.Text)
                              CheckResult.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                              CheckResult.TryAdd("Дополнительная информация", DopInfo.Text)
                              ' The percentage is computed again here inside the same UI call,
                              ' rather than reusing perc.
                              CheckResult.TryAdd("Процент заполнения", GetPercentData.ToString)
                              ' This is True when either name is non-empty, differs from its
                              ' DefaultText and differs from the trimmed text of its tData. It is
                              ' the same condition Name_LostFocus uses before it queries the
                              ' server.
                              CheckResult.TryAdd("Проверка имени", ((Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim) Or (Not String.IsNullOrEmpty(OrigName.Text) AndAlso OrigName.Text <> OrigName.DefaultText AndAlso OrigName.Text <> OrigName.tData.Text.Trim)).ToString)
                          End Sub)
        Return CheckResult
    End Function
#End Region


    ''' <summary>
    ''' Bound only to Title. The sender is cast to TextBlock and its text is placed on the
    ''' clipboard, and a tooltip then opens at the mouse to confirm the copy and closes on the next
    ''' click elsewhere.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(CType(sender, TextBlock).Text)
            Dim CopyScreenText As ToolTip = New ToolTip With {
                    .IsOpen = True,
                    .Content = "Текст скопирован в буфер обмена!",
                    .Placement = Primitives.PlacementMode.Mouse,
                    .StaysOpen = False
            }
        Catch ex As Exception
            ' Any exception from the cast or the clipboard is shown to the user as error 21 and is
            ' not passed on.
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both name fields, so leaving either one re-checks the pair of names together.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus, OrigName.LostFocus
        If MDClass.StatusEditor And ((Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim) Or (Not String.IsNullOrEmpty(OrigName.Text) AndAlso OrigName.Text <> OrigName.DefaultText AndAlso OrigName.Text <> OrigName.tData.Text.Trim)) Then
            ' The names are copied into locals on the UI thread, so the pool thread never reads
            ' the WPF controls, which belong to the UI thread.
            Dim QueueName As String = MyName.Text
            Dim QueueNameOrig As String = OrigName.Text
            ThreadPool.QueueUserWorkItem(
            Sub()
                ' A result of 0 hides the marker, and 1 shows it with the duplicate-name tooltip.
                ' Any other value shows it with the server-error tooltip, so a failed check stays
                ' visible to the user.
                Select Case getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, QueueName, QueueNameOrig)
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
            ' In view mode, or when neither name has changed, any marker left from an earlier
            ' check is cleared.
            Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Writes the new rating into MDClass.Data, so anything that reads the material's data later
    ''' sees the updated values.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        'Дополняем данными для построения панели рейтинга 
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString

        ' The preview element, when one is set, is refreshed with the same three values on the UI
        ' thread.
        If Not MDClass.PrewEl Is Nothing Then Dispatcher.Invoke(Sub() DirectCast(MDClass.PrewEl, R4P2_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
    End Sub

    ''' <summary>
    ''' Runs on a pool thread queued by Init. All control updates go through Dispatcher.Invoke,
    ''' either grouped into one call or one call per panel, while Logo.Init, ScreenShots.Init and
    ''' the file-queue reset are called directly on this thread.
    ''' </summary>
    Private Sub ShowProc()
        Try
            'Начинаем загрузку материала из БД
            Dim TitleText As String
            If String.IsNullOrEmpty(MDClass.Data("Оригинальное название")) Then
                ' For example, material 42 named "X" from 2001 gets the title "[42]:   X (2001)";
                ' with an original name "Y" it becomes "[42]:   X / Y (2001)", and MaterialName
                ' takes the same name part.
                TitleText = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название") & " (" & MDClass.Data("Год") & ")"
                'Дополняем данными для отправки сообщений
                GlobalRPM.MaterialName = MDClass.Data("Название")
            Else
                TitleText = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название") & " / " & MDClass.Data("Оригинальное название") & " (" & MDClass.Data("Год") & ")"
                'Дополняем данными для отправки сообщений
                GlobalRPM.MaterialName = MDClass.Data("Название") & " / " & MDClass.Data("Оригинальное название")
            End If
            ' MaterialName is set before UpdatePath runs, so the path it rebuilds already contains
            ' this material's name.
            Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath)
            Dispatcher.Invoke(Sub() Title.Text = TitleText)

            Logo.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Логотип"), 240, "Logo")
            ' The rating view is filled only when the data has a "Рейтинг" entry, and its
            ' MaterialID is set before Init; without that entry the view is collapsed.
            If MDClass.Data.ContainsKey("Рейтинг") Then
                RateView.MaterialID = MDClass.MaterialID
                Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
            Else
                Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Collapsed)
            End If
            Dispatcher.Invoke(Sub()
                                  Descr.Text = MDClass.Data("Описание")
                                  MyName.Text = MDClass.Data("Название")
                                  OrigName.Text = MDClass.Data("Оригинальное название")
                              End Sub)
            ' Panels collapse when their stored value is empty. The date and duration panels use
            ' "0" as their empty value instead.
            If MDClass.Data("Описание") = "" Then Dispatcher.Invoke(Sub() DescrPanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() DescrPanel.Visibility = Visibility.Visible)
            If MDClass.Data("Оригинальное название") = "" Then Dispatcher.Invoke(Sub() OrigNamePanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() OrigNamePanel.Visibility = Visibility.Visible)

            Dispatcher.Invoke(Sub() Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel))
            Dispatcher.Invoke(Sub()
                                  Year.Text = MDClass.Data("Год")
                                  Announce.MyDateOA = MDClass.Data("Премьера")
                                  AnnounceRus.MyDateOA = MDClass.Data("Премьера в России")
                                  Country.Text = MDClass.Data("Страна")
                                  Cost.Text = MDClass.Data("Бюджет")
                                  Duration.Init(MDClass.Data("Продолжительность"), 0)
                                  Creator.Text = MDClass.Data("Режиссер")
                                  Actors.Text = MDClass.Data("В ролях")
                                  DopInfo.Text = MDClass.Data("Дополнительная информация")
                              End Sub)

            ' These settings override whatever visibility earlier SetEditor calls had chosen for
            ' the same panels.
            If MDClass.Data("Год") = "" Then Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Visible)
            If MDClass.Data("Премьера") = "0" Then Dispatcher.Invoke(Sub() AnnouncePanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() AnnouncePanel.Visibility = Visibility.Visible)
            If MDClass.Data("Премьера в России") = "0" Then Dispatcher.Invoke(Sub() AnnounceRusPanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() AnnounceRusPanel.Visibility = Visibility.Visible)
            If MDClass.Data("Страна") = "" Then Dispatcher.Invoke(Sub() CountryPanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() CountryPanel.Visibility = Visibility.Visible)
            If MDClass.Data("Продолжительность") = "0" Then Dispatcher.Invoke(Sub() DurationPanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() DurationPanel.Visibility = Visibility.Visible)
            If MDClass.Data("Режиссер") = "" Then Dispatcher.Invoke(Sub() CreatorPanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() CreatorPanel.Visibility = Visibility.Visible)
            If MDClass.Data("В ролях") = "" Then Dispatcher.Invoke(Sub() ActorsPanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() ActorsPanel.Visibility = Visibility.Visible)
            If MDClass.Data("Дополнительная информация") = "" Then Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Collapsed) Else Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Visible)
            ' The stored screenshot count is passed with a size argument of 160, matching the one
            ' used in InitEmpty.
            ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Количество скриншотов"), 160, "")

            'Переводим все файлы в очередь на стандартный приоритет
            BufferTCPFiles.ResetFilesPriority()
        Catch ex As Exception
            ' The full exception text goes to the console log, while the user sees only
            ' ex.Message; both name the section through getNameRorPR on GlobalRPM's Razdel and
            ' Podrazdel.
            Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
        End Try
    End Sub

End Class
