' Implements a WPF search bar that lets the user choose which field of the current section to
' search, then runs that search on thread-pool workers. Init builds a radio-button list of search
' places for a section/subsection pair and makes the first one SelectedPlace, and the text box
' shows a placeholder tied to that choice. StartSearching checks the input, copies it into
' SavedTextSearch, sets IsSearching and queues one of four workers chosen by the place's Type. The
' workers query the server through LoadUpdTCP, append found codes to FindData and add previews to
' the main window. They end in CompleteSearching, ErrorSearching or CancelSearching, and they
' reach controls only through Dispatcher.Invoke.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Top_SearchEl
    ''' <summary>
    ''' Placeholder text shown in SearchData while it holds no user input; comparisons against it
    ''' tell the placeholder apart from a real query.
    ''' </summary>
    Private _DefaultText As String = "Поиск: название"
    Public Property DefaultText As String
        Set(value As String)
            ' The box is rewritten only when it still shows the old placeholder, so text the user
            ' typed survives a change of search place; in both branches the stored placeholder is
            ' updated.
            If SearchData.Text = _DefaultText Then
                _DefaultText = value
                SearchData.Text = value
            Else
                _DefaultText = value
            End If
        End Set
        Get
            Return _DefaultText
        End Get
    End Property
    ''' <summary>
    ''' Section and subsection numbers set by Init; the paged workers compare their own snapshot
    ''' against these on every block and cancel once Init has switched to another section.
    ''' </summary>
    Public _Razdel As Byte = 0
    Public _Podrazdel As Byte = 0
    ''' <summary>
    ''' Copy of the query taken in StartSearching before focus leaves the box; workers read this
    ''' rather than SearchData.Text, which LostFocus resets to the placeholder.
    ''' </summary>
    Public SavedTextSearch As String = ""
    ''' <summary>
    ''' One searchable choice: Name is the radio caption, Colowns holds one or more column names
    ''' joined by "^" and sent unchanged as "Места", Type picks the worker ("S" text, "Y" year, "T"
    ''' tags, "UI" user, "MI" material code), ToolTip is shown on the radio button.
    ''' </summary>
    Public Structure SearchPlace
        Public Name As String
        Public Colowns As String
        Public Type As String
        Public ToolTip As String
    End Structure
    Public SelectedPlace As SearchPlace
    ''' <summary>
    ''' One found material: its code, the section and subsection it came from, and Local, which is
    ''' True only for hits from the material-code search.
    ''' </summary>
    Public Structure MaterialLocalData
        Public ID As Integer
        Public Rid As Byte
        Public Pid As Byte
        Public Local As Boolean
    End Structure
    ''' <summary>
    ''' Results of the current search; cleared at each start and filled by the worker threads in the
    ''' order the server returns codes.
    ''' </summary>
    Public FindData As New List(Of MaterialLocalData)
    ''' <summary>
    ''' Set True by StartSearching and reset by the three finishing methods; it blocks a second
    ''' search from starting, and the paged workers stop when it goes False.
    ''' </summary>
    Public IsSearching As Boolean = False
    ''' <summary>
    ''' Each font size is passed through getVSize after InitializeComponent, so the XAML values
    ''' serve as the base sizes.
    ''' </summary>
    Sub New()
        InitializeComponent()
        SearchGo.FontSize = getVSize(SearchGo.FontSize)
        SearchData.FontSize = getVSize(SearchData.FontSize)
        ParamTitle.FontSize = getVSize(ParamTitle.FontSize)
        ' Whenever RazdelChecked fires, the bar is hidden until a later Init makes it visible
        ' again.
        AddHandler RazdelChecked, Sub() Visibility = Visibility.Hidden
    End Sub
    ''' <summary>
    ''' May be called off the UI thread, which is why every control access here goes through
    ''' Dispatcher.Invoke; it rebuilds the place list from scratch each time.
    ''' </summary>
    Public Sub Init(Razdel As Byte, Podrazdel As Byte)
        _Razdel = Razdel
        _Podrazdel = Podrazdel
        Dispatcher.Invoke(Sub() ParamSearchPanel.Children.Clear())
        Dim local_list As New List(Of SearchPlace)
        ' The key joins both numbers with a dot, e.g. Razdel 4 and Podrazdel 1 give "4.1"; pairs
        ' not listed fall to Case Else.
        Select Case CStr(Razdel) & "." & CStr(Podrazdel)
            Case "1.2"
                local_list.Add(New SearchPlace With {.Name = "Альбом", .Colowns = "Название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Композиции", .Colowns = "Список композиций", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Исполнитель", .Colowns = "Исполнитель", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Год релиза", .Colowns = "Год релиза", .Type = "Y"})
            Case "2.3"
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Текст", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Автор", .Colowns = "Автор", .Type = "S"})
            Case "4.1"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название^Оригинальное название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Год выпуска", .Colowns = "Год", .Type = "Y"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^В ролях^Режиссер", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Страна", .Colowns = "Страна", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Режиссер", .Colowns = "Режиссер", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Роли", .Colowns = "В ролях", .Type = "S"})
            Case "4.2"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название^Оригинальное название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Год выпуска", .Colowns = "Год", .Type = "Y"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^В ролях^Режиссер", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Страна", .Colowns = "Страна", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Режиссер", .Colowns = "Режиссер", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Роли", .Colowns = "В ролях", .Type = "S"})
            Case "4.4"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^Дополнительная информация", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Автор", .Colowns = "Автор", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Программа редактор", .Colowns = "ПО", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Плагины", .Colowns = "Плагины", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Год создания", .Colowns = "Дата создания", .Type = "Y"})
                local_list.Add(New SearchPlace With {.Name = "Ссылка источник", .Colowns = "Источник", .Type = "S"})
            Case "4.5"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^Дополнительная информация", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Автор", .Colowns = "Автор", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Год создания", .Colowns = "Дата создания", .Type = "Y"})
                local_list.Add(New SearchPlace With {.Name = "Ссылка источник", .Colowns = "Источник", .Type = "S"})
            Case "5.1"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^Возможности^Дополнительная информация^Разработчик", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Система", .Colowns = "Система", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Разработчик", .Colowns = "Разработчик", .Type = "S"})
            Case "5.2"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^Изменения^Разработчик", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Сборка от", .Colowns = "Сборка от", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Разработчик", .Colowns = "Разработчик", .Type = "S"})
            Case "6.2"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^Дополнительная информация^Дополнения", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Автор", .Colowns = "Автор", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Программа редактор", .Colowns = "ПО", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Тип файла", .Colowns = "Типы файлов", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Год создания", .Colowns = "Дата создания", .Type = "Y"})
                local_list.Add(New SearchPlace With {.Name = "Ссылка источник", .Colowns = "Источник", .Type = "S"})
            Case "6.3"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^Дополнительная информация^Автор^ПО импорта^Форматы", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Автор", .Colowns = "Автор", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "ПО для импорта", .Colowns = "ПО импорта", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Форматы", .Colowns = "Форматы", .Type = "S"})
            Case "7.1"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название^Оригинальное название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Год выхода", .Colowns = "Дата выхода", .Type = "Y"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^Особенности^Разработчик", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Издательство", .Colowns = "Издательство^Издатель в России", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Язык", .Colowns = "Интерфейс^Язык озвучки", .Type = "S"})
            Case "7.2"
                local_list.Add(New SearchPlace With {.Name = "Название", .Colowns = "Название^Оригинальное название", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Содержание", .Colowns = "Описание^Особенности", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Платформа", .Colowns = "Платформа", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Разработчик", .Colowns = "Разработчик", .Type = "S"})
                local_list.Add(New SearchPlace With {.Name = "Издательство", .Colowns = "Издательство", .Type = "S"})
            Case Else
                ' Unknown pairs collapse the whole bar and return before any radio button is
                ' built, leaving SelectedPlace as it was.
                Dispatcher.Invoke(Sub() Visibility = Visibility.Collapsed)
                Exit Sub
        End Select
        ' Tag, user and material-code places are appended after the section-specific list for
        ' every known section; their empty Colowns is never sent, because their workers do not use
        ' it.
        local_list.Add(New SearchPlace With {.Name = "Теги", .Colowns = "", .Type = "T", .ToolTip = "Укажите несколько тегов через запятую, " & vbNewLine &
                                             "для поиска материала, принадлежащего одновременно ко всем тегам"})
        local_list.Add(New SearchPlace With {.Name = "Пользователь", .Colowns = "", .Type = "UI", .ToolTip = "Укажите код или ник пользователя, " & vbNewLine &
                                             "для поиска всех его материалов этого подраздела, доступных для просмотра"})
        local_list.Add(New SearchPlace With {.Name = "Код материала", .Colowns = "", .Type = "MI", .ToolTip = "Укажите код материала для его поиска"})
        ' Any results overlay from an earlier section is hidden straight away, without animation.
        Dispatcher.Invoke(Sub() SearchOnGrid.Visibility = Visibility.Collapsed)
        ' True only for the first element, so exactly one radio button starts checked.
        Dim IsSay As Boolean = True
        For Each Element In local_list
            Dispatcher.Invoke(Sub()
                                  ' IsChecked is set in the initializer before the Checked handler
                                  ' is attached, so RadioParamSelect does not run for the first
                                  ' button; the block below sets SelectedPlace and the placeholder
                                  ' by hand instead.
                                  Dim rad_but = New RadioButton With {.Content = Element.Name, .FontSize = getVSize(15), .FontFamily = New FontFamily("Bookman Old Style"), .IsChecked = IsSay, .Tag = Element, .ToolTip = Element.ToolTip}
                                  AddHandler rad_but.Checked, AddressOf RadioParamSelect
                                  ParamSearchPanel.Children.Add(rad_but)
                              End Sub)
            If IsSay Then
                IsSay = False
                SelectedPlace = Element
                ' E.g. a first place "Альбом" gives the placeholder "Поиск: альбом"; the
                ' DefaultText setter also writes it into the box if the old placeholder was
                ' showing.
                Dispatcher.Invoke(Sub() DefaultText = "Поиск: " & Element.Name.ToLower)
            End If
        Next
        ' The bar becomes visible only once the list is complete.
        Dispatcher.Invoke(Sub() Visibility = Visibility.Visible)
    End Sub

    ''' <summary>
    ''' The hover handlers below swap colours on enter and restore fixed colours on leave; each pair
    ''' must stay in step so a button returns to its resting look.
    ''' </summary>
    Private Sub SearchGo_MouseEnter(sender As Object, e As MouseEventArgs) Handles SearchGo.MouseEnter
        SearchGo.Background = New SolidColorBrush(Color.FromRgb(90, 255, 157))
    End Sub

    Private Sub SearchGo_MouseLeave(sender As Object, e As MouseEventArgs) Handles SearchGo.MouseLeave
        SearchGo.Background = New SolidColorBrush(Color.FromRgb(50, 131, 83))
    End Sub

    Private Sub SearchSet_MouseEnter(sender As Object, e As MouseEventArgs) Handles SearchSet.MouseEnter
        SearchSet.Foreground = New SolidColorBrush(Color.FromRgb(0, 0, 0))
        SearchSet.Background = New SolidColorBrush(Color.FromRgb(0, 149, 163))
    End Sub

    Private Sub SearchSet_MouseLeave(sender As Object, e As MouseEventArgs) Handles SearchSet.MouseLeave
        SearchSet.Foreground = New SolidColorBrush(Color.FromRgb(150, 150, 150))
        SearchSet.Background = Nothing
    End Sub
    Private Sub SearchDel_MouseEnter(sender As Object, e As MouseEventArgs) Handles SearchDel.MouseEnter
        SearchDel.Foreground = New SolidColorBrush(Color.FromRgb(0, 0, 0))
        SearchDel.Background = New SolidColorBrush(Color.FromRgb(191, 116, 116))
    End Sub

    Private Sub SearchDel_MouseLeave(sender As Object, e As MouseEventArgs) Handles SearchDel.MouseLeave
        SearchDel.Foreground = New SolidColorBrush(Color.FromRgb(150, 150, 150))
        SearchDel.Background = Nothing
    End Sub

    Private Sub SearchBack_MouseEnter(sender As Object, e As MouseEventArgs) Handles SearchBack.MouseEnter
        SearchBack.Background = New SolidColorBrush(Color.FromRgb(90, 255, 157))
    End Sub

    Private Sub SearchBack_MouseLeave(sender As Object, e As MouseEventArgs) Handles SearchBack.MouseLeave
        SearchBack.Background = New SolidColorBrush(Color.FromRgb(50, 131, 83))
    End Sub

    ''' <summary>
    ''' Focus highlights the border and brightens the text, then clears the box only if it shows the
    ''' placeholder, so real text stays for editing.
    ''' </summary>
    Private Sub SearchData_GotFocus(sender As Object, e As RoutedEventArgs) Handles SearchData.GotFocus
        SBorder.Stroke = New SolidColorBrush(Color.FromRgb(0, 120, 230))
        SearchData.Foreground = New SolidColorBrush(Color.FromRgb(220, 220, 220))
        If SearchData.Text = DefaultText Then SearchData.Clear()
    End Sub

    ''' <summary>
    ''' Losing focus always puts the placeholder back, even over typed text; a query therefore
    ''' survives only through SavedTextSearch.
    ''' </summary>
    Private Sub SearchData_LostFocus(sender As Object, e As RoutedEventArgs) Handles SearchData.LostFocus
        SBorder.Stroke = New SolidColorBrush(Color.FromRgb(95, 95, 95))
        SearchData.Text = DefaultText
        SearchData.Foreground = New SolidColorBrush(Color.FromRgb(85, 85, 85))
    End Sub

    ''' <summary>
    ''' Go and clear buttons appear only for real input; whitespace or the placeholder itself counts
    ''' as empty and hides them.
    ''' </summary>
    Private Sub SearchData_TextChanged(sender As Object, e As TextChangedEventArgs) Handles SearchData.TextChanged
        If Not String.IsNullOrWhiteSpace(SearchData.Text) AndAlso SearchData.Text <> DefaultText Then
            SearchGo.Visibility = Visibility.Visible
            SearchDel.Visibility = Visibility.Visible
        Else
            SearchGo.Visibility = Visibility.Collapsed
            SearchDel.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub SearchData_KeyDown(sender As Object, e As KeyEventArgs) Handles SearchData.KeyDown
        ' Enter starts a search; Escape moves focus to the icon, which fires LostFocus and
        ' restores the placeholder.
        If e.Key = Key.Enter Then StartSearching()
        If e.Key = Key.Escape Then IconSearch.Focus()
    End Sub

    Private Sub SearchGo_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SearchGo.MouseLeftButtonDown
        StartSearching()
    End Sub

    Private Sub SearchDel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SearchDel.MouseLeftButtonDown
        SearchData.Clear()
    End Sub

    ''' <summary>
    ''' Closes the results overlay and returns to typing; SearchBack stays hidden until a finishing
    ''' method shows it again.
    ''' </summary>
    Private Sub SearchBack_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SearchBack.MouseLeftButtonDown
        A_HideUI(SearchOnGrid, 0.3, Visibility.Collapsed, -1)
        SearchData.Focus()
        SearchBack.Visibility = Visibility.Hidden
    End Sub
    Private Sub SearchSet_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SearchSet.MouseLeftButtonDown
        ' Toggles the settings popup; focus moves off the text box, so its placeholder is restored
        ' while the popup is open.
        PopupSettings.IsOpen = Not PopupSettings.IsOpen
        ParamSearchPanel.Focus()
    End Sub

    ''' <summary>
    ''' Clicking the trigger area closes the popup and puts focus back in the text box.
    ''' </summary>
    Private Sub TriggerBlock_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TriggerBlock.MouseDown
        PopupSettings.IsOpen = False
        SearchData.Focus()
    End Sub

    ''' <summary>
    ''' Runs when the user checks a place; the SearchPlace struct is unboxed from Tag as a copy, so
    ''' SelectedPlace is independent of the button.
    ''' </summary>
    Private Sub RadioParamSelect(sender As Object, e As RoutedEventArgs)
        SelectedPlace = CType(CType(sender, RadioButton).Tag, SearchPlace)
        ' The placeholder is built from the lowercased caption, e.g. "Год релиза" becomes "Поиск:
        ' год релиза".
        DefaultText = "Поиск: " & CType(sender, RadioButton).Content.ToString.ToLower
        ' The "more accurate" option applies only to plain text places and is hidden for year,
        ' tag, user and code searches.
        If SelectedPlace.Type <> "S" Then MoreAccurate.Visibility = Visibility.Collapsed Else MoreAccurate.Visibility = Visibility.Visible
    End Sub
    Private Sub StartSearching()
        ' Ignores new requests while a worker is still running, so two workers never start from
        ' this method at the same time.
        If IsSearching Then Exit Sub
        ' Text searches need at least three non-blank characters, e.g. "ab " trims to "ab" and is
        ' rejected with a message; user and material-code searches accept shorter input such as a
        ' one-digit code.
        If SearchData.Text.Trim.Length < 3 AndAlso (SelectedPlace.Type <> "MI" And SelectedPlace.Type <> "UI") Then
            GlobalMessageEl.ShowMessage("Слишком короткий текст для поиска", "Поиск FS Visio", 2, 0, "", 0)
            Exit Sub
        End If
        ' The query is captured before focus moves to SearchBack below, since that focus change
        ' resets SearchData to the placeholder.
        SavedTextSearch = SearchData.Text
        IsSearching = True
        ' Earlier results are dropped before any worker starts adding new ones.
        FindData.Clear()
        GlobalMenuPanelEl.ShowSearchMenuAndSelect()
        SearchBack.Visibility = Visibility.Collapsed
        SearchBack.Focus()
        SearchStat.Text = "Идет поиск..."
        SearchStat.Foreground = New SolidColorBrush(Color.FromRgb(220, 220, 220))
        ' Shows the results overlay and switches the menu to the results page before the worker
        ' starts, so workers see that menu selected and render previews as they go.
        A_ShowUI(SearchOnGrid, 0.3, 0)
        GlobalMenuPanelEl.ManualMenuClick("Результаты поиска")
        ' Each field type has its own worker; "S" and "Y" fields search by text.
        Select Case SelectedPlace.Type
            Case "MI" : ThreadPool.QueueUserWorkItem(Sub() StartSearchingMetaID_OneWay())
            Case "UI" : ThreadPool.QueueUserWorkItem(Sub() StartSearchingUserMeta_OneWay())
            Case "T" : ThreadPool.QueueUserWorkItem(Sub() StartSearchingTags_OneWay())
            Case Else : ThreadPool.QueueUserWorkItem(Sub() StartSearching_OneWay())
        End Select
    End Sub
