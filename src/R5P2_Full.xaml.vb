' Code-behind for a WPF view that shows one material record in full and lets it be edited. The
' owner assigns MDClass first, then calls InitEmpty for a new record or Init for an existing one.
' Init reads the fields of MDClass.Data on a thread-pool worker and hands each change to the
' controls through Dispatcher.Invoke. SetEditor switches every field control between viewing and
' editing. GetPercentData, CheckErrorsOnData and CheckData judge how complete the entered data is
' and gather it into a dictionary for saving, while the event handlers copy the title, check that
' the name is unique and pass rating changes on to MDClass and its preview element.
Imports System.Threading
Imports System.Windows.Threading
Imports WpfAnimatedGif
Public Class R5P2_Full

#Region "Переменные"
    ''' <summary>
    ''' Shared with the owner and must be set before InitEmpty, Init, CheckData or the name and
    ''' rating handlers run, since all of them read it; both init methods also hand it references to
    ''' the name marker, logo and screenshot controls.
    ''' </summary>
    Public Property MDClass As MaterialDirector
#End Region

    Public Sub New()

        InitializeComponent()
        ' The sizes set in XAML are treated as base values and passed through getVSize, so each
        ' size here is replaced by its scaled result exactly once per instance.
        Title.FontSize = getVSize(Title.FontSize)
        TopGenre.FontSize = getVSize(TopGenre.FontSize)
        Logo.MaxWidth = getVSize(Logo.MaxWidth)
        Logo.MaxHeight = getVSize(Logo.MaxHeight)
        ' Auto-marking on the feature text control follows the "in_automarks" setting from
        ' Parameters.
        FuncProg.AutoMarking = Parameters("in_automarks").Value
        tb1.FontSize = getVSize(tb1.FontSize)
        Licence.FontSize = getVSize(Licence.FontSize)
        Genre.FontSize = getVSize(Genre.FontSize)
        ' Preset values offered as quick picks in the bitness field.
        SystemsBit.SetFastChoices({"x32", "x64", "x32, x64"})
    End Sub
#Region "Управление"
    ''' <summary>
    ''' Sets up the view for a record that does not exist yet: placeholder title text, logo and
    ''' screenshots owned by the current user with material id 0 and a count of 0, and the rating
    ''' hidden because a new record has none.
    ''' </summary>
    Public Sub InitEmpty()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        Title.Text = "Название системы"
        TopGenre.Text = "Линейка систем"
        ' The 240 passed here and the 160 for screenshots are the same values Init passes, so both
        ' entry points size these galleries alike.
        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 240, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")
        RateView.Visibility = Visibility.Collapsed
        Licence.Init("")
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
    End Sub
    ''' <summary>
    ''' The control references are given to MDClass on the calling thread before the worker starts,
    ''' so they are in place even if reading the data fails later.
    ''' </summary>
    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        ' Each step runs in order on the worker, and an exception at any point jumps to the Catch,
        ' leaving the steps already done applied and the rest untouched.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             ' The heading joins the id and the name; for id 42
                                             ' and name "X" it reads "[42]:   X".
                                             Dim TitleText As String = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название")
                                             GlobalRPM.MaterialName = MDClass.Data("Название")
                                             ' The name is stored in GlobalRPM before UpdatePath
                                             ' runs, so the rebuilt path already shows this
                                             ' material's name.
                                             Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath())
                                             Dispatcher.Invoke(Sub()
                                                                   Title.Text = TitleText
                                                                   TopGenre.Text = MDClass.Data("Тематика")
                                                               End Sub)
                                             ' Logo.Init is called straight from the worker
                                             ' thread, unlike the text assignments around it, and
                                             ' receives the stored logo value as its count
                                             ' argument.
                                             Logo.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Логотип"), 240, "Logo")
                                             Dispatcher.Invoke(Sub()
                                                                   Descr.Text = MDClass.Data("Описание")
                                                                   FuncProg.Text = MDClass.Data("Изменения")
                                                                   SysInfo.Text = MDClass.Data("Системные требования")
                                                                   OtherInfo.Text = MDClass.Data("Дополнительная информация")
                                                               End Sub)
                                             ' In VB, = "" is also true for Nothing, so a null
                                             ' field collapses its panel too.
                                             Dispatcher.Invoke(Sub() DescrPanel.Visibility = If(MDClass.Data("Описание") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() FuncProgPanel.Visibility = If(MDClass.Data("Изменения") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() SysInfoPanel.Visibility = If(MDClass.Data("Системные требования") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() OtherInfoPanel.Visibility = If(MDClass.Data("Дополнительная информация") = "", Visibility.Collapsed, Visibility.Visible))
                                             ' The rating block appears only when the record
                                             ' carries a rating; otherwise the control is
                                             ' collapsed so no empty rating shows.
                                             If MDClass.Data.ContainsKey("Рейтинг") Then
                                                 ' MaterialID is set before Init so the rating
                                                 ' control knows which material later votes belong
                                                 ' to.
                                                 RateView.MaterialID = MDClass.MaterialID
                                                 Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
                                             Else
                                                 Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Collapsed)
                                             End If

                                             ' The stored screenshot count decides how many images
                                             ' the gallery expects; CheckData writes the same key
                                             ' back from ScreenShots.Count, so the value makes the
                                             ' round trip.
                                             ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Количество скриншотов"), 160, "")
                                             Dispatcher.Invoke(Sub()
                                                                   MyName.Text = MDClass.Data("Название")
                                                                   Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel)
                                                                   SystemsBit.Text = MDClass.Data("Разрядность")
                                                                   SystemEditions.Text = MDClass.Data("Редакции")
                                                                   Lang.Text = MDClass.Data("Язык")
                                                                   Licence.Init(MDClass.Data("Лицензия"))
                                                                   Creator.Text = MDClass.Data("Разработчик")
                                                                   RepackFrom.Text = MDClass.Data("Сборка от")
                                                                   Site.Text = MDClass.Data("Сайт")
                                                               End Sub)


                                             ' IsNullOrEmpty here gives the same result as the =
                                             ' "" tests on the other panels.
                                             Dispatcher.Invoke(Sub() GenrePanel.Visibility = If(String.IsNullOrEmpty(MDClass.Data("Тематика")), Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() SystemsBitPanel.Visibility = If(MDClass.Data("Разрядность") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() SystemEditionsPanel.Visibility = If(MDClass.Data("Редакции") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() LangPanel.Visibility = If(MDClass.Data("Язык") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() CreatorPanel.Visibility = If(MDClass.Data("Разработчик") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() RepackFromPanel.Visibility = If(MDClass.Data("Сборка от") = "", Visibility.Collapsed, Visibility.Visible))
                                             Dispatcher.Invoke(Sub() SitePanel.Visibility = If(MDClass.Data("Сайт") = "", Visibility.Collapsed, Visibility.Visible))
                                             ' Reached only when every step above succeeded, so
                                             ' file priorities are reset only after the logo and
                                             ' screenshot loads were started.
                                             BufferTCPFiles.ResetFilesPriority()
                                         Catch ex As Exception
                                             ' The console log gets the full exception text with
                                             ' its stack, while the message shown to the user
                                             ' carries only ex.Message.
                                             Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
                                             Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))

                                         End Try
                                     End Sub)
    End Sub
    ''' <summary>
    ''' True opens every optional panel so empty fields can be filled in. False collapses only the
    ''' panels whose field is empty and leaves the rest as they are, then the Editor flag is passed
    ''' to each editable control; the title, top line and rating are not part of it.
    ''' </summary>
    Public Sub SetEditor(StatusEditor As Boolean)
        If StatusEditor Then
            DescrPanel.Visibility = Visibility.Visible
            FuncProgPanel.Visibility = Visibility.Visible
            SysInfoPanel.Visibility = Visibility.Visible
            OtherInfoPanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
            SystemsBitPanel.Visibility = Visibility.Visible
            SystemEditionsPanel.Visibility = Visibility.Visible
            LangPanel.Visibility = Visibility.Visible
            CreatorPanel.Visibility = Visibility.Visible
            RepackFromPanel.Visibility = Visibility.Visible
            SitePanel.Visibility = Visibility.Visible
        Else
            If String.IsNullOrEmpty(Descr.tData.Text) Then
                DescrPanel.Visibility = Visibility.Collapsed
            End If
            If String.IsNullOrEmpty(FuncProg.tData.Text) Then
                FuncProgPanel.Visibility = Visibility.Collapsed
            End If
            If String.IsNullOrEmpty(SysInfo.tData.Text) Then
                SysInfoPanel.Visibility = Visibility.Collapsed
            End If
            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then
                OtherInfoPanel.Visibility = Visibility.Collapsed
            End If
            ' The genre panel is judged by DefaultText, not by a tData text like the other fields.
            If String.IsNullOrEmpty(Genre.DefaultText) Then
                GenrePanel.Visibility = Visibility.Collapsed
            End If
            If String.IsNullOrEmpty(SystemsBit.tData.Text) Then
                SystemsBitPanel.Visibility = Visibility.Collapsed
            End If
            If String.IsNullOrEmpty(SystemEditions.tData.Text) Then
                SystemEditionsPanel.Visibility = Visibility.Collapsed
            End If

            If String.IsNullOrEmpty(Lang.tData.Text) Then
                LangPanel.Visibility = Visibility.Collapsed
            End If
            If String.IsNullOrEmpty(Creator.tData.Text) Then
                CreatorPanel.Visibility = Visibility.Collapsed
            End If
            If String.IsNullOrEmpty(RepackFrom.tData.Text) Then
                RepackFromPanel.Visibility = Visibility.Collapsed
            End If
            If String.IsNullOrEmpty(Site.tData.Text) Then
                SitePanel.Visibility = Visibility.Collapsed
            End If
        End If
        Logo.Editor = StatusEditor
        Descr.Editor = StatusEditor
        FuncProg.Editor = StatusEditor
        SysInfo.Editor = StatusEditor
        OtherInfo.Editor = StatusEditor
        ScreenShots.Editor = StatusEditor
        MyName.Editor = StatusEditor
        Genre.Editor = StatusEditor
        SystemsBit.Editor = StatusEditor
        SystemEditions.Editor = StatusEditor
        Lang.Editor = StatusEditor
        Licence.Editor = StatusEditor
        Creator.Editor = StatusEditor
        RepackFrom.Editor = StatusEditor
        Site.Editor = StatusEditor
    End Sub
    ''' <summary>
    ''' Every missing item adds a CRLF followed by its message. An empty result means nothing is
    ''' missing, and a non-empty one starts with a line break, so it can follow a heading directly,
    ''' as CheckData does. A field that still holds its placeholder counts as missing, just like an
    ''' empty one.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim Errors As String = ""
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then
            Errors += vbCrLf & "Укажите название операционной системы"
        End If
        If String.IsNullOrEmpty(Genre.TextData) Then
            Errors += vbCrLf & "Не выбрана линейка систем к которой принадлежит данная ОС"
        End If
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then
            Errors += vbCrLf & "Нет описания системы"
        End If
        If FuncProg.Text = "Расскажите о ключевых особенностях ОС" Or String.IsNullOrEmpty(FuncProg.Text) Then
            Errors += vbCrLf & "Нет информации о преимуществах и особенностях системы"
        End If
        If SysInfo.Text = "Не указано" Or String.IsNullOrEmpty(SysInfo.Text) Then
            Errors += vbCrLf & "Укажите системные требования"
        End If
        If Logo.Count = 0 Then
            Errors += vbCrLf & "Нет логотипа у материала"
        End If
        If SystemsBit.Text = "Неизвестно" Or String.IsNullOrEmpty(SystemsBit.Text) Then
            Errors += vbCrLf & "Не указана разрядность системы"
        End If
        If SystemEditions.Text = "Неизвестно" Or String.IsNullOrEmpty(SystemEditions.Text) Then
            Errors += vbCrLf & "Не указаны доступные редакции"
        End If
        If Lang.Text = "Неизвестно" Or String.IsNullOrEmpty(Lang.Text) Then
            Errors += vbCrLf & "Укажите язык интерфейса"
        End If
        If Licence.Text = "Неизвестно" Or String.IsNullOrEmpty(Licence.Text) Then
            Errors += vbCrLf & "Укажите тип лицензии ПО"
        End If
        If Creator.Text = "Неизвестно" Or String.IsNullOrEmpty(Creator.Text) Then
            Errors += vbCrLf & "Не указан разработчик"
        End If
        If RepackFrom.Text = "Неизвестно" Or String.IsNullOrEmpty(RepackFrom.Text) Then
            Errors += vbCrLf & "Не указан автор сборки"
        End If
        If Site.Text = "Неизвестно" Or String.IsNullOrEmpty(Site.Text) Then
            Errors += vbCrLf & "Не указан официальный сайт ОС / разработчика"
        End If
        If ScreenShots.Count = 0 Then
            Errors += vbCrLf & "Добавьте скриншоты к материалу"
        End If
        Return Errors
    End Function
    ''' <summary>
    ''' Starts from 100 and subtracts a weight for each missing field. The weights add up to exactly
    ''' 100, so the Byte never goes below 0; with only genre and logo missing the result is 100 - 17
    ''' - 8 = 75. A missing name returns 0 at once, whatever else is filled. The additional-info
    ''' field has no weight.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim Rez As Byte = 100
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then
            Return 0
        End If
        If Descr.Text = "Добавьте описание к материалу" Or String.IsNullOrEmpty(Descr.Text) Then
            Rez -= 12
        End If
        If FuncProg.Text = "Расскажите об изменениях в этой системе, ее отличиях и особенностях" Or String.IsNullOrEmpty(FuncProg.Text) Then
            Rez -= 5
        End If
        If SysInfo.Text = "Не указано" Or String.IsNullOrEmpty(SysInfo.Text) Then
            Rez -= 9
        End If
        If SystemsBit.Text = "Неизвестно" Or String.IsNullOrEmpty(SystemsBit.Text) Then
            Rez -= 6
        End If
        If SystemEditions.Text = "Неизвестно" Or String.IsNullOrEmpty(SystemEditions.Text) Then
            Rez -= 8
        End If
        If Lang.Text = "Неизвестно" Or String.IsNullOrEmpty(Lang.Text) Then
            Rez -= 5
        End If
        If Licence.Text = "Неизвестно" Or String.IsNullOrEmpty(Licence.Text) Then
            Rez -= 4
        End If
        If Creator.Text = "Неизвестно" Or String.IsNullOrEmpty(Creator.Text) Then
            Rez -= 6
        End If
        If RepackFrom.Text = "Неизвестно" Or String.IsNullOrEmpty(RepackFrom.Text) Then
            Rez -= 6
        End If
        If Site.Text = "Неизвестно" Or String.IsNullOrEmpty(Site.Text) Then
            Rez -= 6
        End If
        If String.IsNullOrEmpty(Genre.TextData) Then
            Rez -= 17
        End If
        If ScreenShots.Count = 0 Then
            Rez -= 8
        End If
        If Logo.Count = 0 Then
            Rez -= 8
        End If
        Return Rez
    End Function
    ''' <summary>
    ''' Can be called off the UI thread, because every control read goes through Dispatcher.Invoke.
    ''' It returns Nothing when the completeness percentage is below the required priority, and
    ''' callers must treat that as "do not save".
    ''' </summary>
    Public Function CheckData() As Concurrent.ConcurrentDictionary(Of String, String)
        Dim ReturnData As Concurrent.ConcurrentDictionary(Of String, String)
        Dim PercentData As Byte
        ' Worked case: a percentage of 75 against a priority of 80 shows the message and returns
        ' Nothing, while 80 or more goes on to build the dictionary.
        Dispatcher.Invoke(Sub() PercentData = GetPercentData)
        If PercentData < MDClass.CommonElFull.EditPanelParams.Priority Then
            ' The error list is built inside the lambda, so CheckErrorsOnData also reads the
            ' controls on the UI thread.
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" + CheckErrorsOnData() + vbCrLf + vbCrLf + "Текущий процент заполнения данными - " & PercentData, "Сохранение материала", 2, 0, "", 0))
            Return Nothing
        End If

        ' Each key is added once to a new dictionary, so every TryAdd succeeds and the keys match
        ' the ones Init reads.
        ReturnData = New Concurrent.ConcurrentDictionary(Of String, String)
        Dispatcher.Invoke(Sub()
                              ' Only the logo count is stored, not the image, matching the value
                              ' Init passes to Logo.Init.
                              ReturnData.TryAdd("Логотип", Logo.Count.ToString)
                              ReturnData.TryAdd("Название", MyName.Text)
                              ReturnData.TryAdd("Тематика", Genre.TextData)
                              ReturnData.TryAdd("Описание", Descr.Text)
                              ReturnData.TryAdd("Изменения", FuncProg.Text)
                              ReturnData.TryAdd("Системные требования", SysInfo.Text)
                              ReturnData.TryAdd("Дополнительная информация", OtherInfo.Text)
                              ReturnData.TryAdd("Разрядность", SystemsBit.Text)
                              ReturnData.TryAdd("Редакции", SystemEditions.Text)
                              ReturnData.TryAdd("Язык", Lang.Text)
                              ReturnData.TryAdd("Лицензия", Licence.Text)
                              ReturnData.TryAdd("Разработчик", Creator.Text)
                              ReturnData.TryAdd("Сборка от", RepackFrom.Text)
                              ReturnData.TryAdd("Сайт", Site.Text)
                              ReturnData.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                              ' The percentage is worked out again here, inside the same UI-thread
                              ' call as the values being saved.
                              ReturnData.TryAdd("Процент заполнения", GetPercentData.ToString)
                              ' Stored as Boolean.ToString text, "True" or "False". The test is
                              ' the same one Name_LostFocus uses before asking the server about
                              ' the name.
                              ReturnData.TryAdd("Проверка имени", (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim).ToString)
                          End Sub)
        Return ReturnData
    End Function

#End Region
#Region "Функциональные Клики мышек"
    ''' <summary>
    ''' Wired only to Title, so the sender is always that TextBlock. The tooltip opens at the mouse
    ''' and closes on the next click elsewhere because StaysOpen is False. Clipboard failures, such
    ''' as the clipboard being busy, end up in the Catch.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(DirectCast(sender, TextBlock).Text)
            Dim ToolTip As New ToolTip With {
                .IsOpen = True,
                .Content = "Текст скопирован в буфер обмена!",
                .Placement = Primitives.PlacementMode.Mouse,
                .StaysOpen = False
            }
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " + ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub
    ''' <summary>
    ''' The server check runs only in editor mode and only for a real name, meaning one that is not
    ''' empty, not the default text and not equal to the trimmed tData text; any other case just
    ''' hides the marker.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus
        If MDClass.StatusEditor And (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim) Then
            ' The name is copied on the UI thread because the worker below must not read the
            ' control.
            Dim NameText As String = MyName.Text
            ThreadPool.QueueUserWorkItem(Sub()
                                             ' 0 means the name is free and 1 means it is already
                                             ' taken; any other result is shown as a failed server
                                             ' check with its own tooltip.
                                             Select Case getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, NameText, "")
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
#End Region
    ''' <summary>
    ''' The new values are written back into MDClass.Data as strings under the keys Init reads, so a
    ''' later Init shows the current rating.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString
        ' When a preview element exists it must be an R5P2_Prew, otherwise the cast throws, and
        ' its rating view is updated with the same three values.
        If MDClass.PrewEl IsNot Nothing Then
            Dispatcher.Invoke(Sub() DirectCast(MDClass.PrewEl, R5P2_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
        End If
    End Sub


End Class
