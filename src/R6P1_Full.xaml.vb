' Code-behind for the full card of one material: it fills a header, logo, screenshots, rating,
' description and metadata fields from the MaterialDirector's Data dictionary, switches them
' between viewing and editing, and scores and collects the edited values for saving. MDClass must
' be assigned first; then InitEmpty sets up a blank card, or Init queues ShowProc on the thread
' pool, which reads Data by fixed Russian keys and sends control updates through
' Dispatcher.Invoke. SetEditor is called separately to show or hide panels and pass the editor
' flag on. Before saving, CheckData scores the fields with GetPercentData against the edit panel
' priority and either shows CheckErrorsOnData's list or returns a map under the same keys ShowProc
' reads.
Imports System.IO.Compression
Imports System.Runtime.Remoting.Messaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Effects
Public Class R6P1_Full
    ''' <summary>
    ''' Public backing field for MDClass. Every method below dereferences MDClass, so it must be set
    ''' before InitEmpty, Init, SetEditor or CheckData is called.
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
    ''' Runs after InitializeComponent so the XAML sizes already exist; each font size and the
    ''' logo's maximum width and height are passed through ModFS.getVSize and written back.
    ''' </summary>
    Sub New()
        InitializeComponent()
        Title.FontSize = ModFS.getVSize(Title.FontSize)
        Logo.MaxWidth = ModFS.getVSize(Logo.MaxWidth)
        Logo.MaxHeight = ModFS.getVSize(Logo.MaxHeight)

        tb1.FontSize = ModFS.getVSize(tb1.FontSize)

        NameExistBlock.FontSize = ModFS.getVSize(NameExistBlock.FontSize)


        Genre.FontSize = ModFS.getVSize(Genre.FontSize)
    End Sub

    ''' <summary>
    ''' Sets up a card for a new material: MDClass gets references to the name indicator, logo and
    ''' screenshot controls, and both image controls start with the current user's ID, material ID 0
    ''' and a count of 0. The rating view is collapsed and the topic picker starts with no
    ''' selection.
    ''' </summary>
    Public Sub InitEmpty()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots

        Title.Text = "Заголовок материала"

        Logo.Init(MDClass.Razdel, MDClass.Podrazdel, ModFS.UserClient.myID, 0, 0, 240, "Logo")
        ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, ModFS.UserClient.myID, 0, 0, 160, "")
        RateView.Visibility = Visibility.Collapsed

        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
    End Sub


    ''' <summary>
    ''' Hands the same control references to MDClass as InitEmpty, then returns at once; the fields
    ''' are filled later by ShowProc on a pool thread, so the caller must not assume the card is
    ''' populated when Init returns.
    ''' </summary>
    Public Sub Init()
        MDClass.NameExistBlock = NameExistBlock
        MDClass.LogoEl = Logo
        MDClass.ScreensEl = ScreenShots
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf ShowProc)
    End Sub
    ''' <summary>
    ''' True makes all eleven metadata panels visible. False only collapses panels whose field is
    ''' empty and never sets a panel to visible, so a non-empty panel keeps whatever visibility it
    ''' had. Most text fields are tested through their inner tData box, the description through
    ''' Descr.IsEmpty and the topics through Genre.DefaultText.
    ''' </summary>
    Public Sub SetEditor(ByVal StatusEditor As Boolean)

        If StatusEditor = True Then

            NamePanel.Visibility = Visibility.Visible
            DescrPanel.Visibility = Visibility.Visible
            OtherInfoPanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
            AuthorPanel.Visibility = Visibility.Visible
            LicensePanel.Visibility = Visibility.Visible
            OrientationPanel.Visibility = Visibility.Visible
            SizePixelPanel.Visibility = Visibility.Visible
            FonPanel.Visibility = Visibility.Visible
            LinkSourcePanel.Visibility = Visibility.Visible
            DataSourcePanel.Visibility = Visibility.Visible
        Else

            If String.IsNullOrEmpty(MyName.tData.Text) Then NamePanel.Visibility = Visibility.Collapsed
            If Descr.IsEmpty Then DescrPanel.Visibility = Visibility.Collapsed

            If String.IsNullOrEmpty(OtherInfo.tData.Text) Then OtherInfoPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Genre.DefaultText) Then GenrePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Author.tData.Text) Then AuthorPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(License.tData.Text) Then LicensePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Orientation.tData.Text) Then OrientationPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(SizePixel.tData.Text) Then SizePixelPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(Fon.tData.Text) Then FonPanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(LinkSource.tData.Text) Then LinkSourcePanel.Visibility = Visibility.Collapsed
            If String.IsNullOrEmpty(DataSource.tData.Text) Then DataSourcePanel.Visibility = Visibility.Collapsed

        End If

        ' The flag is then pushed to the logo, screenshot and field controls in both modes, so
        ' calling SetEditor(False) after SetEditor(True) also turns their editing off.
        Logo.Editor = StatusEditor
        OtherInfo.Editor = StatusEditor
        ScreenShots.Editor = StatusEditor
        MyName.Editor = StatusEditor
        Genre.Editor = StatusEditor
        Author.Editor = StatusEditor
        License.Editor = StatusEditor
        Orientation.Editor = StatusEditor

        SizePixel.Editor = StatusEditor
        Fon.Editor = StatusEditor
        LinkSource.Editor = StatusEditor
        DataSource.Editor = StatusEditor
    End Sub
    ''' <summary>
    ''' Fills the card for an existing material on a pool thread. Every value comes from
    ''' MDClass.Data by a fixed key; for most fields the text is set first and then its panel is
    ''' shown or collapsed by whether the raw Data value is empty. Any exception stops the remaining
    ''' steps, so fields after the failing one keep their previous contents.
    ''' </summary>
    Private Sub ShowProc()
        Try
            ' Built off the UI thread and applied later; for example material ID 42 named "Sunset"
            ' gives the title "[42]:   Sunset".
            Dim TT As String = "[" & MDClass.MaterialID & "]:   " & MDClass.Data("Название")
            ' The name is stored in GlobalRPM before UpdatePath is invoked, so the path shown by
            ' UpdatePath can include this material's name.
            ModFS.GlobalRPM.MaterialName = MDClass.Data("Название")

            Dispatcher.Invoke(Sub() ModFS.GlobalRPM.UpdatePath())

            Dispatcher.Invoke(Sub() Title.Text = TT)

            ' Arguments match InitEmpty's pattern: uploader code, material ID, then the stored
            ' logo count from Data("Логотип"), which CheckData saves as Logo.Count.
            Logo.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Логотип"), 600, "Logo")

            ' Rating is shown only when Data carries a "Рейтинг" key; the material ID is set on
            ' RateView before its Init is invoked with total, vote count and the user's own
            ' rating.
            If MDClass.Data.ContainsKey("Рейтинг") = True Then
                RateView.MaterialID = MDClass.MaterialID
                Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
            Else
                Dispatcher.Invoke(Sub() RateView.Visibility = Visibility.Collapsed)
            End If

            Dispatcher.Invoke(Sub()
                                  ' The description is stored as HTML and converted to a
                                  ' FlowDocument for display; CheckData converts it back with
                                  ' CreateHTMLFromFlow.
                                  Descr.Document = El_EditDescrBox.CreateFlowFromHTML(MDClass.Data("Описание"))
                                  OtherInfo.Text = MDClass.Data("Дополнительная информация")
                              End Sub)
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

            ' The screenshot control gets the stored count under "Количество скриншотов", the same
            ' key CheckData writes from ScreenShots.Count.
            ScreenShots.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.Data("Код добавившего"), MDClass.MaterialID, MDClass.Data("Количество скриншотов"), 160, "")

            Dispatcher.Invoke(Sub()
                                  MyName.Text = MDClass.Data("Название")
                                  Author.Text = MDClass.Data("Автор")
                                  License.Text = MDClass.Data("Лицензия")
                                  Orientation.Text = MDClass.Data("Ориентация")
                                  SizePixel.Text = MDClass.Data("Разрешение")
                                  Fon.Text = MDClass.Data("Фон")
                                  LinkSource.Text = MDClass.Data("Источник")
                                  DataSource.Text = MDClass.Data("Дата источника")
                              End Sub)
            ' From here each panel's visibility follows the raw Data value rather than the
            ' control's text, so a value the control rewrites still uses the stored emptiness.
            If String.IsNullOrEmpty(MDClass.Data("Название")) Then
                Dispatcher.Invoke(Sub() NamePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() NamePanel.Visibility = Visibility.Visible)
            End If


            If String.IsNullOrEmpty(MDClass.Data("Автор")) Then
                Dispatcher.Invoke(Sub() AuthorPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() AuthorPanel.Visibility = Visibility.Visible)
            End If

            If String.IsNullOrEmpty(MDClass.Data("Лицензия")) Then
                Dispatcher.Invoke(Sub() LicensePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() LicensePanel.Visibility = Visibility.Visible)
            End If

            If String.IsNullOrEmpty(MDClass.Data("Ориентация")) Then
                Dispatcher.Invoke(Sub() OrientationPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() OrientationPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Разрешение")) Then
                Dispatcher.Invoke(Sub() SizePixelPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() SizePixelPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Фон")) Then
                Dispatcher.Invoke(Sub() FonPanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() FonPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Источник")) Then
                Dispatcher.Invoke(Sub() LinkSourcePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() LinkSourcePanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(MDClass.Data("Дата источника")) Then
                Dispatcher.Invoke(Sub() DataSourcePanel.Visibility = Visibility.Collapsed)
            Else
                Dispatcher.Invoke(Sub() DataSourcePanel.Visibility = Visibility.Visible)
            End If

            ' Topics are set last, from the stored "Тематика" string, with the same section and
            ' subsection used by InitEmpty.
            Dispatcher.Invoke(Sub() Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel))

            ' Reached only when every step above succeeded.
            ModFS.BufferTCPFiles.ResetFilesPriority()
        Catch ex As Exception
            ' The console log gets ex.ToString with the stack trace, while the message box below
            ' gets only ex.Message; both name the current section via getNameRorPR.
            ModFS.Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & ModFS.getNameRorPR(ModFS.GlobalRPM.Razdel, ModFS.GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString, 1, 0)

            Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & ModFS.getNameRorPR(ModFS.GlobalRPM.Razdel, ModFS.GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))

        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when nothing is missing, otherwise one line per problem, each
    ''' starting with a newline so the list can follow a lead sentence as in CheckData. The
    ''' placeholder "Укажите название" for the name and "Неизвестно" for the other text fields count
    ''' as missing, the same as empty.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim Errors As String = ""
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then Errors &= vbNewLine & "Укажите название материала"
        If String.IsNullOrEmpty(Genre.TextData) Then Errors &= vbNewLine & "Не выбрано ни одной категории материала"
        If Logo.Count = 0 Then Errors &= vbNewLine & "Нет логотипа у материала"
        If Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Author.Text) Then Errors &= vbNewLine & "Не указан автор"
        If License.Text = "Неизвестно" Or String.IsNullOrEmpty(License.Text) Then Errors &= vbNewLine & "Укажите лицензию материала"
        If Orientation.Text = "Неизвестно" Or String.IsNullOrEmpty(Orientation.Text) Then Errors &= vbNewLine & "Не указана ориентация изображения"
        If SizePixel.Text = "Неизвестно" Or String.IsNullOrEmpty(SizePixel.Text) Then Errors &= vbNewLine & "Не указан размер изображения"
        If Fon.Text = "Неизвестно" Or String.IsNullOrEmpty(Fon.Text) Then Errors &= vbNewLine & "Укажите сведения о фоне"
        If LinkSource.Text = "Неизвестно" Or String.IsNullOrEmpty(LinkSource.Text) Then Errors &= vbNewLine & "Укажите адрес первоисточника"
        If DataSource.Text = "Неизвестно" Or String.IsNullOrEmpty(DataSource.Text) Then Errors &= vbNewLine & "Укажите дату создания изображения"
        If ScreenShots.Count = 0 Then Errors &= vbNewLine & "Добавьте дополнительные изображения"
        Return Errors
    End Function

    ''' <summary>
    ''' Starts at 100 and subtracts a weight for each missing item using the same placeholder rules
    ''' as CheckErrorsOnData. The weights total 90, so the result stays between 10 and 100 and the
    ''' Byte cannot underflow. Example: everything filled except the logo and screenshots gives 100
    ''' - 41 - 1 = 58.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim Percent As Byte = 100
        If MyName.Text = "Укажите название" Or String.IsNullOrEmpty(MyName.Text) Then Percent -= 5
        If Author.Text = "Неизвестно" Or String.IsNullOrEmpty(Author.Text) Then Percent -= 5
        If License.Text = "Неизвестно" Or String.IsNullOrEmpty(License.Text) Then Percent -= 5
        If Orientation.Text = "Неизвестно" Or String.IsNullOrEmpty(Orientation.Text) Then Percent -= 4
        If SizePixel.Text = "Неизвестно" Or String.IsNullOrEmpty(SizePixel.Text) Then Percent -= 5
        If Fon.Text = "Неизвестно" Or String.IsNullOrEmpty(Fon.Text) Then Percent -= 5
        If LinkSource.Text = "Неизвестно" Or String.IsNullOrEmpty(LinkSource.Text) Then Percent -= 3
        If DataSource.Text = "Неизвестно" Or String.IsNullOrEmpty(DataSource.Text) Then Percent -= 1
        If String.IsNullOrEmpty(Genre.TextData) Then Percent -= 15
        If ScreenShots.Count = 0 Then Percent -= 1
        If Logo.Count = 0 Then Percent -= 41
        Return Percent
    End Function

    ''' <summary>
    ''' GetPercentData reads controls, so it runs through Dispatcher.Invoke. A score below
    ''' EditPanelParams.Priority shows the missing items with the score and returns Nothing, so
    ''' callers must treat Nothing as "do not save". Example: priority 60 and a score of 58 is
    ''' rejected.
    ''' </summary>
    Public Function CheckData() As Concurrent.ConcurrentDictionary(Of String, String)
        Dim MyPercent As Byte = 0
        Dispatcher.Invoke(Sub() MyPercent = GetPercentData())
        If MyPercent < MDClass.CommonElFull.EditPanelParams.Priority Then
            Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbNewLine & vbNewLine & "Текущий процент заполнения данными - " & MyPercent, "Сохранение материала", 2, 0, "", 0))
            Return Nothing
        End If

        ' Every key added below is distinct, so each TryAdd succeeds; the keys are the ones
        ' ShowProc reads back from MDClass.Data.
        Dim ParamMap As New Concurrent.ConcurrentDictionary(Of String, String)
        Dispatcher.Invoke(Sub()
                              ' The logo is saved as a count, not image data, matching the count
                              ' ShowProc passes to Logo.Init.
                              ParamMap.TryAdd("Логотип", Logo.Count.ToString)

                              ParamMap.TryAdd("Название", MyName.Text)
                              ParamMap.TryAdd("Описание", El_EditDescrBox.CreateHTMLFromFlow(Descr.Document))
                              ParamMap.TryAdd("Тематика", Genre.TextData)
                              ParamMap.TryAdd("Дополнительная информация", OtherInfo.Text)
                              ParamMap.TryAdd("Лицензия", License.Text)
                              ParamMap.TryAdd("Ориентация", Orientation.Text)

                              ParamMap.TryAdd("Автор", Author.Text)
                              ParamMap.TryAdd("Фон", Fon.Text)
                              ParamMap.TryAdd("Разрешение", SizePixel.Text)
                              ParamMap.TryAdd("Источник", LinkSource.Text)
                              ParamMap.TryAdd("Дата источника", DataSource.Text)
                              ParamMap.TryAdd("Количество скриншотов", ScreenShots.Count.ToString)
                              ' The score is computed again here on the UI thread, so it reflects
                              ' the fields at the moment the map is built.
                              ParamMap.TryAdd("Процент заполнения", GetPercentData.ToString)
                              ' "True" only when the name is non-empty, differs from DefaultText
                              ' and differs from the trimmed inner text, which is the same test
                              ' Name_LostFocus uses before asking the server about the name.
                              ParamMap.TryAdd("Проверка имени", (Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim).ToString)

                          End Sub)
        Return ParamMap
    End Function

    ''' <summary>
    ''' Right-click on the title copies its text and opens a tooltip at the mouse that closes by
    ''' itself because StaysOpen is False. Clipboard access can throw when another process holds the
    ''' clipboard; that case is reported as error 21.
    ''' </summary>
    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown
        Try

            Clipboard.SetDataObject(CType(sender, TextBlock).Text)
            Dim TT As New ToolTip
            TT.IsOpen = True
            TT.Content = "Текст скопирован в буфер обмена!"
            TT.Placement = PlacementMode.Mouse
            TT.StaysOpen = False
        Catch ex As Exception
            ModFS.GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)

        End Try
    End Sub

    ''' <summary>
    ''' The server check runs only in editor mode and only for a name passing the test CheckData
    ''' stores as "Проверка имени"; any other case hides the indicator at once.
    ''' </summary>
    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles MyName.LostFocus
        If MDClass.StatusEditor = True And Not String.IsNullOrEmpty(MyName.Text) AndAlso MyName.Text <> MyName.DefaultText AndAlso MyName.Text <> MyName.tData.Text.Trim Then

            ' The name is copied to a local before queuing, so the background check uses the text
            ' as it was when focus left.
            Dim CheckName As String = MyName.Text
            System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       ' A result of 0 hides the indicator, 1 shows it as a
                                                       ' duplicate name, and any other value shows it as a
                                                       ' failed server comparison.
                                                       Select Case ModUserClient.getStatusExistOfMaterial(Dispatcher, MDClass.Razdel, MDClass.Podrazdel, CheckName, "")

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
    ''' Writes the new rating values back into MDClass.Data as strings, so the data ShowProc and the
    ''' preview read stays consistent with the rating just set.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating

        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString
        ' The preview element is only updated when one is attached. It is cast to R6P1_Prew.
        If MDClass.PrewEl IsNot Nothing Then
            Dispatcher.Invoke(Sub() DirectCast(MDClass.PrewEl, R6P1_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn))
        End If
    End Sub

End Class
