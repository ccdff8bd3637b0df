''' <summary>
''' Shows and edits one music album held by a MaterialDirector (MDClass), which must be set before
''' any method or handler here runs, since each reads it. The constructor scales the header, logo
''' and text sizes. InitEmpty prepares blank controls for a new album, while Init fills the controls
''' from MDClass.Data on a pool thread and routes control updates through the Dispatcher. SetEditor
''' switches every field between edit and view mode. CheckErrorsOnData and GetPercentData apply the
''' same field tests, and CheckData compares the score with the edit panel priority before packing
''' the field values, under the same keys Init reads, for saving.
''' </summary>
Public Class R1P2_Full
    ''' <summary>
    ''' Public backing field for MDClass, so callers can set either the field or the property with
    ''' the same effect.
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
    Public Sub New()
        InitializeComponent()

        ' Each design-time size goes through getVSize so the header, logo and text block follow
        ' one common scaling.
        Title.FontSize = getVSize(Title.FontSize)
        TopGenre.FontSize = getVSize(TopGenre.FontSize)
        Logo.MaxWidth = getVSize(Logo.MaxWidth)
        Logo.MaxHeight = getVSize(Logo.MaxHeight)
        CompList.AutoMarking = Parameters("in_automarks").Value
        tb1.FontSize = getVSize(tb1.FontSize)

        ' Offers "Сборник" as a ready choice for the performer field.
        SingerGroup.SetFastChoices({"Сборник"})
    End Sub
    ''' <summary>
    ''' Gives MDClass references to the name warning block, logo and screenshot controls, then
    ''' starts them for a new material: the current user as uploader, material id 0 and no stored
    ''' images; the rating is hidden because there is nothing to rate yet.
    ''' </summary>
    Public Sub InitEmpty()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots

        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 250, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        RateView.Visibility = Visibility.Collapsed
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
        Duration.Init(0, 0)
    End Sub
    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots

        ' The whole load runs on a pool thread, so Init returns before the controls are filled,
        ' and anything that reads them right after Init may still see the old values.
        System.Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' For example, MaterialID 42 and name "Abbey Road" give "[42]:   Abbey Road".
                    Dim GlobalTitle As String = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название")
                    GlobalRPM.MaterialName = MDClass.Data("Название")
                    ' MaterialName is set before UpdatePath runs on the UI thread, so the path is
                    ' rebuilt with the new name.
                    Me.Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath())

                    Me.Dispatcher.Invoke(Sub()
                                             Title.Text = GlobalTitle
                                             TopGenre.Text = MDClass.Data("Тематика")
                                         End Sub)

                    ' "Логотип" holds an image count, because CheckData stores Logo.Count under
                    ' that key.
                    Logo.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Логотип"), 250, "Logo")

                    Me.Dispatcher.Invoke(Sub()
                                             Descr.Text = MDClass.Data("Описание")
                                             CompList.Text = MDClass.Data("Список композиций")
                                             OtherInfo.Text = MDClass.Data("Дополнительная информация")
                                         End Sub)

                    ' Empty fields hide their panels in view mode, and filled ones show them.
                    Me.Dispatcher.Invoke(Sub() DescrPanel.Visibility = If(MDClass.Data("Описание") = "", Visibility.Collapsed, Visibility.Visible))
                    Me.Dispatcher.Invoke(Sub() CompListPanel.Visibility = If(MDClass.Data("Список композиций") = "", Visibility.Collapsed, Visibility.Visible))
                    Me.Dispatcher.Invoke(Sub() OtherInfoPanel.Visibility = If(MDClass.Data("Дополнительная информация") = "", Visibility.Collapsed, Visibility.Visible))


                    ' The rating keys are optional; when "Рейтинг" is absent the rating view is
                    ' hidden instead of being started.
                    If MDClass.Data.ContainsKey("Рейтинг") Then
                        RateView.MaterialID = MDClass.MaterialID
                        Me.Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
                    Else
                        Me.Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Collapsed)
                    End If

                    Me.Dispatcher.Invoke(Sub()
                                             MyName.Text = MDClass.Data("Название")
                                             Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel)
                                             SingerGroup.Text = MDClass.Data("Исполнитель")
                                             Year.Text = MDClass.Data("Год релиза")
                                             TrackCount.Text = MDClass.Data("Треков")
                                             Duration.Init(MDClass.Data("Продолжительность"), 1)
                                         End Sub)

                    ' Genre is tested with IsNullOrEmpty, while the other fields compare with ""
                    ' only.
                    Me.Dispatcher.Invoke(Sub() GenrePanel.Visibility = If(String.IsNullOrEmpty(MDClass.Data("Тематика")), Visibility.Collapsed, Visibility.Visible))
                    Me.Dispatcher.Invoke(Sub() SingerGroupPanel.Visibility = If(MDClass.Data("Исполнитель") = "", Visibility.Collapsed, Visibility.Visible))
                    Me.Dispatcher.Invoke(Sub() YearPanel.Visibility = If(MDClass.Data("Год релиза") = "", Visibility.Collapsed, Visibility.Visible))
                    Me.Dispatcher.Invoke(Sub() TrackCountPanel.Visibility = If(MDClass.Data("Треков") = "", Visibility.Collapsed, Visibility.Visible))
                    ' Duration is stored as the text of TimeData, so an unset duration arrives as
                    ' "0" rather than as an empty string.
                    Me.Dispatcher.Invoke(Sub() DurationPanel.Visibility = If(MDClass.Data("Продолжительность") = "0", Visibility.Collapsed, Visibility.Visible))
                    ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Количество скриншотов"), 160, "")

                    ' Runs only after every control has been started; an exception earlier skips
                    ' it and goes to the log and message below.
                    BufferTCPFiles.ResetFilesPriority()
                Catch ex As Exception
                    ' The log line gets the full exception text, while the user message gets only
                    ' ex.Message.
                    Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
                    Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
                End Try
            End Sub)
    End Sub
    ''' <summary>
    ''' Edit mode shows every panel so empty fields can be filled. View mode makes the performer,
    ''' year, track and duration panels visible and then collapses any of them that are empty. The
    ''' description, composition, extra info and genre panels are only ever collapsed here, so when
    ''' their text is not empty they keep the visibility they already had.
    ''' </summary>
    Public Sub SetEditor(StatusEditor As Boolean)
        If StatusEditor Then
            DescrPanel.Visibility = Visibility.Visible
            CompListPanel.Visibility = Visibility.Visible
            OtherInfoPanel.Visibility = Visibility.Visible

            GenrePanel.Visibility = Visibility.Visible
            SingerGroupPanel.Visibility = Visibility.Visible
            YearPanel.Visibility = Visibility.Visible
            TrackCountPanel.Visibility = Visibility.Visible
            DurationPanel.Visibility = Visibility.Visible
        Else
            SingerGroupPanel.Visibility = Visibility.Visible
            YearPanel.Visibility = Visibility.Visible
            TrackCountPanel.Visibility = Visibility.Visible
            DurationPanel.Visibility = Visibility.Visible

            ' View mode tests the inner tData text, while the checks below test the control's
            ' Text.
            If String.IsNullOrEmpty(Descr.tData.Text) Then DescrPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(CompList.tData.Text) Then CompListPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then OtherInfoPanel.Visibility = Visibility.Collapsed

            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(SingerGroup.tData.Text) Then SingerGroupPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Year.tData.Text) Then YearPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(TrackCount.tData.Text) Then TrackCountPanel.Visibility = Visibility.Collapsed
            If Duration.TimeData = 0 Then DurationPanel.Visibility = Visibility.Collapsed
        End If

        Logo.Editor = StatusEditor
        Descr.Editor = StatusEditor
        CompList.Editor = StatusEditor
        OtherInfo.Editor = StatusEditor

        MyName.Editor = StatusEditor
        Genre.Editor = StatusEditor
        SingerGroup.Editor = StatusEditor
        Year.Editor = StatusEditor
        TrackCount.Editor = StatusEditor
        Duration.Editor = StatusEditor
        ScreenShots.Editor = StatusEditor
    End Sub
    ''' <summary>
    ''' Each failed test adds a newline and a message, so the result is empty when all fields pass
    ''' and otherwise starts with a newline, which CheckData places under its own header line.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim Elements As String = ""
        ' Placeholder texts count as empty, in the same way as a missing value.
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then Elements &= vbNewLine & "Укажите название музыкального альбома"
        If String.IsNullOrEmpty(Genre.TextData) Then Elements &= vbNewLine & "Не выбран музыкальный жанр"
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then Elements &= vbNewLine & "Нет описания альбома"
        If CompList.Text = "Укажите какие композиции и на скольки дисках" Or String.IsNullOrEmpty(CompList.Text) Then Elements &= vbNewLine & "Укажите список композиций альбома"
        If Logo.Count = 0 Then Elements &= vbNewLine & "Нет логотипа у материала"
        If SingerGroup.Text = "Неизвестно" Or String.IsNullOrEmpty(SingerGroup.Text) Then Elements &= vbNewLine & "Не указан исполнитель"
        ' Year "1700" and track count "2000" are treated as unset values, just like an input error
        ' flag.
        If Year.Text = "1700" Or Year.staterr Then Elements &= vbNewLine & "Не указан год релиза альбома"
        If TrackCount.Text = "2000" Or TrackCount.staterr Then Elements &= vbNewLine & "Не указано количество треков в альбоме"
        If Duration.TimeData = 0 Then Elements &= vbNewLine & "Не указана общая продолжительность"
        If ScreenShots.Count = 0 Then Elements &= vbNewLine & "Укажите дополнительные изображения альбома"
        Return Elements
    End Function
    ''' <summary>
    ''' Starts at 100 and removes a weight for each missing field. The weights add up to exactly
    ''' 100, so the Byte never goes below zero. A missing name returns 0 at once, and additional
    ''' info is not scored. For example, a missing logo and no screenshots give 100 - 15 - 5 = 80.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim Percent As Byte = 100
        If (MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text)) Then Return 0
        If (Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text)) Then Percent -= 10
        If (CompList.Text = "Укажите какие композиции и на скольки дисках" Or String.IsNullOrEmpty(CompList.Text)) Then Percent -= 15
        If (SingerGroup.Text = "Неизвестно" Or String.IsNullOrEmpty(SingerGroup.Text)) Then Percent -= 15
        If (Year.Text = "1700" Or Year.staterr) Then Percent -= 5
        If (TrackCount.Text = "2000" Or TrackCount.staterr) Then Percent -= 10
        If (Duration.TimeData = 0) Then Percent -= 10
        If (String.IsNullOrEmpty(Genre.TextData)) Then Percent -= 15
        If (Logo.Count = 0) Then Percent -= 15
        If (ScreenShots.Count = 0) Then Percent -= 5
        Return Percent
    End Function
    ''' <summary>
    ''' Can be called from any thread, since every control read goes through Dispatcher.Invoke. It
    ''' returns Nothing when the fill percent is below the edit panel priority; for example, with a
    ''' priority of 90 and a score of 80 the user sees the list of missing items and nothing is
    ''' saved.
    ''' </summary>
    Public Function CheckData() As Concurrent.ConcurrentDictionary(Of String, String)
        Dim CurrentPercent As Byte
        Me.Dispatcher.Invoke(Sub() CurrentPercent = GetPercentData())
        If CurrentPercent < MDClass.CommonElFull.EditPanelParams.Priority Then
            ' CheckErrorsOnData is called inside the dispatched lambda, so it also reads the
            ' controls on the UI thread.
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbNewLine & vbNewLine & "Текущий процент заполнения данными - " & CurrentPercent, "Сохранение материала", 2, 0, "", 0))
            Return Nothing
        Else
            Dim Data As New Concurrent.ConcurrentDictionary(Of String, String)
            Me.Dispatcher.Invoke(Sub()
                                     ' These keys match the ones Init reads, so the saved data
                                     ' loads back into the same controls; the logo and screenshot
                                     ' entries store image counts, not images.
                                     Data.TryAdd("Логотип", Logo.Count.ToString)
                                     Data.TryAdd("Название", MyName.Text)
                                     Data.TryAdd("Тематика", Genre.TextData)
                                     Data.TryAdd("Описание", Descr.Text)
                                     Data.TryAdd("Список композиций", CompList.Text)
                                     Data.TryAdd("Дополнительная информация", OtherInfo.Text)
                                     Data.TryAdd("Исполнитель", SingerGroup.Text)
                                     Data.TryAdd("Год релиза", Year.Text)
                                     Data.TryAdd("Треков", TrackCount.Text)
                                     Data.TryAdd("Продолжительность", Duration.TimeData.ToString)
                                     Data.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                                     ' The percent is calculated again here, so the stored value
                                     ' matches the values that are saved.
                                     Data.TryAdd("Процент заполнения", GetPercentData().ToString)
                                     ' True only under the same name test that Name_LostFocus uses
                                     ' to start the server name check.
                                     Data.TryAdd("Проверка имени", (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim).ToString)
                                 End Sub)
            Return Data
        End If
    End Function

    #Region "Общий функционал"
    ''' <summary>
    ''' Handles a right click on the title: it copies the text and opens a tooltip at the mouse that
    ''' closes once it loses focus, and any error is shown as error 21.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(CType(sender, TextBlock).Text)

            Dim tltp As New ToolTip With {.IsOpen = True}
            tltp.Content = "Текст скопирован в буфер обмена!"
            tltp.Placement = System.Windows.Controls.Primitives.PlacementMode.Mouse
            tltp.StaysOpen = False
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub
    #End Region
    #Region "Название"
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus
        ' The name is checked only in editor mode and only when it passes the name test; it is
        ' copied into a local so the pool thread never reads the control.
        If MDClass.StatusEditor And (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim) Then
            Dim RazdName As String = MyName.Text
            System.Threading.ThreadPool.QueueUserWorkItem(
                Sub()
                    ' 0 means no material with this name, 1 means one already exists, and any
                    ' other value is treated as a failed server check.
                    Select Case getStatusExistOfMaterial(Me.Dispatcher, MDClass.Razdel, MDClass.Podrazdel, RazdName, "")
                        Case 0
                            Me.Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Collapsed)
                        Case 1
                            Me.Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Visible)
                            Me.Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Материал с таким названием уже существует!")
                        Case Else
                            Me.Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Visible)
                            Me.Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Ошибка сверки имени материала на сервере")
                    End Select
                End Sub)
        Else
            ' In every other case the duplicate-name warning is hidden.
            Me.Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Collapsed)
        End If
    End Sub
    #End Region
    #Region "Рейтинг"
    ''' <summary>
    ''' Writes the new rating back into MDClass.Data as strings, so a later Init shows the new
    ''' values, then updates the preview element's rating view when a preview exists.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString

        If MDClass.PrewEl IsNot Nothing Then Me.Dispatcher.Invoke(Sub() CType(MDClass.PrewEl, R1P2_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
    End Sub
    #End Region
End Class