#Region "Поиск по тексту"
    ''' <summary>
    ''' Pages through text matches for SelectedPlace.Colowns in the section captured at the start;
    ''' it runs on a thread-pool thread and reports progress in SearchStat.
    ''' </summary>
    Private Sub StartSearching_OneWay()
        Try
            Dim TextSearchData As String = ""
            TextSearchData = SavedTextSearch
            Dim razdel_now As Byte = _Razdel
            Dim podrazdel_now As Byte = _Podrazdel

            Dim FindCount As Integer = 0
            Dim FindHasNext As Integer = 1
            ' The reply gives no total and "Страница" stays 1, so FindPage (stepping by 1000) makes
            ' one request.
            Dim FindAll As Integer = 1000

            If UserClient.ConnectStatus Then
                Dim FindPage As Integer = 1
                While FindPage < FindAll
                    ' Stops when the search was cancelled or Init moved to another section, so
                    ' results from the old section are not mixed into the new one.
                    If Not IsSearching Or Not razdel_now = _Razdel Or Not podrazdel_now = _Podrazdel Then
                        CancelSearching()
                        Exit Sub
                    End If
                    Dim FindMeta As New LoadUpdTCP
                    FindMeta.DataQuery.TryAdd("Раздел", razdel_now.ToString)
                    FindMeta.DataQuery.TryAdd("Подраздел", podrazdel_now.ToString)
                    ' The table name joins the section's and subsection's names from getNameRorPR
                    ' with a dash.
                    FindMeta.DataQuery.TryAdd("Таблица", getNameRorPR(razdel_now, 0) & "-" & getNameRorPR(razdel_now, podrazdel_now))
                    FindMeta.DataQuery.TryAdd("Страница", "1")
                    FindMeta.DataQuery.TryAdd("Места", SelectedPlace.Colowns)
                    ' The query is sent lowercased, e.g. "Beatles" is sent as "beatles".
                    FindMeta.DataQuery.TryAdd("Ищем", TextSearchData.ToLower)
                    FindMeta.DataQuery.TryAdd("Новый", "")
                    ' Only the presence of the "T" key carries the option, and its value stays
                    ' empty; an unchecked (False) or Nothing state leaves the key out.
                    If Dispatcher.Invoke(Function() MoreAccurate.IsChecked) Then
                        FindMeta.DataQuery.TryAdd("T", "")
                    End If
                    FindMeta.DataQuery.TryAdd("S", GlobalSortSelected)
                    ' A failed request reports the error and puts a lasting "PRLoad2" message in
                    ' the bottom bar; unlike the success path, this exit does not remove it.
                    If Not FindMeta.SendQuery("FindMeta") Then
                        ErrorSearching(FindMeta.ErrData, 0)
                        Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("PRLoad2", "Ошибка!", 3, 255, 180, 180))
                        Exit Sub
                    End If
                    ' Codes arrive comma-separated; empty pieces, e.g. from a trailing comma in
                    ' "12,15,", are skipped below.
                    Dim CodesMess As String() = FindMeta.InDataHash("Коды").Split(","c)
                    For Each Element In CodesMess
                        If Not String.IsNullOrEmpty(Element) Then
                            ' Every code is recorded and counted in the menu badge, whether or not
                            ' the results page is currently shown.
                            FindData.Add(New MaterialLocalData With {.ID = CInt(Element), .Local = False, .Rid = razdel_now, .Pid = podrazdel_now})
                            Dispatcher.Invoke(Sub() GlobalMenuPanelEl.AddCountMenu("Результаты поиска", 1))
                            ' Previews are built only while the results menu is open, and then
                            ' only when the paging control reports that the last page is showing,
                            ' so earlier full pages are not filled again.
                            If GlobalRPM.Menu = "Результаты поиска" Then
                                Dim IsLast As Boolean
                                Dispatcher.Invoke(Sub() GlobalMainWindow.Razdel_StackTopPagesEl.AddItem(1))
                                Dispatcher.Invoke(Sub() IsLast = GlobalMainWindow.Razdel_StackTopPagesEl.isLastPage)
                                If IsLast Then
                                    Dim meta_local As New MaterialDirector With {.Razdel = razdel_now, .Podrazdel = podrazdel_now, .MaterialID = CInt(Element), .Dispatcher = Dispatcher}
                                    meta_local.GetMetaAndUpdate(False)
                                    ' Blocks this worker thread, with no timeout, until the
                                    ' director finishes loading the material's metadata.
                                    SpinWait.SpinUntil(Function() Not meta_local.WorkStatus)
                                    ' A material that cannot be loaded ends the whole search with
                                    ' an error, dropping any codes left in the block.
                                    If meta_local.Data Is Nothing OrElse meta_local.Data.Count = 0 Then
                                        ErrorSearching("Не удалось получить данные материала для отображения.", 0)
                                        Exit Sub
                                    End If
                                    If meta_local.CreatePreview() IsNot Nothing Then Dispatcher.Invoke(Sub() GlobalMainWindow.Razdel_MultiCenterContent.ChildrenMulti.Add(meta_local.PrewEl))
                                End If
                                Dispatcher.Invoke(Sub() SearchStat.Text = "Идет поиск... " & CStr(FindCount) & "...")
                            End If
                            ' Counts every code found; the status line above shows the value from
                            ' before this increment.
                            FindCount = FindCount + 1
                        End If
                    Next
                    Dispatcher.Invoke(Sub() SearchStat.Text = "Идет поиск... " & CStr(FindCount) & "...")
                    Thread.Sleep(50)
                    FindPage = FindPage + 1000
                End While
            End If
            ' Also reached when offline, where no request is made and the result is "Найдено: 0".
            CompleteSearching(FindCount)

            Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("PRLoad2"))
        Catch ex As Exception
            ErrorSearching(ex.Message, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a single material by its code in the current section; it makes one request and has
    ''' no paging or cancel check.
    ''' </summary>
    Private Sub StartSearchingMetaID_OneWay()
        Try
            Dim IDMessage As String = ""
            IDMessage = SavedTextSearch

            ' Non-numeric input is replaced by code 1 both in the query and in the text box, e.g.
            ' "abc" becomes "1".
            If Not IsNumeric(IDMessage) Then
                Dispatcher.Invoke(Sub() SearchData.Text = "1")
                IDMessage = "1"
            End If

            ' Codes below 1 are raised to 1, e.g. "-5" becomes "1"; a number too big for Integer
            ' makes CInt throw, and the outer Catch reports it through ErrorSearching.
            If CInt(IDMessage) < 1 Then
                IDMessage = "1"
                Dispatcher.Invoke(Sub() SearchData.Text = IDMessage)
            End If

            If CInt(IDMessage) > 2147483647 Then
                IDMessage = "2147483647"
                Dispatcher.Invoke(Sub() SearchData.Text = IDMessage)
            End If

            If UserClient.ConnectStatus Then
                Dim FindMeta As New LoadUpdTCP
                FindMeta.DataQuery.TryAdd("Раздел", _Razdel.ToString)
                FindMeta.DataQuery.TryAdd("Подраздел", _Podrazdel.ToString)
                FindMeta.DataQuery.TryAdd("Код материала", IDMessage)
                If Not FindMeta.SendQuery("FindMetaID") Then
                    ErrorSearching(FindMeta.ErrData, 0)
                    Exit Sub
                End If
                ' A "Пусто" key in the reply means no material has this code. The search then
                ' completes without a result.
                If FindMeta.InDataHash.ContainsKey("Пусто") Then
                    CompleteSearching(0)
                Else

                    ' The stored ID comes from the server's "Код" reply, while the preview below
                    ' is built from the code the user entered.
                    FindData.Add(New MaterialLocalData With {.ID = CInt(FindMeta.InDataHash("Код")), .Local = True, .Rid = _Razdel, .Pid = _Podrazdel})
                    Dispatcher.Invoke(Sub() GlobalMenuPanelEl.AddCountMenu("Результаты поиска", 1))
                    If GlobalRPM.Menu = "Результаты поиска" Then
                        Dim IsLast As Boolean
                        Dispatcher.Invoke(Sub() GlobalMainWindow.Razdel_StackTopPagesEl.AddItem(1))
                        Dispatcher.Invoke(Sub() IsLast = GlobalMainWindow.Razdel_StackTopPagesEl.isLastPage)
                        If IsLast Then
                            Dim meta_local As New MaterialDirector With {.Razdel = _Razdel, .Podrazdel = _Podrazdel, .MaterialID = CInt(IDMessage), .Dispatcher = Dispatcher}
                            meta_local.GetMetaAndUpdate(False)
                            SpinWait.SpinUntil(Function() Not meta_local.WorkStatus)
                            If meta_local.Data Is Nothing OrElse meta_local.Data.Count = 0 Then
                                ErrorSearching("Не удалось получить данные материала для отображения.", 0)
                                Exit Sub
                            End If
                            If meta_local.CreatePreview() IsNot Nothing Then Dispatcher.Invoke(Sub() GlobalMainWindow.Razdel_MultiCenterContent.ChildrenMulti.Add(meta_local.PrewEl))
                        End If
                    End If
                    ' Reported as one hit; CompleteSearching shows "Материал найден!" because the
                    ' place type is "MI".
                    CompleteSearching(1)
                End If
            End If
        Catch ex As Exception
            ErrorSearching(ex.Message, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Lists all materials of one user, given by numeric code or nickname, in the current section;
    ''' it first asks for the total count and then pages through codes.
    ''' </summary>
    Private Sub StartSearchingUserMeta_OneWay()
        Try
            Dim IDMessage As String = ""
            ' Backticks and both kinds of quote are removed from the input before it is used in
            ' any request.
            IDMessage = SavedTextSearch.Replace("`", "").Replace("'", "").Replace("""", "")

            Try
                ' Numbers are clamped to a minimum of 1; anything else is treated as a nickname.
                If IsNumeric(IDMessage) Then
                    If CInt(IDMessage) < 1 Then
                        IDMessage = "1"
                        Dispatcher.Invoke(Sub() SearchData.Text = IDMessage)
                    End If

                    If CInt(IDMessage) > 2147483647 Then
                        IDMessage = "2147483647"
                        Dispatcher.Invoke(Sub() SearchData.Text = IDMessage)
                    End If
                Else
                    ' Nicknames are cut to 30 characters, and the shortened text is written back
                    ' to the box.
                    If IDMessage.Length > 30 Then
                        IDMessage = IDMessage.Remove(30)
                        Dispatcher.Invoke(Sub() SearchData.Text = IDMessage)
                    End If
                    ' Offline, only a numeric user code can be searched, so a nickname ends the
                    ' search here with an error.
                    If Not UserClient.ConnectStatus Then
                        Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("В оффлайн режиме можно искать только по коду пользователя." & vbNewLine &
                                                                            "Поиск по нику возможен только при активном соединении с сервером.", "Поиск FS Visio", 2, 0, "", 0))
                        ErrorSearching("В оффлайн можно искать только по коду пользователя.", 0)
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ого! Думаете будет столько много пользователей? :) Здорово!" & vbNewLine &
                                                                    "Но все-же таких больших чисел в ближайшее время не будет." & vbNewLine &
                                                                    "Давайте его уменьшим, скажем так до 1.000.000.000? :)", "Поиск FS Visio", 2, 0, "", 0))
                ErrorSearching("Слишком большой код пользователя.", 0)
                Exit Sub
            End Try

            Dim razdel_now As Byte = _Razdel
            Dim podrazdel_now As Byte = _Podrazdel

            Dim FindCount As Integer = 0
            Dim ReadCount As Integer = 0

            ' Offline with a numeric code, the server block is skipped and the search completes
            ' with zero results.
            If UserClient.ConnectStatus Then
                Dim Metas As New LoadUpdTCP
                Metas.DataQuery.TryAdd("Раздел", razdel_now.ToString)
                Metas.DataQuery.TryAdd("Подраздел", podrazdel_now.ToString)
                Metas.DataQuery.TryAdd("Пользователь", IDMessage)
                If Not Metas.SendQuery("GetCountIDMetaUI") Then
                    ErrorSearching(Metas.ErrData, 0)
                    Exit Sub
                End If
                ' This key in the count reply means no such user; it is reported with TypeError 1,
                ' shown as "Нет данных!" rather than an error.
                If Metas.InDataHash.ContainsKey("Нет пользователя") Then
                    ErrorSearching("Пользователя с таким кодом или ником не существует!", 1)
                    Exit Sub
                End If
                Dim CountFind As Integer
                ' An empty count is treated as 0, so the loop below does not run.
                If String.IsNullOrEmpty(Metas.InDataHash("Количество")) Then
                    CountFind = 0
                Else
                    CountFind = CInt(Metas.InDataHash("Количество"))
                End If
                Dim FindLast As Integer = 0
                ' Keeps requesting blocks until the codes received reach the reported count, e.g.
                ' a count of 2500 with blocks of 1000, 1000 and 500 stops after the third.
                While ReadCount < CountFind
                    If Not IsSearching Or Not razdel_now = _Razdel Or Not podrazdel_now = _Podrazdel Then
                        CancelSearching()
                        Exit Sub
                    End If

                    Metas = New LoadUpdTCP
                    Metas.DataQuery.TryAdd("Раздел", razdel_now.ToString)
                    Metas.DataQuery.TryAdd("Подраздел", podrazdel_now.ToString)
                    Metas.DataQuery.TryAdd("Пользователь", IDMessage)
                    ' "От" is the last code of the previous block, 0 at first, and serves as the
                    ' cursor for the next page.
                    Metas.DataQuery.TryAdd("От", FindLast.ToString)
                    Metas.DataQuery.TryAdd("S", GlobalSortSelected)
                    If Not Metas.SendQuery("FindUserMeta") Then
                        ErrorSearching(Metas.ErrData, 0)
                        Exit Sub
                    End If
                    Dim CodesMess As String() = Metas.InDataHash("Коды").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    ' An empty block ends paging early even if fewer codes than the reported count
                    ' have arrived.
                    If CodesMess.Count = 0 Then Exit While
                    For Each Element In CodesMess
                        If Not String.IsNullOrEmpty(Element) Then
                            FindData.Add(New MaterialLocalData With {.ID = CInt(Element), .Local = False, .Rid = razdel_now, .Pid = podrazdel_now})
                            Dispatcher.Invoke(Sub() GlobalMenuPanelEl.AddCountMenu("Результаты поиска", 1))
                            If GlobalRPM.Menu = "Результаты поиска" Then
                                Dim IsLast As Boolean
                                Dispatcher.Invoke(Sub() GlobalMainWindow.Razdel_StackTopPagesEl.AddItem(1))
                                Dispatcher.Invoke(Sub() IsLast = GlobalMainWindow.Razdel_StackTopPagesEl.isLastPage)
                                If IsLast Then
                                    Dim meta_local As New MaterialDirector With {.Razdel = razdel_now, .Podrazdel = podrazdel_now, .MaterialID = CInt(Element), .Dispatcher = Dispatcher}
                                    meta_local.GetMetaAndUpdate(False)
                                    SpinWait.SpinUntil(Function() Not meta_local.WorkStatus)
                                    If meta_local.Data Is Nothing OrElse meta_local.Data.Count = 0 Then
                                        ErrorSearching("Не удалось получить данные материала для отображения.", 0)
                                        Exit Sub
                                    End If
                                    If meta_local.CreatePreview() IsNot Nothing Then Dispatcher.Invoke(Sub() GlobalMainWindow.Razdel_MultiCenterContent.ChildrenMulti.Add(meta_local.PrewEl))
                                End If
                                Dispatcher.Invoke(Sub() SearchStat.Text = "Идет поиск... " & CStr(FindCount) & "...")
                            End If
                            FindCount = FindCount + 1
                        End If
                    Next
                    Dispatcher.Invoke(Sub() SearchStat.Text = "Идет поиск... " & CStr(FindCount) & "...")
                    Thread.Sleep(50)
                    ReadCount = ReadCount + CodesMess.Count
                    ' E.g. a block "10,11,12" makes the next request start from 12.
                    FindLast = CInt(CodesMess(CodesMess.Count - 1))
                End While

            End If
            CompleteSearching(FindCount)
        Catch ex As Exception
            ErrorSearching(ex.Message, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Finds materials tagged with all the given tags; the text is sent unchanged, with commas
    ''' separating the tags as the tooltip asks.
    ''' </summary>
    Private Sub StartSearchingTags_OneWay()
        Try
            Dim TextSearchData As String = ""
            TextSearchData = SavedTextSearch
            Dim razdel_now As Byte = _Razdel
            Dim podrazdel_now As Byte = _Podrazdel

            Dim FindCount As Integer = 0
            ' Starts above 1000 only to force the first pass; afterwards it holds the size of the
            ' last block.
            Dim FindHasNext As Integer = 1001

            If UserClient.ConnectStatus Then
                Dim FindFrom As Integer = 0
                ' Counts blocks requested, for the "N блок" progress text only.
                Dim Block_Updater As Integer = 0
                While FindHasNext > 1000
                    Block_Updater = Block_Updater + 1
                    If Not IsSearching Or Not razdel_now = _Razdel Or Not podrazdel_now = _Podrazdel Then
                        CancelSearching()
                        Exit Sub
                    End If
                    Dispatcher.Invoke(Sub() SearchStat.Text = "Идет поиск... " & CStr(Block_Updater) & " блок")
                    Dim FindMeta As New LoadUpdTCP
                    FindMeta.DataQuery.TryAdd("Раздел", razdel_now.ToString)
                    FindMeta.DataQuery.TryAdd("Подраздел", podrazdel_now.ToString)
                    FindMeta.DataQuery.TryAdd("Теги", TextSearchData)
                    FindMeta.DataQuery.TryAdd("От", FindFrom.ToString)
                    FindMeta.DataQuery.TryAdd("S", GlobalSortSelected)
                    If Not FindMeta.SendQuery("FindMetaTags") Then
                        ErrorSearching(FindMeta.ErrData, 0)
                        Exit Sub
                    End If
                    ' An empty code list ends paging before any split is done.
                    If String.IsNullOrEmpty(FindMeta.InDataHash("Коды")) Then Exit While
                    Dim CodesMess As String() = FindMeta.InDataHash("Коды").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each Element In CodesMess
                        If Not String.IsNullOrEmpty(Element) Then
                            FindData.Add(New MaterialLocalData With {.ID = CInt(Element), .Local = False, .Rid = razdel_now, .Pid = podrazdel_now})
                            Dispatcher.Invoke(Sub() GlobalMenuPanelEl.AddCountMenu("Результаты поиска", 1))
                            If GlobalRPM.Menu = "Результаты поиска" Then
                                Dim IsLast As Boolean
                                Dispatcher.Invoke(Sub() GlobalMainWindow.Razdel_StackTopPagesEl.AddItem(1))
                                Dispatcher.Invoke(Sub() IsLast = GlobalMainWindow.Razdel_StackTopPagesEl.isLastPage)
                                If IsLast Then
                                    Dim meta_local As New MaterialDirector With {.Razdel = razdel_now, .Podrazdel = podrazdel_now, .MaterialID = CInt(Element), .Dispatcher = Dispatcher}
                                    meta_local.GetMetaAndUpdate(False)
                                    SpinWait.SpinUntil(Function() Not meta_local.WorkStatus)
                                    If meta_local.Data Is Nothing OrElse meta_local.Data.Count = 0 Then
                                        ErrorSearching("Не удалось получить данные материала для отображения.", 0)
                                        Exit Sub
                                    End If
                                    If meta_local.CreatePreview() IsNot Nothing Then Dispatcher.Invoke(Sub() GlobalMainWindow.Razdel_MultiCenterContent.ChildrenMulti.Add(meta_local.PrewEl))
                                End If
                            End If
                            FindCount = FindCount + 1
                        End If
                    Next
                    Thread.Sleep(50)
                    ' Paging goes on only when the last block held more than 1000 codes; a block
                    ' of 1000 or fewer ends the loop.
                    FindHasNext = CodesMess.Count
                    ' The last code of this block becomes the "От" cursor for the next request.
                    FindFrom = CInt(CodesMess(CodesMess.Count - 1))
                End While
            End If
            CompleteSearching(FindCount)
        Catch ex As Exception
            ErrorSearching(ex.Message, 0)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Used from worker threads, so all control changes go through the dispatcher; TypeError 1
    ''' shows a "no data" state, and any other value shows an error with the reason in the tooltip.
    ''' </summary>
    Public Sub ErrorSearching(ErrorData As String, Optional TypeError As Byte = 0)
        ' Cleared first, so the user can start a new search as soon as the error appears.
        IsSearching = False
        If TypeError = 1 Then
            Dispatcher.Invoke(Sub()
                                  SearchStat.Text = "Нет данных!"
                                  SearchStat.ToolTip = ErrorData
                                  SearchStat.Foreground = New SolidColorBrush(Color.FromRgb(220, 180, 200))
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  SearchStat.Text = "Ошибка поиска!"
                                  SearchStat.ToolTip = "Причина - " & ErrorData
                                  SearchStat.Foreground = New SolidColorBrush(Color.FromRgb(220, 140, 140))
                              End Sub)
        End If
        ' Either way SearchBack becomes visible and takes focus, letting the user close the
        ' results overlay.
        Dispatcher.Invoke(Sub()
                              SearchBack.Visibility = Visibility.Visible
                              SearchBack.Focus()
                          End Sub)
        ' Every failure is also written to the program's console log with its reason.
        Console.WriteConsole("Ошибка 14: Поиск не выполнен. Причина - " & ErrorData, 1, 0)
    End Sub
    ''' <summary>
    ''' Called by the paged workers when a search is stopped or its section changed; it hides the
    ''' overlay with a slightly longer animation and hands focus back to the text box.
    ''' </summary>
    Public Sub CancelSearching()
        IsSearching = False
        Dispatcher.Invoke(Sub()
                              A_HideUI(SearchOnGrid, 0.5, Visibility.Collapsed, -1)
                              SearchStat.Text = "Отмена поиска"
                              SearchStat.Foreground = New SolidColorBrush(Color.FromRgb(220, 220, 140))
                              SearchData.Focus()
                          End Sub)
    End Sub
    ''' <summary>
    ''' The status wording depends on the place type: a material-code search says found or not
    ''' found, and the others show the count, e.g. "Найдено: 7".
    ''' </summary>
    Public Sub CompleteSearching(FindCountData As Integer)
        IsSearching = False
        Dispatcher.Invoke(Sub()
                              If SelectedPlace.Type = "MI" Then
                                  If FindCountData = 0 Then
                                      SearchStat.Text = "Материал не найден..."
                                  Else
                                      SearchStat.Text = "Материал найден!"
                                  End If
                              Else
                                  SearchStat.Text = "Найдено: " & CStr(FindCountData)
                              End If
                              ' Zero results keep the neutral grey; any hit turns the status
                              ' green.
                              If FindCountData = 0 Then SearchStat.Foreground = New SolidColorBrush(Color.FromRgb(220, 220, 220)) Else SearchStat.Foreground = New SolidColorBrush(Color.FromRgb(140, 220, 140))
                              SearchBack.Visibility = Visibility.Visible
                              SearchBack.Focus()
                          End Sub)
    End Sub

End Class
