' Shows one material's full card in a WPF view. The constructor scales fonts. Then InitEmpty
' prepares a blank card for a new material, or Init fills the card from the MaterialDirector's
' Data dictionary on a pool thread and sends each UI change through the Dispatcher. SetEditor
' switches every field control between viewing and editing. CheckData scores how complete the
' entered fields are and refuses below the required priority; otherwise it packs the fields into a
' dictionary under the same keys that Init reads. MDClass must be assigned before InitEmpty, Init,
' CheckData, Name_LostFocus or the rating handler run, since each dereferences it without a check.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports TalmeLin.El_ScreenPanel

Public Class R5P1_Full
    ''' <summary>
    ''' Director of the shown material: it supplies Razdel, Podrazdel, MaterialID and the Data
    ''' dictionary, and it receives references to this card's logo, screenshot and name-check
    ''' controls.
    ''' </summary>
    Public Property MDClass As MaterialDirector
    Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        'Title
        Title.FontSize = getVSize(Title.FontSize)
        TopGenre.FontSize = getVSize(TopGenre.FontSize)
        'Logo
        Logo.MaxWidth = getVSize(Logo.MaxWidth)
        Logo.MaxHeight = getVSize(Logo.MaxHeight)

        ' Auto-marking in the capabilities field is on for any nonzero in_automarks parameter
        ' value.
        FuncProg.AutoMarking = Parameters("in_automarks").Value <> 0
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        tb3.FontSize = getVSize(tb3.FontSize)
        tb4.FontSize = getVSize(tb4.FontSize)
        tb5.FontSize = getVSize(tb5.FontSize)
        tb6.FontSize = getVSize(tb6.FontSize)
        tb7.FontSize = getVSize(tb7.FontSize)
        tb8.FontSize = getVSize(tb8.FontSize)
        tb9.FontSize = getVSize(tb9.FontSize)
        tb10.FontSize = getVSize(tb10.FontSize)
        tb11.FontSize = getVSize(tb11.FontSize)
        Licence.FontSize = getVSize(Licence.FontSize)
        Genre.FontSize = getVSize(Genre.FontSize)
    End Sub
    Public Sub InitEmpty()
        ' Hands the director the name-check indicator, logo and screenshot controls; Init does the
        ' same, so either path leaves the director able to reach them.
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        Title.Text = "Название материала"
        TopGenre.Text = "Категории материала"
        ' Material id 0 and image count 0, with the current user as owner, start the logo and
        ' screenshot galleries empty; Init later passes the real owner, id and stored count with
        ' the same 240 and 160 arguments.
        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 240, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        ' A new material has no votes yet, so the rating view is hidden.
        RateView.Visibility = Visibility.Hidden
        Licence.Init("")
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
    End Sub
    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        ' Reading MDClass.Data and the gallery Init calls happen on a pool thread. Every text or
        ' visibility change on a control goes through Dispatcher.Invoke, which blocks until the UI
        ' thread has applied it, so the steps below keep their order.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             ' Example: MaterialID 42 with the name Foo gives the
                                             ' header "[42]:   Foo".
                                             Dim MaterialTitle As String = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название")
                                             ' The plain name, without the id prefix, also goes to
                                             ' GlobalRPM so that the path it shows can be rebuilt.
                                             GlobalRPM.MaterialName = MDClass.Data("Название")
                                             Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath())
                                             Me.Dispatcher.Invoke(Sub()
                                                                      Title.Text = MaterialTitle
                                                                      TopGenre.Text = MDClass.Data("Тематика")
                                                                  End Sub)
                                             Logo.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Логотип"), 240, "Logo")
                                             Me.Dispatcher.Invoke(Sub()
                                                                      Descr.Text = MDClass.Data("Описание")
                                                                      FuncProg.Text = MDClass.Data("Возможности")
                                                                      OtherInfo.Text = MDClass.Data("Дополнительная информация")
                                                                  End Sub)
                                             ' Empty sections are hidden here.
                                             Me.Dispatcher.Invoke(Sub() DescrPanel.Visibility = If(MDClass.Data("Описание") = "", Visibility.Hidden, Visibility.Visible))
                                             Me.Dispatcher.Invoke(Sub() FuncProgPanel.Visibility = If(MDClass.Data("Возможности") = "", Visibility.Hidden, Visibility.Visible))
                                             Me.Dispatcher.Invoke(Sub() OtherInfoPanel.Visibility = If(MDClass.Data("Дополнительная информация") = "", Visibility.Hidden, Visibility.Visible))

                                             'Мнение посетителей
                                             If MDClass.Data.ContainsKey("Рейтинг") Then
                                                 ' The rating keys are optional in Data. When they
                                                 ' are present, the view gets the material id plus
                                                 ' the total, vote count and own rating; otherwise it
                                                 ' is hidden.
                                                 RateView.MaterialID = MDClass.MaterialID
                                                 Me.Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Hidden)
                                             End If
                                             ' The screenshot count comes from Data as stored
                                             ' text, with the adder's code as owner, matching the
                                             ' logo call above.
                                             ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Количество скриншотов"), 160, "")
                                             Me.Dispatcher.Invoke(Sub()
                                                                      MyName.Text = MDClass.Data("Название")
                                                                      Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel)
                                                                      Systems.Text = MDClass.Data("Система")
                                                                      Lang.Text = MDClass.Data("Язык")
                                                                      Licence.Init(MDClass.Data("Лицензия"))
                                                                      Creator.Text = MDClass.Data("Разработчик")
                                                                      Site.Text = MDClass.Data("Сайт")
                                                                  End Sub)
                                             ' Genre uses IsNullOrEmpty while the other panels
                                             ' compare with an empty string; in VB an = ""
                                             ' comparison is also true for Nothing, so both forms
                                             ' hide the panel on a missing value.
                                             Me.Dispatcher.Invoke(Sub() GenrePanel.Visibility = If(String.IsNullOrEmpty(MDClass.Data("Тематика")), Visibility.Hidden, Visibility.Visible))
                                             Me.Dispatcher.Invoke(Sub() SystemsPanel.Visibility = If(MDClass.Data("Система") = "", Visibility.Hidden, Visibility.Visible))
                                             Me.Dispatcher.Invoke(Sub() LangPanel.Visibility = If(MDClass.Data("Язык") = "", Visibility.Hidden, Visibility.Visible))
                                             Me.Dispatcher.Invoke(Sub() CreatorPanel.Visibility = If(MDClass.Data("Разработчик") = "", Visibility.Hidden, Visibility.Visible))
                                             Me.Dispatcher.Invoke(Sub() SitePanel.Visibility = If(MDClass.Data("Сайт") = "", Visibility.Hidden, Visibility.Visible))
                                             ' Runs only after every step above has succeeded; a
                                             ' failure anywhere skips it and goes to the handler.
                                             BufferTCPFiles.ResetFilesPriority()
                                         Catch ex As Exception
                                             ' Any exception is logged with its full text and
                                             ' shown to the user with only its message; UI changes
                                             ' already applied before the failure stay on the
                                             ' card.
                                             Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
                                             Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
                                         End Try
                                     End Sub)
    End Sub
    Public Sub SetEditor(ByVal StatusEditor As Boolean)
        ' Editing shows every panel so that empty fields can be filled in.
        If StatusEditor Then
            DescrPanel.Visibility = Visibility.Visible
            FuncProgPanel.Visibility = Visibility.Visible
            OtherInfoPanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
            SystemsPanel.Visibility = Visibility.Visible
            LangPanel.Visibility = Visibility.Visible
            CreatorPanel.Visibility = Visibility.Visible
            SitePanel.Visibility = Visibility.Visible
        Else
            ' Leaving edit mode only hides panels whose content is empty and never re-shows one.
            ' Genre is judged by its DefaultText, the others by their tData text.
            If String.IsNullOrEmpty(Descr.tData.Text) Then DescrPanel.Visibility = Visibility.Hidden
            If String.IsNullOrEmpty(FuncProg.tData.Text) Then FuncProgPanel.Visibility = Visibility.Hidden
            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then OtherInfoPanel.Visibility = Visibility.Hidden
            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Visibility.Hidden
            If String.IsNullOrEmpty(Systems.tData.Text) Then SystemsPanel.Visibility = Visibility.Hidden
            If String.IsNullOrEmpty(Lang.tData.Text) Then LangPanel.Visibility = Visibility.Hidden
            If String.IsNullOrEmpty(Creator.tData.Text) Then CreatorPanel.Visibility = Visibility.Hidden
            If String.IsNullOrEmpty(Site.tData.Text) Then SitePanel.Visibility = Visibility.Hidden
        End If
        ' Every field control gets the same flag, including Logo, ScreenShots, MyName and Licence,
        ' whose panels are not toggled above.
        Logo.Editor = StatusEditor
        Descr.Editor = StatusEditor
        FuncProg.Editor = StatusEditor
        OtherInfo.Editor = StatusEditor
        ScreenShots.Editor = StatusEditor
        MyName.Editor = StatusEditor
        Genre.Editor = StatusEditor
        Systems.Editor = StatusEditor
        Lang.Editor = StatusEditor
        Licence.Editor = StatusEditor
        Creator.Editor = StatusEditor
        Site.Editor = StatusEditor
    End Sub
    ''' <summary>
    ''' Collects one line per missing field, each prefixed with a line break, so an empty result
    ''' means nothing is missing. Placeholder prompts and "Неизвестно" count the same as empty text.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim Errors As String = ""
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then Errors &= vbCrLf & "Укажите название программы"
        If String.IsNullOrEmpty(Genre.TextData) Then Errors &= vbCrLf & "Не выбрано ни одной категории материала"
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then Errors &= vbCrLf & "Нет описания программы"
        If FuncProg.Text = "Расскажите о ключевых функциях программы" Or String.IsNullOrEmpty(FuncProg.Text) Then Errors &= vbCrLf & "Нет описания основных возможностей программы"
        If Logo.Count = 0 Then Errors &= vbCrLf & "Нет логотипа у материала"
        If Systems.Text = "Неизвестно" Or String.IsNullOrEmpty(Systems.Text) Then Errors &= vbCrLf & "Не указана система, для которой разработана программа"
        If Lang.Text = "Неизвестно" Or String.IsNullOrEmpty(Lang.Text) Then Errors &= vbCrLf & "Укажите язык интерфейса программы"
        If Licence.Text = "Неизвестно" Or String.IsNullOrEmpty(Licence.Text) Then Errors &= vbCrLf & "Укажите тип лицензии ПО"
        If Creator.Text = "Неизвестно" Or String.IsNullOrEmpty(Creator.Text) Then Errors &= vbCrLf & "Не указан разработчик"
        If Site.Text = "Неизвестно" Or String.IsNullOrEmpty(Site.Text) Then Errors &= vbCrLf & "Не указан сайт программы"
        If ScreenShots.Count = 0 Then Errors &= vbCrLf & "Добавьте скриншоты к материалу"
        Return Errors
    End Function

    ''' <summary>
    ''' Starts at 100 and subtracts a fixed weight for each missing field. The weights add up to
    ''' exactly 100, so the Byte never goes below zero. Example: with only screenshots and logo
    ''' missing, 100 - 8 - 8 = 84. A missing name returns 0 at once, and OtherInfo carries no
    ''' weight.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim Percent As Byte = 100
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then Return 0
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then Percent -= 18
        If FuncProg.Text = "Расскажите о ключевых функциях программы" Or String.IsNullOrEmpty(FuncProg.Text) Then Percent -= 8
        If Systems.Text = "Неизвестно" Or String.IsNullOrEmpty(Systems.Text) Then Percent -= 10
        If Lang.Text = "Неизвестно" Or String.IsNullOrEmpty(Lang.Text) Then Percent -= 10
        If Licence.Text = "Неизвестно" Or String.IsNullOrEmpty(Licence.Text) Then Percent -= 7
        If Creator.Text = "Неизвестно" Or String.IsNullOrEmpty(Creator.Text) Then Percent -= 7
        If Site.Text = "Неизвестно" Or String.IsNullOrEmpty(Site.Text) Then Percent -= 7
        If String.IsNullOrEmpty(Genre.TextData) Then Percent -= 17
        If ScreenShots.Count = 0 Then Percent -= 8
        If Logo.Count = 0 Then Percent -= 8
        Return Percent
    End Function
    ''' <summary>
    ''' Returns Nothing after telling the user what is missing when the fill percentage is below the
    ''' priority required by the edit panel; otherwise returns the field values keyed as in
    ''' MDClass.Data.
    ''' </summary>
    Public Function CheckData() As ConcurrentDictionary(Of String, String)
        Dim PercentComplite As Byte
        ' Invoke is synchronous, so PercentComplite is set before the comparison, and the controls
        ' are read on the UI thread whichever thread calls this method.
        Me.Dispatcher.Invoke(Sub() PercentComplite = GetPercentData())
        ' Example: a required priority of 90 with 84 percent filled shows the message and aborts;
        ' an equal value passes.
        If PercentComplite < MDClass.CommonElFull.EditPanelParams.Priority Then
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbCrLf & vbCrLf & "Текущий процент заполнения данными - " & PercentComplite, "Сохранение материала", 2, 0, "", 0))
            Return Nothing
        End If
        Dim data As New ConcurrentDictionary(Of String, String)
        Me.Dispatcher.Invoke(Sub()
                                 ' Logo and screenshots are stored as counts, not as images.
                                 data.TryAdd("Логотип", Logo.Count.ToString)
                                 data.TryAdd("Название", MyName.Text)
                                 data.TryAdd("Тематика", Genre.TextData)
                                 data.TryAdd("Описание", Descr.Text)
                                 data.TryAdd("Возможности", FuncProg.Text)
                                 data.TryAdd("Дополнительная информация", OtherInfo.Text)
                                 data.TryAdd("Система", Systems.Text)
                                 data.TryAdd("Язык", Lang.Text)
                                 data.TryAdd("Лицензия", Licence.Text)
                                 data.TryAdd("Разработчик", Creator.Text)
                                 data.TryAdd("Сайт", Site.Text)
                                 data.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                                 ' The percentage is computed again here, on the UI thread, rather
                                 ' than reusing the earlier value.
                                 data.TryAdd("Процент заполнения", GetPercentData().ToString)
                                 ' True only when the name is non-empty and differs both from the
                                 ' control's DefaultText and from its trimmed tData text, the same
                                 ' test Name_LostFocus applies before querying the server.
                                 data.TryAdd("Проверка имени", (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim).ToString)
                             End Sub)
        ' The dictionary is complete at this point because the Invoke above waited for the UI
        ' thread.
        Return data
    End Function

    ''' <summary>
    ''' Wired only to Title. It copies the sender's text and shows a tooltip at the pointer, which
    ''' closes by itself because StaysOpen is False; any failure is reported as a message.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(DirectCast(sender, TextBlock).Text)
            Dim tip = New ToolTip() With {
                    .IsOpen = True,
                    .Content = "Текст скопирован в буфер обмена!",
                    .Placement = Primitives.PlacementMode.Mouse,
                    .StaysOpen = False
                }
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' In edit mode, a meaningful name is checked against the server for duplicates within the same
    ''' Razdel and Podrazdel; in every other case the warning is hidden.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus
        If MDClass.StatusEditor And (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim) Then
            'Не пустое
            Dim Name As String = MyName.Text
            ' The name is copied to a local first, so the pool thread does not read the control.
            ThreadPool.QueueUserWorkItem(Sub()
                                             ' Status 0 hides the warning, 1 shows it as a
                                             ' duplicate, and any other value shows it as a failed
                                             ' server check.
                                             Select Case getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, Name, "")
                                                 Case 0
                                                     'Не существует
                                                     Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Hidden)
                                                 Case 1
                                                     'Существует
                                                     Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Visible)
                                                     Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Материал с таким названием уже существует!")
                                                 Case Else
                                                     'ошибка
                                                     Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Visible)
                                                     Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Ошибка сверки имени материала на сервере")
                                             End Select
                                         End Sub)


        Else
            'Пустое
            Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Hidden)
        End If



    End Sub

    ''' <summary>
    ''' Writes the new rating back into MDClass.Data as strings under the keys Init reads, so a
    ''' later Init shows them. When the director has a preview element, the values are mirrored onto
    ''' it, and that element must then be an R5P1_Prew or the cast throws.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString
        If MDClass.PrewEl IsNot Nothing Then Me.Dispatcher.Invoke(Sub() DirectCast(MDClass.PrewEl, R5P1_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
    End Sub
End Class
