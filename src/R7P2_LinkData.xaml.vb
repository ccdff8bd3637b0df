''' <summary>
''' A WPF code-behind control that shows and edits one link's disc details (disc code, interface and
''' voice languages, size, region, localizer, extra info, screenshot count), all held as strings in
''' CommonClass.LinkData. The constructor scales fonts and fills quick-choice lists. CompareEl then
''' places its parts into the owning LinkEl. Init copies values from LinkData into the controls and
''' hides empty sections, and SetEditor switches the controls into or out of edit mode. GetData
''' writes the edited values back into a caller's dictionary, and CommonClass must be assigned
''' before CompareEl, a non-new Init or unchecking SoundLangOff.
''' </summary>
Public Class R7P2_LinkData
    ''' <summary>
    ''' Public backing field of CommonClass; reading or writing either one reaches the same LinkEl.
    ''' </summary>
    Public _CommonClass As LinkEl

    Public Property CommonClass As LinkEl
        Get
            Return _CommonClass
        End Get
        Set(value As LinkEl)
            _CommonClass = value
        End Set
    End Property

    Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Each font size is passed through getVSize after InitializeComponent, because the sizes
        ' from the XAML exist only once it has run.
        tb1.FontSize = getVSize(tb1.FontSize)
        tb3.FontSize = getVSize(tb3.FontSize)
        tb4.FontSize = getVSize(tb4.FontSize)
        SoundLangOff.FontSize = getVSize(SoundLangOff.FontSize)
        ' A stored "in_automarks" value of 0 turns automatic marking off, and any other value
        ' turns it on.
        DopInfo.AutoMarking = If(Parameters("in_automarks").Value = 0, False, True)
        ' The quick choices only offer values; the text of each field stays free for other input.
        Region.SetFastChoices({"PAL", "NTSC", "NTSC-J"})
        TextLang.SetFastChoices({"Русский", "Английский", "Русский, Английский"})
        SoundLang.SetFastChoices({"Русский", "Английский", "Русский, Английский"})
        ScrPanelTitle.FontSize = getVSize(ScrPanelTitle.FontSize)
    End Sub

    ''' <summary>
    ''' TPanel must leave General first, because a WPF element has one logical parent and adding it
    ''' elsewhere while still attached throws; ScrPanel is handed over by reference so the LinkEl
    ''' works on the same screenshot panel.
    ''' </summary>
    Public Sub CompareEl()
        General.Children.Remove(TPanel)
        CommonClass.TopPanel.Children.Add(TPanel)
        CommonClass.ScrPanel = ScrPanel
        CommonClass.DescrPanel.Children.Add(Me)
    End Sub

    ''' <summary>
    ''' The Dispatcher.Invoke calls run synchronously on the UI thread, so Init may be called from a
    ''' worker thread, while the LinkData reads in the If conditions run on the calling thread; with
    ''' isNew only the size is reset to 0 and no text is loaded.
    ''' </summary>
    Public Sub Init(Optional isNew As Boolean = False)
        If isNew Then
            Dispatcher.Invoke(Sub() SizeTop.Init(0))
        Else
            Dispatcher.Invoke(Sub()
                                  TopName.Text = CommonClass.LinkData("Заголовок")
                                  SizeTop.Init(CommonClass.LinkData("Размер"))
                                  TypeIzdat.Text = CommonClass.LinkData("Тип издания")
                                  CodeCD.Text = CommonClass.LinkData("Издательский код")
                                  Localizator.Text = CommonClass.LinkData("Локализатор")
                                  CodeCD.Text = CommonClass.LinkData("Код диска")
                                  Region.Text = CommonClass.LinkData("Регион")
                                  TextLang.Text = CommonClass.LinkData("Интерфейс")
                                  SoundLang.Text = CommonClass.LinkData("Озвучка")
                                  DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                                  ' The "no voice needed" box is hidden when viewing;
                                  ' SetEditor(True) shows it again.
                                  SoundLangOff.Visibility = Visibility.Collapsed
                              End Sub)
            ' The count is compared as text, so "0" hides the screenshot title while a value such
            ' as "3" shows it.
            If CommonClass.LinkData("Количество скриншотов") = "0" Then
                Dispatcher.Invoke(Sub()
                                      ScrPanelTitle.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      ScrPanelTitle.Visibility = Visibility.Visible
                                  End Sub)
            End If

            ' A Nothing or empty value collapses its section so a viewer sees only filled fields;
            ' SetEditor(True) makes every section visible again.
            If String.IsNullOrEmpty(CommonClass.LinkData("Код диска")) Then
                Dispatcher.Invoke(Sub()
                                      CodeCDPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      CodeCDPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If

            If String.IsNullOrEmpty(CommonClass.LinkData("Интерфейс")) Then
                Dispatcher.Invoke(Sub()
                                      TextLangPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      TextLangPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If

            If String.IsNullOrEmpty(CommonClass.LinkData("Озвучка")) Then
                Dispatcher.Invoke(Sub()
                                      SoundLangPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      SoundLangPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If

            If String.IsNullOrEmpty(CommonClass.LinkData("Интерфейс")) Then
                Dispatcher.Invoke(Sub()
                                      TextLangPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      TextLangPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If

            If String.IsNullOrEmpty(CommonClass.LinkData("Озвучка")) Then
                Dispatcher.Invoke(Sub()
                                      SoundLangPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      SoundLangPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If

            If String.IsNullOrEmpty(CommonClass.LinkData("Регион")) Then
                Dispatcher.Invoke(Sub()
                                      RegionPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      RegionPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If

            If String.IsNullOrEmpty(CommonClass.LinkData("Локализатор")) Then
                Dispatcher.Invoke(Sub()
                                      LocalizatorPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      LocalizatorPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If

            If String.IsNullOrEmpty(CommonClass.LinkData("Дополнительная информация")) Then
                Dispatcher.Invoke(Sub()
                                      DopInfoPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      DopInfoPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If

        End If
    End Sub

    ''' <summary>
    ''' With True, every section is shown so empty fields can be filled in; with False, visibility
    ''' is left as it is, so a later Init is what collapses the empty sections again.
    ''' </summary>
    Public Sub SetEditor(StatusEdit As Boolean)
        If StatusEdit Then
            CodeCDPanel.Visibility = Visibility.Visible
            TextLangPanel.Visibility = Visibility.Visible
            SoundLangPanel.Visibility = Visibility.Visible
            SoundLangOff.Visibility = Visibility.Visible
            RegionPanel.Visibility = Visibility.Visible
            LocalizatorPanel.Visibility = Visibility.Visible
            DopInfoPanel.Visibility = Visibility.Visible
            ScrPanelTitle.Visibility = Visibility.Visible
            ScrPanel.Visibility = Visibility.Visible
        End If

        ' The Editor flag then goes to each editable control whatever the value, unlike the
        ' visibility changes above.
        CodeCD.Editor = StatusEdit
        TextLang.Editor = StatusEdit
        SoundLang.Editor = StatusEdit
        SizeTop.Editor = StatusEdit
        Region.Editor = StatusEdit
        Localizator.Editor = StatusEdit
        DopInfo.Editor = StatusEdit
        ScrPanel.Editor = StatusEdit
    End Sub

    ''' <summary>
    ''' TryAdd never overwrites, so a key already in Dict keeps its value: if Dict holds
    ''' "Регион"="PAL" and Region.Text is "NTSC", "PAL" is returned; the same instance is filled and
    ''' returned.
    ''' </summary>
    Public Function GetData(Dict As Concurrent.ConcurrentDictionary(Of String, String)) As Concurrent.ConcurrentDictionary(Of String, String)
        Dict.TryAdd("Код диска", CodeCD.Text)
        Dict.TryAdd("Интерфейс", TextLang.Text)
        Dict.TryAdd("Озвучка", SoundLang.Text)
        ' Size is stored as text of SizeTop.NewSize; Init later hands the "Размер" value back to
        ' SizeTop.Init.
        Dict.TryAdd("Размер", SizeTop.NewSize.ToString)
        ' The screenshot count is saved as text, and it is the value Init compares with "0" to
        ' decide the title's visibility.
        Dict.TryAdd("Количество скриншотов", ScrPanel.Count.ToString)
        Dict.TryAdd("Регион", Region.Text)
        Dict.TryAdd("Локализатор", Localizator.Text)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Return Dict
    End Function

    ''' <summary>
    ''' Checking puts the fixed text "Не требуется" into the voice field and locks it, so GetData
    ''' stores that text under "Озвучка".
    ''' </summary>
    Private Sub LangSoundOff_Checked(sender As Object, e As RoutedEventArgs) Handles SoundLangOff.Checked
        SoundLang.Text = "Не требуется"
        SoundLang.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Needs CommonClass to be set. The earlier value is restored from "Озвучка" when present,
    ''' otherwise from the control's default text.
    ''' </summary>
    Private Sub LangSoundOff_Unchecked(sender As Object, e As RoutedEventArgs) Handles SoundLangOff.Unchecked
        If CommonClass.LinkData.ContainsKey("Озвучка") Then
            SoundLang.Text = CommonClass.LinkData("Озвучка")
        Else
            SoundLang.Text = SoundLang.DefaultText
        End If
        ' The field is unlocked only after its text is restored, so the user edits the restored
        ' value.
        SoundLang.IsEnabled = True
    End Sub

End Class
