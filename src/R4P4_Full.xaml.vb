' Shows and edits the full card of one material held in MDClass. Init reads MDClass.Data on a
' thread-pool worker and pushes each value to the controls through Dispatcher.Invoke, collapsing
' panels whose values are empty. InitEmpty prepares the same controls for a material that has no
' data yet. SetEditor switches the fields between view and edit mode. CheckData scores the edited
' fields with GetPercentData, refuses to save below the required priority, and otherwise packs the
' fields into a dictionary under the keys Init reads.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class R4P4_Full
    ''' <summary>
    ''' Both Init methods write the NameExistBlock and ScreenShots controls into this object. Every
    ''' method and handler reads Razdel, Podrazdel and Data from it without a null check, so it must
    ''' be assigned before any of them runs.
    ''' </summary>
    Public Property MDClass As MaterialDirector

    Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инструкции инициализации после вызова InitializeComponent.

        Me.Title.FontSize = getVSize(Me.Title.FontSize)
        Me.Logo.MaxWidth = getVSize(Me.Logo.MaxWidth)
        Me.Logo.MaxHeight = getVSize(Me.Logo.MaxHeight)
        Me.tb1.FontSize = getVSize(Me.tb1.FontSize)
        Me.NameExistBlock.FontSize = getVSize(Me.NameExistBlock.FontSize)
        Me.Genre.FontSize = getVSize(Me.Genre.FontSize)

    End Sub

    ''' <summary>
    ''' Prepares the card for a material not stored yet, entirely on the calling thread. Logo and
    ''' ScreenShots get material ID 0 and the current user's UserClient.myID as owner, the title
    ''' shows a placeholder, the rating is hidden and Genre starts with no selection.
    ''' </summary>
    Public Sub InitEmpty()
        Me.MDClass.NameExistBlock = Me.NameExistBlock
        Me.MDClass.ScreensEl = Me.ScreenShots

        Me.Title.Text = "Заголовок материала"


        ' Logo gets 240 here against 600 in Init, with an empty video value and 0 for the logo
        ' value.
        Me.Logo.Init(Me.MDClass.Razdel, Me.MDClass.Podrazdel, UserClient.myID, 0, "", 0, 240, "Logo")

        Me.ScreenShots.Init(Me.MDClass.Razdel, Me.MDClass.Podrazdel, UserClient.myID, 0, 0, 160, "")

        Me.RateView.Visibility = Visibility.Collapsed

        Me.Genre.Init("", Me.MDClass.Razdel, Me.MDClass.Podrazdel)


    End Sub

    ''' <summary>
    ''' Returns at once while the loading runs on a thread-pool worker, so callers must not expect
    ''' the controls to be filled when Init returns. Each Dispatcher.Invoke blocks the worker until
    ''' the UI thread has run its lambda, so the UI updates happen in the order written.
    ''' </summary>
    Public Sub Init()


        Me.MDClass.NameExistBlock = Me.NameExistBlock
        Me.MDClass.ScreensEl = Me.ScreenShots

        ' Only the rating keys are checked before reading. Any exception, for example from reading
        ' a key, from CInt or from parsing the date, jumps to the Catch and leaves the later
        ' fields unset.
        ThreadPool.QueueUserWorkItem(Sub()

                                         Try
                                             'Загружаем подробности материала
                                             Dim res As String = "[" & MDClass.MaterialID & "]:   " & MDClass.Data.Item("Название")

                                             ' The material name is set on GlobalRPM from the
                                             ' worker, and only UpdatePath is marshalled to the UI
                                             ' thread.
                                             ModFS.GlobalRPM.MaterialName = MDClass.Data.Item("Название")
                                             Me.Dispatcher.Invoke(Sub() ModFS.GlobalRPM.UpdatePath())

                                             Me.Dispatcher.Invoke(Sub() Title.Text = res)

                                             ' Logo.Init and ScreenShots.Init are called straight
                                             ' from the worker, not through the dispatcher. The
                                             ' owner ID goes through CInt, which throws on
                                             ' non-numeric text.
                                             Me.Logo.Init(MDClass.Razdel, MDClass.Podrazdel, CInt(MDClass.Data.Item("Код добавившего")), MDClass.MaterialID, MDClass.Data.Item("Видео"), MDClass.Data.Item("Логотип"), 600, "Logo")

                                             ' Rating is the one optional group: when the key is
                                             ' absent the rating control is collapsed. MaterialID
                                             ' is set from the worker first, then Init runs on the
                                             ' UI thread with the three stored rating strings.
                                             If MDClass.Data.ContainsKey("Рейтинг") Then
                                                 Me.RateView.MaterialID = MDClass.MaterialID
                                                 Me.Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data.Item("Рейтинг"), MDClass.Data.Item("Проголосовало"), MDClass.Data.Item("Рейтинг свой")))
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.RateView.Visibility = Visibility.Collapsed)
                                             End If

                                             Me.Dispatcher.Invoke(Sub()

                                                                      ' CreateFlowFromHTML runs inside the dispatcher
                                                                      ' call, so the document is created on the UI thread
                                                                      ' that will own it.
                                                                      Me.Descr.Document = El_EditDescrBox.CreateFlowFromHTML(MDClass.Data.Item("Описание"))

                                                                      Me.OtherInfo.Text = MDClass.Data.Item("Дополнительная информация")
                                                                  End Sub)

                                             ' Each optional panel is either shown or collapsed
                                             ' from its own value, so a card reused for another
                                             ' material does not keep the visibility left by the
                                             ' previous one.
                                             If String.IsNullOrEmpty(MDClass.Data.Item("Описание")) Then
                                                 Me.Dispatcher.Invoke(Sub() Me.DescrPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.DescrPanel.Visibility = Visibility.Visible)
                                             End If

                                             If String.IsNullOrEmpty(MDClass.Data.Item("Дополнительная информация")) Then
                                                 Me.Dispatcher.Invoke(Sub() Me.OtherInfoPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.OtherInfoPanel.Visibility = Visibility.Visible)
                                             End If

                                             ' The screenshot count comes from the stored value
                                             ' under the same key that CheckData fills from
                                             ' ScreenShots.Count.
                                             ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, CInt(MDClass.Data.Item("Код добавившего")), MDClass.MaterialID, MDClass.Data.Item("Количество скриншотов"), 160, "")

                                             Me.Dispatcher.Invoke(Sub()

                                                                      Me.MyName.Text = MDClass.Data.Item("Название")
                                                                      Me.Author.Text = MDClass.Data.Item("Автор")
                                                                      Me.Resolutions.Text = MDClass.Data.Item("Разрешение")
                                                                      Me.Prog.Text = MDClass.Data.Item("ПО")
                                                                      Me.Plugin.Text = MDClass.Data.Item("Плагины")
                                                                      Me.Times.Text = MDClass.Data.Item("Длина")
                                                                      ' The creation date is stored as a number in text
                                                                      ' and parsed with ICult as the format provider.
                                                                      ' CheckData writes it back with the same provider,
                                                                      ' so the text round-trips.
                                                                      Me.CreateDate.MyDateOA = Double.Parse(MDClass.Data.Item("Дата создания"), ICult)
                                                                      Me.LinkSource.Text = MDClass.Data.Item("Источник")
                                                                  End Sub)


                                             If String.IsNullOrEmpty(MDClass.Data.Item("Автор")) Then
                                                 Me.Dispatcher.Invoke(Sub() Me.AuthorPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.AuthorPanel.Visibility = Visibility.Visible)
                                             End If

                                             If String.IsNullOrEmpty(MDClass.Data.Item("Разрешение")) Then
                                                 Me.Dispatcher.Invoke(Sub() Me.ResolutionsPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.ResolutionsPanel.Visibility = Visibility.Visible)
                                             End If

                                             If String.IsNullOrEmpty(MDClass.Data.Item("ПО")) Then
                                                 Me.Dispatcher.Invoke(Sub() Me.ProgPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.ProgPanel.Visibility = Visibility.Visible)
                                             End If

                                             If String.IsNullOrEmpty(MDClass.Data.Item("Плагины")) Then
                                                 Me.Dispatcher.Invoke(Sub() Me.PluginPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.PluginPanel.Visibility = Visibility.Visible)
                                             End If

                                             If String.IsNullOrEmpty(MDClass.Data.Item("Длина")) Then
                                                 Me.Dispatcher.Invoke(Sub() Me.TimesPanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.TimesPanel.Visibility = Visibility.Visible)
                                             End If

                                             ' Unlike the other fields, the date panel is hidden
                                             ' on the literal text "0". That is what CheckData
                                             ' writes when MyDateOA is 0, and an empty string
                                             ' would already have failed Double.Parse above.
                                             If MDClass.Data.Item("Дата создания") = "0" Then
                                                 Me.Dispatcher.Invoke(Sub() Me.CreateDatePanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.CreateDatePanel.Visibility = Visibility.Visible)
                                             End If

                                             If String.IsNullOrEmpty(MDClass.Data.Item("Источник")) Then
                                                 Me.Dispatcher.Invoke(Sub() Me.LinkSourcePanel.Visibility = Visibility.Collapsed)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() Me.LinkSourcePanel.Visibility = Visibility.Visible)
                                             End If

                                             ' Genre is initialised last with the stored topics,
                                             ' and ResetFilesPriority runs only after every
                                             ' control has been started.
                                             Me.Dispatcher.Invoke(Sub() Genre.Init(MDClass.Data.Item("Тематика"), MDClass.Razdel, MDClass.Podrazdel))

                                             BufferTCPFiles.ResetFilesPriority()
                                         Catch ex As Exception
                                             ' The console log gets the full exception text, while
                                             ' the message box shows only ex.Message. Both name
                                             ' the section through GlobalRPM rather than MDClass.
                                             Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)
                                             Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))

                                         End Try

                                     End Sub)


    End Sub

    ''' <summary>
    ''' True shows every optional panel. False only collapses panels whose fields are now empty and
    ''' never makes a panel visible again. NamePanel is not changed by the False branch.
    ''' </summary>
    Public Sub SetEditor(ByVal StatusEditor As Boolean)


        If StatusEditor = True Then
            Me.DescrPanel.Visibility = Visibility.Visible
            Me.OtherInfoPanel.Visibility = Visibility.Visible

            Me.GenrePanel.Visibility = Visibility.Visible
            Me.AuthorPanel.Visibility = Visibility.Visible
            Me.ResolutionsPanel.Visibility = Visibility.Visible
            Me.ProgPanel.Visibility = Visibility.Visible
            Me.PluginPanel.Visibility = Visibility.Visible
            Me.TimesPanel.Visibility = Visibility.Visible
            Me.CreateDatePanel.Visibility = Visibility.Visible
            Me.LinkSourcePanel.Visibility = Visibility.Visible


        Else

            ' Each emptiness test reads the control's current state rather than MDClass.Data, so
            ' fields cleared during editing are hidden when editing ends. Genre is judged by
            ' DefaultText and the date by the numeric 0.
            If Descr.IsEmpty Then Me.DescrPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then Me.OtherInfoPanel.Visibility = Visibility.Collapsed

            If String.IsNullOrEmpty(Genre.DefaultText) Then Me.GenrePanel.Visibility = Visibility.Collapsed

            If String.IsNullOrEmpty(Author.tData.Text) Then Me.AuthorPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Resolutions.tData.Text) Then Me.ResolutionsPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Prog.tData.Text) Then Me.ProgPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Plugin.tData.Text) Then Me.PluginPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Times.tData.Text) Then Me.TimesPanel.Visibility = Visibility.Collapsed
            If CreateDate.MyDateOA = 0 Then Me.CreateDatePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(LinkSource.tData.Text) Then Me.LinkSourcePanel.Visibility = Visibility.Collapsed

        End If

        ' Editor flags are set after the visibility changes in both modes. MyName is switched
        ' here, while Descr, Logo and RateView are not touched.
        Me.OtherInfo.Editor = StatusEditor
        Me.ScreenShots.Editor = StatusEditor

        Me.MyName.Editor = StatusEditor
        Me.Genre.Editor = StatusEditor
        Me.Author.Editor = StatusEditor
        Me.Resolutions.Editor = StatusEditor
        Me.Prog.Editor = StatusEditor
        Me.Plugin.Editor = StatusEditor
        Me.Times.Editor = StatusEditor
        Me.CreateDate.Editor = StatusEditor
        Me.LinkSource.Editor = StatusEditor

    End Sub

    ''' <summary>
    ''' Builds the list that CheckData shows. Each missing field appends a line break and a message,
    ''' so an empty result means nothing is missing. A text field counts as missing when empty or
    ''' equal to its placeholder ("Неизвестно", or "Укажите название" for the name). Description and
    ''' other info are not checked.
    ''' </summary>
    Function CheckErrorsOnData() As String

        Dim res As String = ""

        If Me.MyName.Text = "Укажите название" Or String.IsNullOrEmpty(Me.MyName.Text) Then res &= vbNewLine & "Укажите название материала"

        If String.IsNullOrEmpty(Me.Genre.TextData) Then res &= vbNewLine & "Не выбрано ни одной категории материала"


        If Me.CreateDate.MyDateOA = 0 Then res &= vbNewLine & "Не указана дата создания материала"

        If Me.Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Author.Text) Then res &= vbNewLine & "Не указан автор"

        If Me.Resolutions.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Resolutions.Text) Then res &= vbNewLine & "Укажите разрешение материала"

        If Me.Prog.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Prog.Text) Then res &= vbNewLine & "Не указаны поддерживаемые программы"

        If Me.Plugin.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Plugin.Text) Then res &= vbNewLine & "Укажите плагины, необходимые для работы"

        If Me.Times.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Times.Text) Then res &= vbNewLine & "Укажите дополнительные сведения о длине файлов"

        If Me.LinkSource.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.LinkSource.Text) Then res &= vbNewLine & "Укажите адрес первоисточника"

        ' Screenshots are counted from the control, not from stored data.
        If Me.ScreenShots.Count = 0 Then res &= vbNewLine & "Добавьте дополнительные изображения"

        Return res

    End Function

    ''' <summary>
    ''' Starts from 100 and subtracts a fixed weight for each missing field, using the same tests as
    ''' CheckErrorsOnData. The weights sum to 69, so with a name the score stays between 31 and 100
    ''' and the Byte cannot underflow; without a name the result is 0 at once. Example: only ПО and
    ''' Тематика missing gives 100 - 12 - 14 = 74.
    ''' </summary>
    Function GetPercentData() As Byte

        Dim res As Byte = 100

        If Me.MyName.Text = "Укажите название" Or String.IsNullOrEmpty(Me.MyName.Text) Then Return 0

        If Me.CreateDate.MyDateOA = 0 Then
            res -= 7
        End If

        If Me.Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Author.Text) Then
            res -= 5
        End If

        If Me.Resolutions.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Resolutions.Text) Then
            res -= 7
        End If

        If Me.Prog.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Prog.Text) Then
            res -= 12
        End If

        If Me.Plugin.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Plugin.Text) Then
            res -= 10
        End If

        If Me.Times.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.Times.Text) Then
            res -= 4
        End If


        If Me.LinkSource.Text = "Неизвестно" Or String.IsNullOrEmpty(Me.LinkSource.Text) Then
            res -= 3
        End If

        If String.IsNullOrEmpty(Me.Genre.TextData) Then
            res -= 14
        End If


        If Me.ScreenShots.Count = 0 Then
            res -= 7
        End If

        Return res

    End Function

    ''' <summary>
    ''' Reads the controls through Dispatcher.Invoke, so it can be called from a worker thread; on
    ''' the UI thread Invoke runs the lambda directly. When the score is below
    ''' EditPanelParams.Priority it shows the missing-field list and returns Nothing. For example,
    ''' with Priority 80 and a score of 74 the save is refused.
    ''' </summary>
    Function CheckData() As ConcurrentDictionary(Of String, String)
        Dim myPriority As Byte

        Me.Dispatcher.Invoke(Sub() myPriority = Me.GetPercentData)


        If myPriority < MDClass.CommonElFull.EditPanelParams.Priority Then
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & Me.CheckErrorsOnData() & vbNewLine & vbNewLine &
                                                               "Текущий процент заполнения данными - " & myPriority, "Сохранение материала", 2, 0, "", 0))
            Return Nothing
        End If

        ' Keys mirror the ones Init reads from MDClass.Data. The fill percentage is computed again
        ' here instead of reusing myPriority.
        Dim NewData As New ConcurrentDictionary(Of String, String)

        Me.Dispatcher.Invoke(Sub()

                                 NewData.TryAdd("Название", MyName.Text)
                                 NewData.TryAdd("Описание", El_EditDescrBox.CreateHTMLFromFlow(Descr.Document))

                                 NewData.TryAdd("Тематика", Me.Genre.TextData)


                                 NewData.TryAdd("Дополнительная информация", OtherInfo.Text)
                                 NewData.TryAdd("ПО", Prog.Text)
                                 NewData.TryAdd("Разрешение", Resolutions.Text)
                                 NewData.TryAdd("Автор", Author.Text)
                                 NewData.TryAdd("Плагины", Plugin.Text)
                                 NewData.TryAdd("Длина", Times.Text)
                                 NewData.TryAdd("Дата создания", CreateDate.MyDateOA.ToString(ICult))
                                 NewData.TryAdd("Источник", LinkSource.Text)
                                 NewData.TryAdd("Количество скриншотов", Me.ScreenShots.Count.ToString)
                                 NewData.TryAdd("Процент заполнения", Me.GetPercentData.ToString)

                                 ' Uses the same test that Name_LostFocus applies before querying
                                 ' the server, stored as "True" or "False".
                                 NewData.TryAdd("Проверка имени", (Not String.IsNullOrEmpty(MyName.Text) AndAlso Me.MyName.Text <> MyName.DefaultText AndAlso Me.MyName.Text <> MyName.tData.Text.Trim).ToString)
                             End Sub)


        Return NewData

    End Function

    ''' <summary>
    ''' Bound only to Title. The tooltip is created already open at the mouse position and, with
    ''' StaysOpen False, closes when the user clicks elsewhere. A clipboard failure is reported in a
    ''' message box.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try
            Clipboard.SetDataObject(CType(sender, TextBlock).Text)

            Dim orderNo As New ToolTip With {.IsOpen = True, .Content = "Текст скопирован в буфер обмена!", .Placement = Primitives.PlacementMode.Mouse, .StaysOpen = False}
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server whether the typed name is taken. This happens only in editor mode, and only
    ''' when the text is non-empty and differs from both DefaultText and the trimmed tData text;
    ''' otherwise the warning marker is hidden.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus

        If MDClass.StatusEditor And Not String.IsNullOrEmpty(MyName.Text) AndAlso Me.MyName.Text <> MyName.DefaultText AndAlso Me.MyName.Text <> MyName.tData.Text.Trim Then
            ' The name is copied on the UI thread so the worker never reads the control.
            Dim materialName As String = Me.MyName.Text
            ThreadPool.QueueUserWorkItem(Sub()

                                             ' A result of 0 hides the marker, 1 shows it as a
                                             ' duplicate-name warning, and any other value shows
                                             ' it as a server check error.
                                             Select Case getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, materialName, "")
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
            Me.Dispatcher.Invoke(Sub() NameExistBlock.Visibility = Visibility.Collapsed)
        End If

    End Sub

    ''' <summary>
    ''' Writes the new rating back into MDClass.Data as strings, so later reads of the data match
    ''' what the control shows. The preview copy is updated only when one is set, and the cast
    ''' requires PrewEl to be an R4P4_Prew.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating

        MDClass.Data.Item("Рейтинг") = RatingAll.ToString
        MDClass.Data.Item("Проголосовало") = CountVotes.ToString
        MDClass.Data.Item("Рейтинг свой") = RatingOwn.ToString

        If Not MDClass.PrewEl Is Nothing Then Me.Dispatcher.Invoke(Sub() CType(MDClass.PrewEl, R4P4_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))

    End Sub

End Class
