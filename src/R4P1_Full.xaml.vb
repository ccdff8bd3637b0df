' Shows and edits one video material's card. ShowProc reads the string dictionary MDClass.Data on
' a worker thread and fills the title, logo, rating, text fields and screenshots, sending each
' control update to the UI thread. It also hides panels whose values are empty or "0". SetEditor
' switches every field between read-only and edit mode. CheckData scores completeness with
' GetPercentData, refuses to save below the edit panel's priority, and otherwise packs the fields
' back into a dictionary under the same keys. Name edits start a background existence check, and
' rating changes are written back into MDClass.Data and mirrored to a preview element.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Public Class R4P1_Full
    ''' <summary>
    ''' Supplies the data dictionary, section identifiers and editor state that every method here
    ''' reads. Nothing in this class assigns it, so it must be set from outside before InitEmpty,
    ''' Init or the event handlers run.
    ''' </summary>
    Public Property MDClass As MaterialDirector

    Public Sub New()
        InitializeComponent()
        ' Each size set in XAML is passed through getVSize and replaced with the result. This must
        ' follow InitializeComponent, which creates the controls.
        Title.FontSize = getVSize(Title.FontSize)
        Logo.MaxWidth = getVSize(Logo.MaxWidth)
        Logo.MaxHeight = getVSize(Logo.MaxHeight)
        tb1.FontSize = getVSize(tb1.FontSize)
        Genre.FontSize = getVSize(Genre.FontSize)
    End Sub

    ''' <summary>
    ''' Prepares the card for a new material without reading any data. The title shows a
    ''' placeholder, logo and screenshots start with material ID 0 and value 0, the rating is
    ''' hidden, the genre is empty and the duration is zero.
    ''' </summary>
    Public Sub InitEmpty()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        Title.Text = "Заголовок материала:" & vbNewLine & "[Название материала (год)]"
        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 240, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        RateView.Visibility = Visibility.Collapsed
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
        Duration.Init(0, 0)
    End Sub

    ''' <summary>
    ''' Loading runs on a thread pool thread, so this returns before the fields are filled. The
    ''' three registrations above happen synchronously first.
    ''' </summary>
    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        ThreadPool.QueueUserWorkItem(AddressOf ShowProc)
    End Sub

    Private Sub ShowProc()
        Try
            Dim TitleText As String
            ' Title example: MaterialID 42, name "Ночь", year "1999" and no original name give
            ' "[42]:   Ночь (1999)". With the original name "Night" the title becomes "[42]:
            ' Ночь / Night (1999)". MaterialName leaves out the ID and the year.
            If String.IsNullOrEmpty(MDClass.Data("Оригинальное название")) Then
                TitleText = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название") & " (" & MDClass.Data("Год") & ")"
                GlobalRPM.MaterialName = MDClass.Data("Название")
            Else
                TitleText = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название") & " / " & MDClass.Data("Оригинальное название") & " (" & MDClass.Data("Год") & ")"
                GlobalRPM.MaterialName = MDClass.Data("Название") & " / " & MDClass.Data("Оригинальное название")
            End If
            ' MaterialName is set just before UpdatePath runs on the UI thread, so the path is
            ' built from the new name.
            Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath)
            Dispatcher.Invoke(Sub() Title.Text = TitleText)
            Logo.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Логотип"), 240, "Logo")
            ' The rating keys are the only ones checked for presence. Every other key is indexed
            ' directly, so a missing key throws and ends in the Catch below.
            If MDClass.Data.ContainsKey("Рейтинг") Then
                RateView.MaterialID = MDClass.MaterialID
                Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
            Else
                Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Collapsed)
            End If
            ' All texts are assigned in one UI call, whether or not they are empty. Panel
            ' visibility is decided afterwards from the same Data values.
            Dispatcher.Invoke(Sub()
                                  Descr.Text = MDClass.Data("Описание")
                                  MyName.Text = MDClass.Data("Название")
                                  OrigName.Text = MDClass.Data("Оригинальное название")
                              End Sub)
            Dispatcher.Invoke(Sub() DescrPanel.Visibility = If(MDClass.Data("Описание") = "", Visibility.Collapsed, Visibility.Visible))
            Dispatcher.Invoke(Sub() OrigNamePanel.Visibility = If(MDClass.Data("Оригинальное название") = "", Visibility.Collapsed, Visibility.Visible))
            Dispatcher.Invoke(Sub()
                                  Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel)
                              End Sub)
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
            ' Text fields are hidden when their value is "". The two premiere dates and the
            ' duration are hidden when the stored string is "0", which is how CheckData writes
            ' those numbers with ToString.
            If MDClass.Data("Год") = "" Then
                Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() YearPanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("Премьера") = "0" Then
                Dispatcher.Invoke(Sub() AnnouncePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() AnnouncePanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("Премьера в России") = "0" Then
                Dispatcher.Invoke(Sub() AnnounceRusPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() AnnounceRusPanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("Страна") = "" Then
                Dispatcher.Invoke(Sub() CountryPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() CountryPanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("Бюджет") = "" Then
                Dispatcher.Invoke(Sub() CostPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() CostPanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("Продолжительность") = "0" Then
                Dispatcher.Invoke(Sub() DurationPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() DurationPanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("Режиссер") = "" Then
                Dispatcher.Invoke(Sub() CreatorPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() CreatorPanel.Visibility = Visibility.Visible)
            End If
            If MDClass.Data("В ролях") = "" Then
                Dispatcher.Invoke(Sub() ActorsPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() ActorsPanel.Visibility = Visibility.Visible)
            End If

            If MDClass.Data("Дополнительная информация") = "" Then
                Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Visible)
            End If
            ' Screenshots get the adder's code, the material ID and the stored screenshot count,
            ' following the same pattern as the logo call above.
            ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Количество скриншотов"), 160, "")

            BufferTCPFiles.ResetFilesPriority()
        Catch ex As Exception
            ' Any exception stops the remaining updates. The console gets the full exception text
            ' including the stack trace, while the user sees only ex.Message. Both messages name
            ' the current section taken from GlobalRPM.
            Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
        End Try
    End Sub

    ''' <summary>
    ''' With StatusEditor True, every optional panel is shown so empty fields can be filled. With
    ''' False, only panels whose control is empty or zero are collapsed, and non-empty panels keep
    ''' whatever visibility they had. The Editor flag is then passed to every field control,
    ''' including the logo and the screenshots.
    ''' </summary>
    Public Sub SetEditor(ByVal StatusEditor As Boolean)
        If StatusEditor Then
            DescrPanel.Visibility = Visibility.Visible
            OrigNamePanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
            YearPanel.Visibility = Visibility.Visible
            AnnouncePanel.Visibility = Visibility.Visible
            AnnounceRusPanel.Visibility = Visibility.Visible
            CreatorPanel.Visibility = Visibility.Visible
            CountryPanel.Visibility = Visibility.Visible
            CostPanel.Visibility = Visibility.Visible
            DurationPanel.Visibility = Visibility.Visible
            ActorsPanel.Visibility = Visibility.Visible
            DopInfoPanel.Visibility = Visibility.Visible
        Else
            If String.IsNullOrEmpty(Descr.tData.Text) Then DescrPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OrigName.tData.Text) Then OrigNamePanel.Visibility = Visibility.Collapsed
            ' The genre panel is hidden only here, never in ShowProc.
            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Creator.tData.Text) Then CreatorPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Year.tData.Text) Then YearPanel.Visibility = Visibility.Collapsed
            If Announce.MyDateOA = 0 Then AnnouncePanel.Visibility = Visibility.Collapsed
            If AnnounceRus.MyDateOA = 0 Then AnnounceRusPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Country.tData.Text) Then CountryPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Cost.tData.Text) Then CostPanel.Visibility = Visibility.Collapsed
            If Duration.TimeData = 0 Then DurationPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Actors.tData.Text) Then ActorsPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(DopInfo.tData.Text) Then DopInfoPanel.Visibility = Visibility.Collapsed
        End If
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
    ''' Builds a readable list of missing fields, each entry prefixed with a line break. The result
    ''' is "" when everything is filled; otherwise it starts with a newline, ready to append after
    ''' the colon in CheckData's message.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim errlist As String = ""
        ' The year counts as missing either when its value is "1700" or when the control reports
        ' staterr.
        If Year.Text = "1700" Or Year.staterr Then errlist &= vbNewLine & "Не указан год выпуска фильма"
        If Announce.MyDateOA = 0 Then errlist &= vbNewLine & "Не указана дата премьеры фильма в мире"
        If AnnounceRus.MyDateOA = 0 Then errlist &= vbNewLine & "Не указана дата премьеры фильма в России"
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then errlist &= vbNewLine & "Укажите название материала"
        If String.IsNullOrEmpty(Genre.TextData) Then errlist &= vbNewLine & "Не выбрано ни одного жанра материала"
        If Duration.TimeData = 0 Then errlist &= vbNewLine & "Не указана продолжительность видео"
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then errlist &= vbNewLine & "Нет описания к видео материалу"
        If Logo.Count = 0 Then errlist &= vbNewLine & "Нет логотипа у материала"
        If Country.Text = "---" Or String.IsNullOrEmpty(Country.Text) Then errlist &= vbNewLine & "Не указана страна, которая принимала участие в съемках"
        If Cost.Text = "Неизвестно" Or String.IsNullOrEmpty(Cost.Text) Then errlist &= vbNewLine & "Не указан бюджет фильма"
        If Creator.Text = "---" Or String.IsNullOrEmpty(Creator.Text) Then errlist &= vbNewLine & "Не указан режиссер"
        If Actors.Text = "---" Or String.IsNullOrEmpty(Actors.Text) Then errlist &= vbNewLine & "Укажите актеров и роли"
        If ScreenShots.Count = 0 Then errlist &= vbNewLine & "Добавьте скриншоты к видео"

        Return errlist
    End Function

    ''' <summary>
    ''' Starts at 100 and subtracts a fixed weight for each missing field. The weights add up to
    ''' exactly 100, so a fully empty card scores 0 and the Byte never goes below zero. Example: if
    ''' only the logo and the screenshots are missing, the score is 100 - 12 - 15 = 73.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim perc As Byte = 100
        ' A year error returns 0 at once, before any other field is looked at.
        If Year.staterr Then Return 0
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then perc -= 10
        If String.IsNullOrEmpty(Genre.TextData) Then perc -= 12
        If Duration.TimeData = 0 Then perc -= 8
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then perc -= 9
        If Logo.Count = 0 Then perc -= 12
        If Year.Text = "1700" Or String.IsNullOrEmpty(Year.Text) Then perc -= 4
        If Announce.MyDateOA = 0 Then perc -= 4
        If AnnounceRus.MyDateOA = 0 Then perc -= 2
        If Country.Text = "Не указана" Or String.IsNullOrEmpty(Country.Text) Then perc -= 4
        If Cost.Text = "Неизвестно" Or String.IsNullOrEmpty(Cost.Text) Then perc -= 4
        If Creator.Text = "Не указан" Or String.IsNullOrEmpty(Creator.Text) Then perc -= 7
        If Actors.Text = "Не указано" Or String.IsNullOrEmpty(Actors.Text) Then perc -= 9
        If ScreenShots.Count = 0 Then perc -= 15

        Return perc
    End Function

    ''' <summary>
    ''' Returns Nothing when the completeness score is below EditPanelParams.Priority, after showing
    ''' the missing-field list and the score. Otherwise it returns every field value as a string.
    ''' All control reads go through Dispatcher.Invoke, so the method can be called from a non-UI
    ''' thread.
    ''' </summary>
    Public Function CheckData() As ConcurrentDictionary(Of String, String)
        Dim perc As Byte
        Dispatcher.Invoke(Sub() perc = GetPercentData)
        ' Example: with priority 80, a score of 73 blocks saving and a score of 80 passes, because
        ' the comparison is strict.
        If perc < MDClass.CommonElFull.EditPanelParams.Priority Then
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbNewLine & vbNewLine & "Текущий процент заполнения данными - " & perc, "Сохранение материала", 2, 0, "", 0))
            Return Nothing
        End If

        ' Keys match those read from MDClass.Data in ShowProc, so a saved record reloads into the same
        ' fields.
        Dim cont As New ConcurrentDictionary(Of String, String)
        Dispatcher.Invoke(Sub()
                              ' The logo and the screenshots are stored as counts, which ShowProc
                              ' later passes back into their Init calls.
                              cont.TryAdd("Логотип", Logo.Count.ToString)
                              cont.TryAdd("Название", MyName.Text)
                              cont.TryAdd("Оригинальное название", OrigName.Text)
                              cont.TryAdd("Описание", Descr.Text)
                              cont.TryAdd("Тематика", Genre.TextData)
                              cont.TryAdd("Год", Year.Text)
                              cont.TryAdd("Премьера", Announce.MyDateOA.ToString)
                              cont.TryAdd("Премьера в России", AnnounceRus.MyDateOA.ToString)
                              cont.TryAdd("Страна", Country.Text)
                              cont.TryAdd("Бюджет", Cost.Text)
                              cont.TryAdd("Продолжительность", Duration.TimeData.ToString)
                              cont.TryAdd("Режиссер", Creator.Text)
                              cont.TryAdd("В ролях", Actors.Text)
                              cont.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                              cont.TryAdd("Дополнительная информация", DopInfo.Text)
                              ' The percentage is computed again here on the UI thread instead of
                              ' reusing perc.
                              cont.TryAdd("Процент заполнения", GetPercentData.ToString)
                              ' True when either name is non-empty and differs both from its
                              ' default text and from the trimmed tData text. The same test gates
                              ' the server check in Name_LostFocus.
                              cont.TryAdd("Проверка имени", ((Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim) Or (Not String.IsNullOrEmpty(OrigName.Text) AndAlso OrigName.Text <> OrigName.DefaultText AndAlso OrigName.Text <> OrigName.tData.Text.Trim)).ToString)
                          End Sub)
        Return cont
    End Function

    ''' <summary>
    ''' Right-clicking the title copies its text to the clipboard and opens a tooltip at the mouse
    ''' position. Clipboard failures are reported through GlobalMessageEl.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(CType(sender, TextBlock).Text)
            Dim tp As New ToolTip With {.IsOpen = True, .Content = "Текст скопирован в буфер обмена!", .Placement = Primitives.PlacementMode.Mouse, .StaysOpen = False}
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Handles focus loss from either name field. Outside editor mode, or when neither name passes
    ''' the change test, the warning block is simply hidden.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus, OrigName.LostFocus
        If MDClass.StatusEditor AndAlso ((Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim) Or (Not String.IsNullOrEmpty(OrigName.Text) AndAlso OrigName.Text <> OrigName.DefaultText AndAlso OrigName.Text <> OrigName.tData.Text.Trim)) Then
            ' The names are copied to locals on the UI thread, so the worker never reads the
            ' controls.
            Dim NameM = MyName.Text
            Dim OrigM = OrigName.Text
            ThreadPool.QueueUserWorkItem(Sub()
                                             ' Result 0 hides the warning and 1 shows it as a
                                             ' duplicate name. Any other value shows it as a
                                             ' server comparison error.
                                             Select Case getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, NameM, OrigM)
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
    ''' Stores the new rating back into MDClass.Data as strings so that a later ShowProc shows it.
    ''' It then refreshes the preview element's rating if one is set; PrewEl is cast to R4P1_Prew,
    ''' so it must be of that type.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString

        If Not MDClass.PrewEl Is Nothing Then
            Dispatcher.Invoke(Sub() CType(MDClass.PrewEl, R4P1_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
        End If
    End Sub
End Class
