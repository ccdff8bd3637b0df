' Shows one material in full (title, logo, screenshots, rating, description and metadata fields)
' and lets an editor change them. Init fills the controls from MDClass.Data on a thread-pool
' thread and sends every control update through the Dispatcher. InitEmpty prepares the same
' controls for a material that has no ID yet. SetEditor switches the child controls between
' viewing and editing and shows or hides their panels. Before saving, CheckData scores how
' complete the data is with GetPercentData and rejects a low score with the list from
' CheckErrorsOnData; otherwise it returns the fields under the same keys Init reads. MDClass must
' be assigned before either Init method runs, because both use it at once.
Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Controls

Public Class R6P2_Full
    ''' <summary>
    ''' Holds the material's data dictionary, section, subsection and editor state. Set it before
    ''' InitEmpty or Init; each of those gives it back references to NameExistBlock, Logo and
    ''' ScreenShots.
    ''' </summary>
    Public Property MDClass As MaterialDirector
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Title.FontSize = getVSize(Title.FontSize)
        ' Every size taken from the XAML, including the title font above, is replaced by its
        ' getVSize result. This has to come after InitializeComponent, because that call creates
        ' the named controls.
        Me.Logo.MaxWidth = getVSize(Me.Logo.MaxWidth)
        Me.Logo.MaxHeight = getVSize(Me.Logo.MaxHeight)
        Me.tb1.FontSize = getVSize(Me.tb1.FontSize)
        Me.NameExistBlock.FontSize = getVSize(Me.NameExistBlock.FontSize)
        Me.Genre.FontSize = getVSize(Me.Genre.FontSize)

    End Sub
    ''' <summary>
    ''' Prepares the view for a material that is not yet stored. Logo and screenshots get material
    ''' ID 0 and image count 0 under the current user's ID, the rating is hidden and the genre
    ''' picker starts with no selection. Controls are written directly here, so it has to run on the
    ''' UI thread, unlike Init.
    ''' </summary>
    Public Sub InitEmpty()
        ' Lets MDClass reach these controls directly; Init hands over the same three.
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots

        Title.Text = "Заголовок материала"
        ' Material ID and image count are both 0 because nothing is stored yet. Init passes the
        ' real ID and the stored counts, and 600 instead of 240 for the logo.
        Me.Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 240, "Logo")
        Me.ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        ' A new material has no votes, so the rating control is collapsed instead of being
        ' initialised.
        RateView.Visibility = Windows.Visibility.Collapsed
        Me.Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)

    End Sub
    ''' <summary>
    ''' Fills every control from MDClass.Data without blocking the caller. Values are read on a pool
    ''' thread and written to the controls through Dispatcher.Invoke.
    ''' </summary>
    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots

        ' Dispatcher.Invoke is synchronous, so this thread waits for each UI update to finish and
        ' the updates are applied in the order written.
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       ' The ID is shown in brackets before the name. For
                                                       ' example, ID 42 and the name "Лес" give "[42]:
                                                       ' Лес".
                                                       Dim TitleText As String = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название")

                                                       ' GlobalRPM stores the current name, and its path is
                                                       ' rebuilt on the UI thread right after.
                                                       ModFS.GlobalRPM.MaterialName = MDClass.Data("Название")
                                                       Dispatcher.Invoke(Sub() ModFS.GlobalRPM.UpdatePath())
                                                       Me.Dispatcher.Invoke(Sub() Title.Text = TitleText)
                                                       'logo
                                                       Me.Logo.Init(MDClass.Razdel, MDClass.Podrazdel, CInt(MDClass.Data("Код добавившего")), MDClass.MaterialID, CByte(MDClass.Data("Логотип")), 600, "Logo")
                                                       ' Only some materials have a "Рейтинг" key. When it
                                                       ' is present, the vote count and own-rating keys are
                                                       ' read as well; without it the rating control is
                                                       ' collapsed.
                                                       If MDClass.Data.ContainsKey("Рейтинг") Then
                                                           RateView.MaterialID = MDClass.MaterialID
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    RateView.Init(CInt(MDClass.Data("Рейтинг")), CInt(MDClass.Data("Проголосовало")), CByte(MDClass.Data("Рейтинг свой")))
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub() RateView.Visibility = Windows.Visibility.Collapsed)
                                                       End If
                                                       Me.Dispatcher.Invoke(Sub()
                                                                                ' The description is stored as HTML and turned into
                                                                                ' a flow document here. CheckData turns it back with
                                                                                ' CreateHTMLFromFlow.
                                                                                Descr.Document = El_EditDescrBox.CreateFlowFromHTML(MDClass.Data("Описание"))
                                                                                OtherInfo.Text = MDClass.Data("Дополнительная информация")
                                                                            End Sub)
                                                       ' Every optional field follows the same rule: an
                                                       ' empty value collapses its panel and any other
                                                       ' value shows it. So a panel hidden for one material
                                                       ' reappears for the next one that has data.
                                                       If String.IsNullOrEmpty(MDClass.Data("Описание")) Then
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    DescrPanel.Visibility = Visibility.Collapsed
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    DescrPanel.Visibility = Visibility.Visible
                                                                                End Sub)
                                                       End If
                                                       If String.IsNullOrEmpty(MDClass.Data("Дополнительная информация")) Then
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    OtherInfoPanel.Visibility = Visibility.Collapsed
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    OtherInfoPanel.Visibility = Visibility.Visible
                                                                                End Sub)
                                                       End If
                                                       ' The image count comes from "Количество
                                                       ' скриншотов", which CheckData writes from
                                                       ' ScreenShots.Count. CByte throws OverflowException
                                                       ' above 255, and the Catch below reports it.
                                                       Me.ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, CInt(MDClass.Data("Код добавившего")), MDClass.MaterialID, CByte(MDClass.Data("Количество скриншотов")), 160, "")


                                                       Me.Dispatcher.Invoke(Sub()
                                                                                Me.MyName.Text = MDClass.Data("Название")

                                                                                Me.Author.Text = MDClass.Data("Автор")
                                                                                Me.Formats.Text = MDClass.Data("Типы файлов")
                                                                                Me.Prog.Text = MDClass.Data("ПО")
                                                                                Me.SizePixel.Text = MDClass.Data("Размеры")
                                                                                Me.DopData.Text = MDClass.Data("Дополнения")
                                                                                ' The date is stored as the text of a Double and
                                                                                ' parsed with ICult as the format provider.
                                                                                ' CheckData writes it back with the same provider.
                                                                                CreateDate.MyDateOA = Double.Parse(MDClass.Data("Дата создания"), ICult)
                                                                                LinkSource.Text = MDClass.Data("Источник")
                                                                            End Sub)
                                                       If String.IsNullOrEmpty(MDClass.Data("Автор")) Then
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    AuthorPanel.Visibility = Visibility.Collapsed
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    AuthorPanel.Visibility = Visibility.Visible
                                                                                End Sub)
                                                       End If
                                                       If String.IsNullOrEmpty(MDClass.Data("Типы файлов")) Then
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    FormatsPanel.Visibility = Visibility.Collapsed
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    FormatsPanel.Visibility = Visibility.Visible
                                                                                End Sub)
                                                       End If
                                                       If String.IsNullOrEmpty(MDClass.Data("ПО")) Then
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    ProgPanel.Visibility = Visibility.Collapsed
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    ProgPanel.Visibility = Visibility.Visible
                                                                                End Sub)
                                                       End If
                                                       If String.IsNullOrEmpty(MDClass.Data("Размеры")) Then
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    SizePixelPanel.Visibility = Visibility.Collapsed
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    SizePixelPanel.Visibility = Visibility.Visible
                                                                                End Sub)
                                                       End If
                                                       If String.IsNullOrEmpty(MDClass.Data("Дополнения")) Then
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    DopDataPanel.Visibility = Visibility.Collapsed
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    DopDataPanel.Visibility = Visibility.Visible
                                                                                End Sub)
                                                       End If
                                                       ' Unlike the text fields, the date panel is hidden
                                                       ' when the stored text is exactly "0", not when it
                                                       ' is empty.
                                                       If MDClass.Data("Дата создания") = "0" Then
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    CreateDatePanel.Visibility = Visibility.Collapsed
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    CreateDatePanel.Visibility = Visibility.Visible
                                                                                End Sub)
                                                       End If
                                                       If String.IsNullOrEmpty(MDClass.Data("Источник")) Then
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    LinkSourcePanel.Visibility = Visibility.Collapsed
                                                                                End Sub)
                                                       Else
                                                           Me.Dispatcher.Invoke(Sub()
                                                                                    LinkSourcePanel.Visibility = Visibility.Visible
                                                                                End Sub)
                                                       End If
                                                       ' The genre picker is given the stored "Тематика"
                                                       ' text, the same value CheckData reads back from
                                                       ' Genre.TextData.
                                                       Me.Dispatcher.Invoke(Sub() Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel))
                                                       ' Reached only when every step above succeeded; any
                                                       ' exception jumps straight to the Catch.
                                                       BufferTCPFiles.ResetFilesPriority()
                                                   Catch ex As Exception
                                                       ' Any failure, such as a value that CInt, CByte or
                                                       ' Double.Parse cannot convert, is written to the
                                                       ' console log and also shown to the user. The
                                                       ' message names the section from GlobalRPM, not from
                                                       ' MDClass.
                                                       Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
                                                       Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
                                                   End Try
                                               End Sub)
    End Sub
    ''' <summary>
    ''' Editor mode shows every panel so that empty fields can be filled in. Leaving it only
    ''' collapses panels whose field is empty. It never makes a panel visible.
    ''' </summary>
    Public Sub SetEditor(StatusEditor As Boolean)
        If StatusEditor Then
            DescrPanel.Visibility = Visibility.Visible
            OtherInfoPanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
            AuthorPanel.Visibility = Visibility.Visible
            FormatsPanel.Visibility = Visibility.Visible
            ProgPanel.Visibility = Visibility.Visible
            SizePixelPanel.Visibility = Visibility.Visible
            DopDataPanel.Visibility = Visibility.Visible
            CreateDatePanel.Visibility = Visibility.Visible
            LinkSourcePanel.Visibility = Visibility.Visible
        Else
            ' Descr is tested with IsEmpty and the date against 0.0; the other fields are tested
            ' by their text.
            If Descr.IsEmpty Then DescrPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then OtherInfoPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Author.tData.Text) Then AuthorPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Formats.tData.Text) Then FormatsPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Prog.tData.Text) Then ProgPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(SizePixel.tData.Text) Then SizePixelPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(DopData.tData.Text) Then DopDataPanel.Visibility = Visibility.Collapsed
            If CreateDate.MyDateOA = 0.0R Then CreateDatePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(LinkSource.tData.Text) Then LinkSourcePanel.Visibility = Visibility.Collapsed
        End If
        ' Both branches then pass the same flag to each editable child. Descr and RateView are not
        ' among them.
        Logo.Editor = StatusEditor
        OtherInfo.Editor = StatusEditor
        ScreenShots.Editor = StatusEditor
        MyName.Editor = StatusEditor
        Genre.Editor = StatusEditor
        Author.Editor = StatusEditor
        Formats.Editor = StatusEditor
        Prog.Editor = StatusEditor
        SizePixel.Editor = StatusEditor
        DopData.Editor = StatusEditor
        CreateDate.Editor = StatusEditor
        LinkSource.Editor = StatusEditor
    End Sub
    ''' <summary>
    ''' Adds one line for each missing item, each line preceded by a newline, so an empty result
    ''' means nothing is missing. The placeholder texts "Укажите название" and "Неизвестно" count as
    ''' missing, just like empty text. For example, no logo and no date give vbNewLine &amp; "Нет
    ''' логотипа у материала" &amp; vbNewLine &amp; "Не указана дата создания материала". CheckData
    ''' appends this directly after a colon.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim res As String = ""
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then res = res & vbNewLine & "Укажите название материала"
        If String.IsNullOrEmpty(Genre.TextData) Then res = res & vbNewLine & "Не выбрано ни одной категории материала"
        If Logo.Count = 0 Then res = res & vbNewLine & "Нет логотипа у материала"
        If CreateDate.MyDateOA = 0.0R Then res = res & vbNewLine & "Не указана дата создания материала"
        If Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Author.Text) Then res = res & vbNewLine & "Не указан автор"
        If Formats.Text = "Неизвестно" Or String.IsNullOrEmpty(Formats.Text) Then res = res & vbNewLine & "Укажите форматы файлов"
        If Prog.Text = "Неизвестно" Or String.IsNullOrEmpty(Prog.Text) Then res = res & vbNewLine & "Не указаны поддерживаемые программы"
        If SizePixel.Text = "Неизвестно" Or String.IsNullOrEmpty(SizePixel.Text) Then res = res & vbNewLine & "Не указан размер изображения"
        If DopData.Text = "Неизвестно" Or String.IsNullOrEmpty(DopData.Text) Then res = res & vbNewLine & "Укажите дополнительные сведения о файлах"
        If LinkSource.Text = "Неизвестно" Or String.IsNullOrEmpty(LinkSource.Text) Then res = res & vbNewLine & "Укажите адрес первоисточника"
        If ScreenShots.Count = 0 Then res = res & vbNewLine & "Добавьте дополнительные изображения"
        Return res
    End Function
    ''' <summary>
    ''' Starts at 100 and subtracts a fixed weight for each missing item, using the same placeholder
    ''' tests as CheckErrorsOnData. A missing name returns 0 at once. The weights add up to 90, so
    ''' the Byte never falls below 10 while a name is set. For example, a named material lacking
    ''' only a logo and screenshots scores 100 - 20 - 7 = 73.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim res As Byte = 100
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then Return 0
        If CreateDate.MyDateOA = 0.0R Then res = res - 5
        If Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Author.Text) Then res = res - 5
        If Formats.Text = "Неизвестно" Or String.IsNullOrEmpty(Formats.Text) Then res = res - 10
        If Prog.Text = "Неизвестно" Or String.IsNullOrEmpty(Prog.Text) Then res = res - 15
        If SizePixel.Text = "Неизвестно" Or String.IsNullOrEmpty(SizePixel.Text) Then res = res - 5
        If DopData.Text = "Неизвестно" Or String.IsNullOrEmpty(DopData.Text) Then res = res - 3
        If LinkSource.Text = "Неизвестно" Or String.IsNullOrEmpty(LinkSource.Text) Then res = res - 3
        If String.IsNullOrEmpty(Genre.TextData) Then res = res - 17
        If ScreenShots.Count = 0 Then res = res - 7
        If Logo.Count = 0 Then res = res - 20
        Return res
    End Function
    ''' <summary>
    ''' Can be called off the UI thread, because every control read is wrapped in a synchronous
    ''' Dispatcher.Invoke, so perc is set before the comparison. If the score is below the edit
    ''' panel's Priority (for example 73 against 80), a message is shown and Nothing is returned.
    ''' Otherwise it returns the fields under Init's keys, plus the score and a name-check flag.
    ''' </summary>
    Public Function CheckData() As ConcurrentDictionary(Of String, String)
        Dim perc As Byte
        Dispatcher.Invoke(Sub()
                              perc = GetPercentData()
                          End Sub)
        If perc < MDClass.CommonElFull.EditPanelParams.Priority Then
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbNewLine & vbNewLine & "Текущий процент заполнения данными - " & perc, "Сохранение материала", 2, 0, "", 0)
                              End Sub)
            Return Nothing
        End If
        ' Every key below is distinct, so each TryAdd succeeds.
        Dim res As New ConcurrentDictionary(Of String, String)
        Dispatcher.Invoke(Sub()
                              res.TryAdd("Логотип", Logo.Count.ToString)
                              res.TryAdd("Название", MyName.Text)
                              ' The flow document goes back to HTML, the form Init reads with
                              ' CreateFlowFromHTML.
                              res.TryAdd("Описание", El_EditDescrBox.CreateHTMLFromFlow(Descr.Document))
                              res.TryAdd("Тематика", Genre.TextData)
                              res.TryAdd("Дополнительная информация", OtherInfo.Text)
                              res.TryAdd("ПО", Prog.Text)
                              res.TryAdd("Типы файлов", Formats.Text)
                              res.TryAdd("Автор", Author.Text)
                              res.TryAdd("Дополнения", DopData.Text)
                              res.TryAdd("Размеры", SizePixel.Text)
                              ' Written with ICult so that Init's Double.Parse, using the same
                              ' provider, reads the same text back.
                              res.TryAdd("Дата создания", CreateDate.MyDateOA.ToString(ICult))
                              res.TryAdd("Источник", LinkSource.Text)
                              res.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                              ' The score is computed again instead of reusing perc; both calls
                              ' read the same controls.
                              res.TryAdd("Процент заполнения", GetPercentData.ToString)
                              ' Same test that Name_LostFocus uses before asking the server,
                              ' stored as "True" or "False".
                              res.TryAdd("Проверка имени", (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim()).ToString)
                          End Sub)
        Return res
    End Function

    ''' <summary>
    ''' Right-clicking the title copies its text to the clipboard. A tooltip opened at the mouse
    ''' confirms the copy and closes on the next click elsewhere because StaysOpen is False. A
    ''' clipboard failure is shown as error 21.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(CType(sender, TextBlock).Text)
            Dim openPopup As New ToolTip
            openPopup.IsOpen = True
            openPopup.Content = "Текст скопирован в буфер обмена!"
            openPopup.Placement = Controls.Primitives.PlacementMode.Mouse
            openPopup.StaysOpen = False
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub
    ''' <summary>
    ''' Checks the name with the server when focus leaves the field. This happens only in editor
    ''' mode and only for a real name: not empty, not the default text and not equal to tData's
    ''' trimmed text. In every other case the warning block is hidden.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus
        If MDClass.StatusEditor And Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim() Then
            ' The text is copied before queuing because the pool thread cannot read the control.
            Dim NameText As String = MyName.Text
            System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       ' Result 0 hides the warning. Result 1 shows it with
                                                       ' a duplicate-name tooltip. Any other result shows
                                                       ' it with a server-error tooltip.
                                                       Select Case getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, NameText, "")

                                                           Case 0
                                                               Dispatcher.Invoke(Sub()
                                                                                     NameExistBlock.Visibility = Visibility.Collapsed
                                                                                 End Sub)

                                                           Case 1
                                                               Dispatcher.Invoke(Sub()

                                                                                     NameExistBlock.Visibility = Visibility.Visible
                                                                                 End Sub)

                                                               Dispatcher.Invoke(Sub()

                                                                                     NameExistBlock.ToolTip = "Материал с таким названием уже существует!"
                                                                                 End Sub)


                                                           Case Else
                                                               Dispatcher.Invoke(Sub()

                                                                                     NameExistBlock.Visibility = Visibility.Visible
                                                                                 End Sub)

                                                               Dispatcher.Invoke(Sub()

                                                                                     NameExistBlock.ToolTip = "Ошибка сверки имени материала на сервере"
                                                                                 End Sub)
                                                       End Select
                                                   End Sub)

        Else
            Dispatcher.Invoke(Sub()
                                  NameExistBlock.Visibility = Visibility.Collapsed
                              End Sub)
        End If

    End Sub

    ''' <summary>
    ''' When the rating control reports a vote, the three values are stored in MDClass.Data so a
    ''' later Init shows them. The preview element, if one exists, is re-initialised on the UI
    ''' thread with the same numbers.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString
        If MDClass.PrewEl IsNot Nothing Then Me.Dispatcher.Invoke(Sub() CType(MDClass.PrewEl, R6P2_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))

    End Sub
End Class
