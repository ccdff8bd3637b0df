' Shows and edits one link's media details (translation, quality, size, duration, resolution,
' format, codecs, audio/video info, subtitles, extra notes, screenshots) and syncs them with the
' string dictionary held by the LinkEl in CommonClass. CommonClass must be set before CompareEl or
' Init is called, since both dereference it. CompareEl moves the top panel into the host, exposes
' the screenshot panel, and adds this control to the host's description panel. Init then fills the
' fields and hides empty sections, SetEditor switches edit mode, and GetData writes the values
' back under the same keys that Init reads.
Imports System.Collections.Concurrent
Imports System.Windows

Public Class R4P1_LinkData
    Public _CommonClass As LinkEl

    ''' <summary>
    ''' Plain pass-through to the public _CommonClass field; setting it raises no change
    ''' notification and does not refresh the displayed fields.
    ''' </summary>
    Public Property CommonClass As LinkEl
        Get
            Return _CommonClass
        End Get
        Set(value As LinkEl)
            _CommonClass = value
        End Set
    End Property

    ''' <summary>
    ''' The font sizes of the two text blocks and of the duration and resolution editors are read,
    ''' passed through getVSize, and assigned back after the XAML is loaded.
    ''' </summary>
    Sub New()
        InitializeComponent()

        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)

        Duration.FontSize = getVSize(Duration.FontSize)
        Resolution.FontSize = getVSize(Resolution.FontSize)
    End Sub

    ''' <summary>
    ''' TPanel must be removed from General before it is added to the host's TopPanel, because a WPF
    ''' element may have only one parent and adding it while still attached throws
    ''' InvalidOperationException.
    ''' </summary>
    Public Sub CompareEl()
        'Дополнительно, шаблон требует переноса некоторых элементов в главное окон, поэтому перемещаем
        General.Children.Remove(TPanel)
        CommonClass.TopPanel.Children.Add(TPanel)

        'Чтобы получить доступ при заполнении скриншотов и звуков
        CommonClass.ScrPanel = ScrPanel

        'Добавляем сам элемент
        CommonClass.DescrPanel.Children.Add(Me)
    End Sub

    ''' <summary>
    ''' With isNew, only size, duration and resolution are reset to zero or empty, and the text
    ''' fields and panel visibility are left untouched. Otherwise every field is loaded from
    ''' CommonClass.LinkData. Each UI change goes through Dispatcher.Invoke, which runs
    ''' synchronously on the UI thread, so this may be called from a background thread.
    ''' </summary>
    Public Sub Init(Optional isNew As Boolean = False)
        If (isNew) Then
            Dispatcher.Invoke(Sub()
                                  SizeTop.Init(0)
                                  Duration.Init(0, 0)
                                  Resolution.Init("")
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  OzvuchkaTop.Text = CommonClass.LinkData("Перевод")
                                  QualityTop.Text = CommonClass.LinkData("Качество")
                                  ' CDbl and CInt throw if the stored size or duration text is not
                                  ' numeric in the current culture.
                                  SizeTop.Init(CDbl(CommonClass.LinkData("Размер")))
                                  Duration.Init(CInt(CommonClass.LinkData("Продолжительность")), 0)
                                  Resolution.Init(CommonClass.LinkData("Разрешение"))
                                  Ext.Text = CommonClass.LinkData("Формат")
                                  VideoCodec.Text = CommonClass.LinkData("Видео кодек")
                                  AudioCodec.Text = CommonClass.LinkData("Аудио кодек")
                                  Ozvucheno.Text = CommonClass.LinkData("Озвучено")
                                  InfoVideo.Text = CommonClass.LinkData("Видео")
                                  InfoAudio.Text = CommonClass.LinkData("Аудио")
                                  SubT.Text = CommonClass.LinkData("Субтитры")
                                  DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                              End Sub)
            'Отключаем в шаблоне
            If (CommonClass.LinkData("Количество скриншотов") = "0") Then
                Dispatcher.Invoke(Sub()
                                      ScrPanelTitle.Visibility = Visibility.Collapsed
                                  End Sub)
            End If
            ' Duration is hidden only for the literal "0". For example, "0" collapses the panel,
            ' "125" shows it, and an empty string also shows it.
            If (CommonClass.LinkData("Продолжительность") = "0") Then
                Dispatcher.Invoke(Sub()
                                      DurationPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      DurationPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            ' Each of the following blocks applies the same rule: a null or empty value collapses
            ' its panel and any other value makes it visible, so a value that changes between Init
            ' calls toggles the panel back.
            If (String.IsNullOrEmpty(CommonClass.LinkData("Разрешение"))) Then
                Dispatcher.Invoke(Sub()
                                      ResolutionPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      ResolutionPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If (String.IsNullOrEmpty(CommonClass.LinkData("Формат"))) Then
                Dispatcher.Invoke(Sub()
                                      ExtPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      ExtPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If (String.IsNullOrEmpty(CommonClass.LinkData("Видео кодек"))) Then
                Dispatcher.Invoke(Sub()
                                      VideoCodecPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      VideoCodecPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If (String.IsNullOrEmpty(CommonClass.LinkData("Аудио кодек"))) Then
                Dispatcher.Invoke(Sub()
                                      AudioCodecPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      AudioCodecPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If (String.IsNullOrEmpty(CommonClass.LinkData("Озвучено"))) Then
                Dispatcher.Invoke(Sub()
                                      OzvuchenoPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      OzvuchenoPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If (String.IsNullOrEmpty(CommonClass.LinkData("Видео"))) Then
                Dispatcher.Invoke(Sub()
                                      InfoVideoPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      InfoVideoPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If (String.IsNullOrEmpty(CommonClass.LinkData("Аудио"))) Then
                Dispatcher.Invoke(Sub()
                                      InfoAudioPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      InfoAudioPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If (String.IsNullOrEmpty(CommonClass.LinkData("Субтитры"))) Then
                Dispatcher.Invoke(Sub()
                                      SubTPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      SubTPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If (String.IsNullOrEmpty(CommonClass.LinkData("Дополнительная информация"))) Then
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
    ''' True forces every section visible, including the ones Init collapsed, so empty fields can be
    ''' filled in. False changes no visibility, so panels stay as they were shown while editing
    ''' until Init runs again. The Editor flags are set in both cases.
    ''' </summary>
    Public Sub SetEditor(StatusEdit As Boolean)
        If (StatusEdit) Then
            DurationPanel.Visibility = Visibility.Visible
            ResolutionPanel.Visibility = Visibility.Visible
            ExtPanel.Visibility = Visibility.Visible
            VideoCodecPanel.Visibility = Visibility.Visible
            AudioCodecPanel.Visibility = Visibility.Visible
            OzvuchenoPanel.Visibility = Visibility.Visible
            InfoVideoPanel.Visibility = Visibility.Visible
            InfoAudioPanel.Visibility = Visibility.Visible
            SubTPanel.Visibility = Visibility.Visible
            DopInfoPanel.Visibility = Visibility.Visible
            ScrPanel.Visibility = Visibility.Visible
            ScrPanelTitle.Visibility = Visibility.Visible
        End If

        OzvuchkaTop.Editor = StatusEdit
        QualityTop.Editor = StatusEdit

        SizeTop.Editor = StatusEdit
        Duration.Editor = StatusEdit
        Resolution.Editor = StatusEdit

        Ext.Editor = StatusEdit
        VideoCodec.Editor = StatusEdit
        AudioCodec.Editor = StatusEdit
        Ozvucheno.Editor = StatusEdit
        InfoVideo.Editor = StatusEdit
        InfoAudio.Editor = StatusEdit
        SubT.Editor = StatusEdit
        DopInfo.Editor = StatusEdit

        ScrPanel.Editor = StatusEdit
    End Sub

    ''' <summary>
    ''' TryAdd leaves existing keys untouched, so if the caller's dictionary already holds a key,
    ''' its old value wins over the control's current value. The keys match those read in Init,
    ''' which allows a round trip, and the same dictionary instance is returned.
    ''' </summary>
    Public Function GetData(Dict As ConcurrentDictionary(Of String, String)) As ConcurrentDictionary(Of String, String)
        Dict.TryAdd("Перевод", OzvuchkaTop.Text)
        Dict.TryAdd("Качество", QualityTop.Text)
        Dict.TryAdd("Размер", SizeTop.NewSize.ToString)
        Dict.TryAdd("Продолжительность", Duration.TimeData.ToString)
        Dict.TryAdd("Разрешение", Resolution.TextData)
        Dict.TryAdd("Формат", Ext.Text)
        Dict.TryAdd("Видео кодек", VideoCodec.Text)
        Dict.TryAdd("Аудио кодек", AudioCodec.Text)
        Dict.TryAdd("Субтитры", SubT.Text)
        Dict.TryAdd("Озвучено", Ozvucheno.Text)
        Dict.TryAdd("Видео", InfoVideo.Text)
        Dict.TryAdd("Аудио", InfoAudio.Text)
        ' The screenshot count is derived from the panel rather than from a text field. Init hides
        ' the screenshot title when this value comes back as "0".
        Dict.TryAdd("Количество скриншотов", ScrPanel.Count.ToString)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Return Dict
    End Function
End Class
