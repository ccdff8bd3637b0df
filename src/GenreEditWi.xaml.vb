' Lets the user pick one or more categories from a list loaded for a section and subsection, and
' optionally propose a new category to the server. Init stores the section, subsection and
' selection mode, sizes the window from its Owner, and queues Init_Thread on the thread pool; that
' thread loads and sorts the rows, then MenuShow builds one indented GenreEditEl per row, routing
' every UI access through Dispatcher.Invoke and wiring each element's OnSelect to OnSelectMenu.
' AddNowStatus turns the list into a single-choice parent picker for the add panel, and
' SendNewMenuBtn posts the proposal through LoadUpdTCP. ExitSelect_Click joins the selected names
' into returnGenres and closes the window.
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class GenreEditWi
    ''' <summary>
    ''' Section and subsection ids, passed to MenuDescr_Load and sent again with a new-menu
    ''' proposal.
    ''' </summary>
    Private RazdelToGenre As Byte
    Private PodrazdelToGenre As Byte
    ''' <summary>
    ''' Selection mode given to Init; each element gets it back whenever add mode ends.
    ''' </summary>
    Private SingleSelectStatus As Boolean
    ''' <summary>
    ''' True while the add panel is open; it forces single selection in OnSelectMenu and stops
    ''' Return/Escape from closing the window.
    ''' </summary>
    Private AddNowStatus As Boolean
    ''' <summary>
    ''' Selected names joined with ", " in panel order, or "" when nothing is selected; it is set
    ''' only by ExitSelect_Click.
    ''' </summary>
    Public returnGenres As String

    Public Sub New()
        InitializeComponent()
        TitleBlock.FontSize = ModFS.getVSize(14)
        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
        tb2.FontSize = ModFS.getVSize(tb2.FontSize)
        myScroll.MinWidth = ModFS.getVSize(300)
        ExitSelect.FontSize = ModFS.getVSize(16)
    End Sub

    ''' <summary>
    ''' Checked at the start of the add, cancel and send handlers so that a click is ignored while
    ''' one of them holds it; the send path releases it only after validation fails or the server
    ''' answers.
    ''' </summary>
    Private LockAnim As Boolean
    ''' <summary>
    ''' Owner must already be set, because MaxWidth and the list height are 80% and 60% of its
    ''' current size; for example, a 1000x700 owner gives MaxWidth 800 and a height of 420. The
    ''' names are split on commas here and trimmed later in Init_Thread.
    ''' </summary>
    Public Sub Init(SelectedGenres As String, Razdel As Byte, Podrazdel As Byte, Optional SingleSelect As Boolean = False)

        RazdelToGenre = Razdel
        PodrazdelToGenre = Podrazdel
        SingleSelectStatus = SingleSelect
        MaxWidth = Owner.ActualWidth / 100 * 80

        myScroll.Height = Owner.ActualHeight / 100 * 60

        ThreadPool.QueueUserWorkItem(AddressOf Init_Thread, SelectedGenres.Split(","c))
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, and sender is the string array from Init. Without a server
    ''' connection the window shows a message and closes itself.
    ''' </summary>
    Private Sub Init_Thread(sender As Object)
        Try
            If ModFS.UserClient.ConnectStatus = False Then
                Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Нет подключения к серверу для загрузки данных! Отображение невозможно.", "Редактор категорий", 2, 0, "", 0))
                Dispatcher.Invoke(Sub()
                                      Close()
                                  End Sub)
                Exit Sub
            End If

            Dim MenusData = ModFS.GlobalMenuPanelEl.MenuDescr_Load(RazdelToGenre, PodrazdelToGenre).ToArray
            ' An empty result leaves the window open with an empty list, so the user can still
            ' propose an entry through '+'.
            If MenusData.Count = 0 Then
                Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Не найдены данные для выбора! Предложите свой вариант, нажав на кнопку '+'", "Редактор категорий", 2, 0, "", 0))
                Exit Sub
            End If

            ' Sorting happens before MenuShow because its indentation logic depends on parents
            ' coming before their children.
            MenusData = ModFS.GlobalMenuPanelEl.MenuSortFunction(MenusData, Nothing, "")

            ' Trimming makes input such as "A, B" match the exact names "A" and "B".
            Dim SelectedGenres() As String = sender
            For i = 0 To SelectedGenres.Length - 1
                SelectedGenres(i) = SelectedGenres(i).Trim
            Next

            MenuShow(MenusData, SelectedGenres, SingleSelectStatus)

            ' The title is replaced only when loading succeeds; on an exception the error is
            ' logged and shown, and the window stays open.
            Dispatcher.Invoke(Sub() TitleBlock.Text = "Выберите тематику / жанр / категорию материала")
        Catch ex As Exception
            ModFS.Console.WriteConsole("Ошибка 97: Не удалось загрузить жанры в окно редактора. Причина - " & ex.Message, 1, 0)
            Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 97: Не удалось загрузить жанры в окно редактора.", "Ошибка FS Visio", 1, 0, "", 0))
        End Try
    End Sub

    ''' <summary>
    ''' Indents rows by nesting. Karetka is the left margin in pixels and KaretkaCount the depth,
    ''' capped at 3, so the margin never exceeds 45. LinkStr holds the name of the current parent.
    ''' Example: A (parent, no link) gets 0 and the margin becomes 15; B (parent, link A) gets 15
    ''' and the margin becomes 30; C (child, link B) gets 30; D (child, empty link) resets
    ''' everything to 0.
    ''' </summary>
    Private Sub MenuShow(MenusData() As ConcurrentDictionary(Of String, String), SelectedGenres() As String, TypeSelect As Boolean)
        Dim LinkStr As String = ""
        Dim Karetka = 0
        Dim KaretkaCount As Byte = 0

        For Each ItemData In MenusData
            Dim ItemMenu As GenreEditEl = Nothing
            Me.Dispatcher.Invoke(Sub() ItemMenu = New GenreEditEl)
            Me.Dispatcher.Invoke(Sub() ItemMenu.Init(ItemData))
            Me.Dispatcher.Invoke(Sub() ItemMenu.SingleSelectMenu = TypeSelect)
            ' Preselection is an exact, case-sensitive match against the trimmed names.
            If SelectedGenres.Contains(ItemData("Тематика")) Then Me.Dispatcher.Invoke(Sub() ItemMenu.IsSelect = True)

            If String.IsNullOrEmpty(LinkStr) Then
                ' The "Родитель" value must convert to Boolean; otherwise CBool throws, and
                ' Init_Thread catches the exception.
                If CBool(ItemData("Родитель")) = True Then
                    LinkStr = ItemData("Тематика")
                    Me.Dispatcher.Invoke(Sub() ItemMenu.Margin = New Thickness(Karetka, 0, 0, 0))
                    If KaretkaCount < 3 Then
                        Karetka += 15
                        KaretkaCount += 1
                    End If
                End If
            Else
                If CBool(ItemData("Родитель")) = True Then
                    If ItemData("Связь") = LinkStr Then
                        LinkStr = ItemData("Тематика")
                        Me.Dispatcher.Invoke(Sub() ItemMenu.Margin = New Thickness(Karetka, 0, 0, 0))

                        If KaretkaCount < 3 Then
                            Karetka += 15
                            KaretkaCount += 1
                        End If
                    Else
                        LinkStr = ItemData("Тематика")

                        If KaretkaCount > 0 Then
                            Me.Dispatcher.Invoke(Sub() ItemMenu.Margin = New Thickness(Karetka - 15, 0, 0, 0))
                        End If
                    End If
                Else
                    If Not String.IsNullOrEmpty(ItemData("Связь")) Then
                        ' A child whose link differs from LinkStr steps back one level before it
                        ' is placed, and its link becomes the new LinkStr.
                        If ItemData("Связь") <> LinkStr Then
                            LinkStr = ItemData("Связь")

                            If KaretkaCount > 0 Then
                                Karetka -= 15
                                KaretkaCount -= 1
                            End If

                            Me.Dispatcher.Invoke(Sub() ItemMenu.Margin = New Thickness(Karetka, 0, 0, 0))
                        Else
                            Me.Dispatcher.Invoke(Sub() ItemMenu.Margin = New Thickness(Karetka, 0, 0, 0))
                        End If
                    Else
                        LinkStr = ""
                        Karetka = 0
                        KaretkaCount = 0
                        Me.Dispatcher.Invoke(Sub() ItemMenu.Margin = New Thickness(Karetka, 0, 0, 0))
                    End If
                End If
            End If

            AddHandler ItemMenu.OnSelect, AddressOf OnSelectMenu
            Me.Dispatcher.Invoke(Sub() myMenuPanel.Children.Add(ItemMenu))
        Next
    End Sub

    ''' <summary>
    ''' In single or add mode, only the sender stays selected, and in add mode it is shown as the
    ''' chosen parent. In multi mode the sender toggles, selecting a child also selects its
    ''' ancestors, and deselecting a parent clears its descendants.
    ''' </summary>
    Private Sub OnSelectMenu(sender As GenreEditEl)
        If SingleSelectStatus = True Or AddNowStatus = True Then 'Если выбор одиночный

            For Each Child As GenreEditEl In myMenuPanel.Children
                If Child Is sender Then
                    Child.IsSelect = True
                    If AddNowStatus = True Then 'Если в режиме добавления меню
                        SelectedParentTb.Text = "Выбранный родитель: " & Child.NameMenu
                        SelectedParentTb.Foreground = New SolidColorBrush(Color.FromRgb(187, 255, 155))
                        ClearParentButton.Visibility = Visibility.Visible
                    End If
                Else
                    If Child.IsSelect = True Then
                        Child.IsSelect = False
                    End If
                End If
            Next
        Else
            sender.IsSelect = Not sender.IsSelect

            If String.IsNullOrEmpty(sender.Link) = False AndAlso sender.IsSelect = True Then
                Dim Link = sender.Link
                ' Ancestors are found by walking the Link chain backwards through the panel.
                ' Example: for A(0), B→A(1) and C→B(2), selecting C finds B at index 1 and then A
                ' at index 0, so all three end up selected. An ancestor placed after its child
                ' would be missed.
                For i = myMenuPanel.Children.Count - 1 To 0 Step -1
                    Dim ItemChild As GenreEditEl = myMenuPanel.Children(i)
                    If ItemChild.NameMenu = Link Then
                        Link = ItemChild.Link
                        ItemChild.IsSelect = True
                    End If
                Next
            End If

            ' Descendants are collected in one forward pass, which relies on children following
            ' their parent. Deselecting A clears B because B links to A, then clears C because B
            ' is now in the set.
            If sender.IsParent = True AndAlso sender.IsSelect = False Then
                Dim LinkFunList As New HashSet(Of String)
                LinkFunList.Add(sender.NameMenu)
                For i = 0 To myMenuPanel.Children.Count - 1
                    Dim ItemChild As GenreEditEl = myMenuPanel.Children(i)
                    If LinkFunList.Contains(ItemChild.Link) Then
                        LinkFunList.Add(ItemChild.NameMenu)
                        ItemChild.IsSelect = False
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every name is prefixed with ", ", and the first two characters are removed at the end; for
    ''' example, selecting A and C gives ", A, C", which becomes "A, C".
    ''' </summary>
    Private Sub ExitSelect_Click(sender As Object, e As RoutedEventArgs) Handles ExitSelect.Click
        returnGenres = ""
        For Each Child As GenreEditEl In myMenuPanel.Children
            If Child.IsSelect = True Then
                returnGenres += ", " & Child.NameMenu
            End If
        Next
        If String.IsNullOrEmpty(returnGenres) = False Then returnGenres = returnGenres.Remove(0, 2)
        Close()
    End Sub

    ''' <summary>
    ''' Shared by both clear buttons. In add mode, clearing also drops the chosen parent, so the
    ''' label and the clear-parent button go back to the no-parent state.
    ''' </summary>
    Private Sub ClearSelectButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSelectButton.Click, ClearParentButton.Click
        For Each Child As GenreEditEl In myMenuPanel.Children
            If Child.IsSelect = True Then Child.IsSelect = False
        Next
        If AddNowStatus = True Then
            SelectedParentTb.Text = "Меню без вложения"
            SelectedParentTb.Foreground = New SolidColorBrush(Color.FromRgb(190, 190, 190))
            ClearParentButton.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Enters add mode. The selection is cleared and every element switches to single select, so
    ''' that at most one element can be picked as the parent. The placeholder and the error text are
    ''' reset, and the exit and right panels are swapped for the add panel.
    ''' </summary>
    Private Sub AddMenuButton_Click(sender As Object, e As RoutedEventArgs) Handles AddMenuButton.Click
        If LockAnim = True Then Exit Sub
        LockAnim = True
        AddNowStatus = True

        For Each Child As GenreEditEl In myMenuPanel.Children
            If Child.IsSelect = True Then Child.IsSelect = False
            Child.SingleSelectMenu = True
        Next
        NewName.Text = "---"
        ErrorTb.Visibility = Visibility.Collapsed
        ClearParentButton.Visibility = Visibility.Collapsed
        SelectedParentTb.Text = "Меню без вложения"
        SelectedParentTb.Foreground = New SolidColorBrush(Color.FromRgb(190, 190, 190))
        ModFS.A_HideWithCompressYUI(ExitSelectScaler, 0.4, -1)
        ModFS.A_HideWithCompressYUI(RightPanelScaler, 0.4, -1)
        ModFS.A_ShowWithCompressYUI(AddPanelScaler, 0.4, -1)
        CenterGS.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(CenterGS.Color, Color.FromRgb(59, 78, 106), TimeSpan.FromSeconds(0.4)))

        LockAnim = False
    End Sub

    ''' <summary>
    ''' Leaves add mode the same way the send path does on success: the parent choice is cleared,
    ''' each element gets SingleSelectStatus back, and the panels and gradient colour return to
    ''' normal.
    ''' </summary>
    Private Sub AddMenuCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles AddMenuCancelButton.Click
        If LockAnim = True Then Exit Sub
        LockAnim = True
        AddNowStatus = False

        For Each Child As GenreEditEl In myMenuPanel.Children
            If Child.IsSelect = True Then Child.IsSelect = False
            Child.SingleSelectMenu = SingleSelectStatus
        Next

        ModFS.A_ShowWithCompressYUI(ExitSelectScaler, 0.4, -1)
        ModFS.A_ShowWithCompressYUI(RightPanelScaler, 0.4, -1)
        ModFS.A_HideWithCompressYUI(AddPanelScaler, 0.4, -1)
        CenterGS.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(CenterGS.Color, Color.FromRgb(59, 106, 74), TimeSpan.FromSeconds(0.4)))

        LockAnim = False
    End Sub

    ''' <summary>
    ''' "---" serves as the empty-name placeholder, which SendNewMenuBtn rejects as a missing name.
    ''' </summary>
    Private Sub NewName_GotFocus(sender As Object, e As RoutedEventArgs) Handles NewName.GotFocus
        If NewName.Text = "---" Then NewName.Text = ""
    End Sub

    Private Sub NewName_LostFocus(sender As Object, e As RoutedEventArgs) Handles NewName.LostFocus
        If String.IsNullOrWhiteSpace(NewName.Text) = True Then NewName.Text = "---"
    End Sub

    ''' <summary>
    ''' The name is checked against the placeholder, against every existing name without regard to
    ''' case, and against ModFS.RegexMenuString. The last selected element in panel order becomes
    ''' the parent, or "" when none is selected. Any failure shows its message in ErrorTb and
    ''' releases LockAnim.
    ''' </summary>
    Private Sub SendNewMenuBtn_Click(sender As Object, e As RoutedEventArgs) Handles SendNewMenuBtn.Click
        If LockAnim = True Then Exit Sub
        LockAnim = True
        Dim CheckSelectParent As String = ""
        Try

            If NewName.Text = "---" Then Throw New Exception("Не указано имя нового меню")

            For Each Child As GenreEditEl In myMenuPanel.Children
                If Child.NameMenu.ToLower = NewName.Text.ToLower Then Throw New Exception("Такое меню уже существует")
                If Child.IsSelect = True Then CheckSelectParent = Child.NameMenu
            Next

            Dim regex As New Regex(ModFS.RegexMenuString)
            Dim match As Match = regex.Match(NewName.Text)
            If match.Success = False Then Throw New Exception("Неверно указано название. Не чередуйте языки и не используйте в названии символы.")
        Catch ex As Exception
            ErrorTb.Text = ex.Message
            ErrorTb.Visibility = Visibility.Visible
            LockAnim = False
            Exit Sub
        End Try

        ' The text is copied on the UI thread because the worker below only uses this captured
        ' value.
        Dim NewMenu = NewName.Text

        ' Sends the section, subsection, name and parent as a "SetNewMenu" query. A send failure
        ' is reported through the global message, and a refusal under "Отказ" is shown in ErrorTb
        ' with the add panel still open. On success the window leaves add mode and shows the
        ' confirmation instead of the right panel; the new entry is not added to the list.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Dim TCPModule As New LoadUpdTCP

                                         TCPModule.DataQuery.TryAdd("Раздел", RazdelToGenre.ToString)
                                         TCPModule.DataQuery.TryAdd("Подраздел", PodrazdelToGenre.ToString)
                                         TCPModule.DataQuery.TryAdd("Жанр", NewMenu)
                                         TCPModule.DataQuery.TryAdd("Связь", CheckSelectParent)

                                         If TCPModule.SendQuery("SetNewMenu") = False Then
                                             Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 17: Предложение не принято. Причина - " & TCPModule.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
                                             LockAnim = False
                                         Else
                                             If TCPModule.InDataHash.ContainsKey("Отказ") Then
                                                 Dispatcher.Invoke(Sub()
                                                                       ErrorTb.Text = TCPModule.InDataHash.Item("Отказ")
                                                                       ErrorTb.Visibility = Visibility.Visible
                                                                   End Sub)
                                                 LockAnim = False
                                             Else
                                                 Dispatcher.Invoke(Sub()
                                                                       AddNowStatus = False
                                                                       For Each Child As GenreEditEl In myMenuPanel.Children
                                                                           If Child.IsSelect = True Then Child.IsSelect = False
                                                                           Child.SingleSelectMenu = SingleSelectStatus
                                                                       Next
                                                                       ModFS.A_ShowWithCompressYUI(ExitSelectScaler, 0.4, -1)
                                                                       ModFS.A_ShowWithCompressYUI(AddCompleteScaler, 0.4, -1)
                                                                       ModFS.A_HideWithCompressYUI(AddPanelScaler, 0.4, -1)
                                                                       CenterGS.BeginAnimation(GradientStop.ColorProperty, New ColorAnimation(CenterGS.Color, Color.FromRgb(59, 106, 74), TimeSpan.FromSeconds(0.4)))
                                                                   End Sub)
                                                 LockAnim = False
                                                 ' After six seconds the confirmation is swapped
                                                 ' back, but only if it is still fully shown, so an
                                                 ' earlier click on AddCompleteText is not repeated.
                                                 Thread.Sleep(6000)
                                                 Dispatcher.Invoke(Sub()
                                                                       If AddCompleteScaler.ScaleY = 1 Then
                                                                           ModFS.A_HideWithCompressYUI(AddCompleteScaler, 0.4, -1)
                                                                           ModFS.A_ShowWithCompressYUI(RightPanelScaler, 0.4, -1)
                                                                       End If
                                                                   End Sub)
                                             End If
                                         End If

                                     End Sub)
    End Sub

    ''' <summary>
    ''' Dismisses the confirmation early. It uses the same ScaleY check as the delayed worker, so
    ''' the swap runs only once.
    ''' </summary>
    Private Sub AddCompleteText_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles AddCompleteText.MouseLeftButtonDown
        If AddCompleteScaler.ScaleY = 1 Then
            ModFS.A_HideWithCompressYUI(AddCompleteScaler, 0.4, -1)
            ModFS.A_ShowWithCompressYUI(RightPanelScaler, 0.4, -1)
        End If
    End Sub

    ''' <summary>
    ''' Outside add mode, both Return and Escape commit the current selection through
    ''' ExitSelect_Click; inside add mode both keys are ignored.
    ''' </summary>
    Private Sub GenreEditWi_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Return Or e.Key = Key.Escape Then
            If AddNowStatus = False Then
                ExitSelect_Click(Nothing, Nothing)
            End If
        End If
    End Sub
End Class
