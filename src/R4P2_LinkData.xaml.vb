''' <summary>
''' Shows and edits one fixed set of named text values for a link entry, kept in
''' CommonClass.LinkData under the same string keys throughout. The constructor scales four
''' controls' font sizes through getVSize. CompareEl moves TPanel into CommonClass.TopPanel, hands
''' ScrPanel over, and places this control in CommonClass.DescrPanel. Init fills the fields from
''' LinkData or resets them, then collapses rows whose value is empty or "0". SetEditor switches
''' every field in or out of edit mode, and GetData writes the current values back under the keys
''' Init reads, so CommonClass must be assigned before CompareEl or Init(False) run.
''' </summary>
Public Class R4P2_LinkData
    ''' <summary>
    ''' The field and the property share this one storage, so writes through either are seen by
    ''' CompareEl, Init and the rest.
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
    ''' <summary>
    ''' InitializeComponent must come first because it creates tb1, tb2, Duration and Resolution.
    ''' Each of those controls' font size is then replaced by what getVSize returns for it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.tb1.FontSize = getVSize(Me.tb1.FontSize)
        Me.tb2.FontSize = getVSize(Me.tb2.FontSize)
        Me.Duration.FontSize = getVSize(Me.Duration.FontSize)
        Me.Resolution.FontSize = getVSize(Me.Resolution.FontSize)
    End Sub
    ''' <summary>
    ''' In WPF an element can have only one parent, so TPanel must be removed from General before it
    ''' can be added to TopPanel. Adding it while still parented would throw
    ''' InvalidOperationException.
    ''' </summary>
    Public Sub CompareEl()
        General.Children.Remove(TPanel)
        CommonClass.TopPanel.Children.Add(TPanel)
        CommonClass.ScrPanel = ScrPanel
        CommonClass.DescrPanel.Children.Add(Me)
    End Sub
    ''' <summary>
    ''' Every control access is wrapped in a synchronous Dispatcher.Invoke, so this can run off the
    ''' UI thread. Each update finishes before the next LinkData check, and those checks themselves
    ''' run on the calling thread.
    ''' </summary>
    Public Sub Init(Optional IsNew As Boolean = False)
        If IsNew Then

            ' A new entry gets zero size, zero duration and empty resolution. Row visibility is
            ' left as it was.
            Dispatcher.Invoke(Sub()
                                  SizeTop.Init(0)
                                  Me.Duration.Init(0, 0)
                                  Me.Resolution.Init("")
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Me.OzvuchkaTop.Text = CommonClass.LinkData("Перевод")
                                  Me.QualityTop.Text = CommonClass.LinkData("Качество")
                                  ' Size and duration are stored as text and must convert. CDbl or
                                  ' CInt on empty or non-numeric text throws InvalidCastException,
                                  ' stopping the rest of Init.
                                  SizeTop.Init(CDbl(CommonClass.LinkData("Размер")))
                                  Duration.Init(CInt(CommonClass.LinkData("Продолжительность")), 0)
                                  Me.Resolution.Init(CommonClass.LinkData("Разрешение"))
                                  Me.Ext.Text = CommonClass.LinkData("Формат")
                                  Me.VideoCodec.Text = CommonClass.LinkData("Видео кодек")
                                  Me.AudioCodec.Text = CommonClass.LinkData("Аудио кодек")
                                  Me.Ozvucheno.Text = CommonClass.LinkData("Озвучено")
                                  Me.InfoVideo.Text = CommonClass.LinkData("Видео")
                                  Me.InfoAudio.Text = CommonClass.LinkData("Аудио")
                                  Me.SubT.Text = CommonClass.LinkData("Субтитры")
                                  Me.DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                              End Sub)
            ' This row is only ever collapsed here, never shown again. Once hidden it stays hidden
            ' until SetEditor(True) makes it visible.
            If CommonClass.LinkData("Количество скриншотов") = "0" Then
                Dispatcher.Invoke(Sub()
                                      ScrPanelTitle.Visibility = Visibility.Collapsed
                                  End Sub)
            End If
            ' The test is a plain string match. "0" hides the duration row, but "00" or "" leave
            ' it visible, and "125" shows it.
            If CommonClass.LinkData("Продолжительность") = "0" Then
                Dispatcher.Invoke(Sub()
                                      DurationPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      DurationPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            ' Each remaining row follows one rule: a null or empty value collapses it, and
            ' anything else shows it. A value of only spaces counts as non-empty and shows the
            ' row.
            If String.IsNullOrEmpty(CommonClass.LinkData("Разрешение")) Then
                Dispatcher.Invoke(Sub()
                                      ResolutionPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      ResolutionPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Формат")) Then
                Dispatcher.Invoke(Sub()
                                      ExtPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      ExtPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Видео кодек")) Then
                Dispatcher.Invoke(Sub()
                                      VideoCodecPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      VideoCodecPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Аудио кодек")) Then
                Dispatcher.Invoke(Sub()
                                      AudioCodecPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      AudioCodecPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Озвучено")) Then
                Dispatcher.Invoke(Sub()
                                      OzvuchenoPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      OzvuchenoPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Видео")) Then
                Dispatcher.Invoke(Sub()
                                      InfoVideoPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      InfoVideoPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Аудио")) Then
                Dispatcher.Invoke(Sub()
                                      InfoAudioPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      InfoAudioPanel.Visibility = Visibility.Visible
                                  End Sub)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Субтитры")) Then
                Dispatcher.Invoke(Sub()
                                      SubTPanel.Visibility = Visibility.Collapsed
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      SubTPanel.Visibility = Visibility.Visible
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
    ''' This touches controls directly with no Dispatcher, so it must be called on the UI thread.
    ''' Passing True reveals every row, including both screenshot parts, so empty fields can be
    ''' filled in. Passing False hides nothing; rows keep their current visibility until Init runs
    ''' again.
    ''' </summary>
    Public Sub SetEditor(StatusEdit As Boolean)
        If StatusEdit Then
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
        ' The Editor flag is passed on in both modes, so leaving edit mode also clears it on every
        ' field and on ScrPanel.
        Me.OzvuchkaTop.Editor = StatusEdit
        Me.QualityTop.Editor = StatusEdit
        Me.SizeTop.Editor = StatusEdit
        Me.Duration.Editor = StatusEdit
        Me.Resolution.Editor = StatusEdit
        Me.Ext.Editor = StatusEdit
        Me.VideoCodec.Editor = StatusEdit
        Me.AudioCodec.Editor = StatusEdit
        Me.Ozvucheno.Editor = StatusEdit
        Me.InfoVideo.Editor = StatusEdit
        Me.InfoAudio.Editor = StatusEdit
        Me.SubT.Editor = StatusEdit
        Me.DopInfo.Editor = StatusEdit
        Me.ScrPanel.Editor = StatusEdit
    End Sub
    ''' <summary>
    ''' TryAdd never overwrites, so any key already in Dict keeps its earlier value. The same
    ''' dictionary instance is returned. Every key here matches one that Init reads.
    ''' </summary>
    Public Function GetData(ByVal Dict As Concurrent.ConcurrentDictionary(Of String, String)) As Concurrent.ConcurrentDictionary(Of String, String)
        Dict.TryAdd("Перевод", Me.OzvuchkaTop.Text)
        Dict.TryAdd("Качество", Me.QualityTop.Text)
        ' Size and duration are stored with ToString, and Init later reads them back with CDbl and
        ' CInt. For example, a duration of 125 is saved as "125" and later shows the duration row.
        Dict.TryAdd("Размер", Me.SizeTop.NewSize.ToString)
        Dict.TryAdd("Продолжительность", Me.Duration.TimeData.ToString)
        Dict.TryAdd("Разрешение", Me.Resolution.TextData)
        Dict.TryAdd("Формат", Me.Ext.Text)
        Dict.TryAdd("Видео кодек", Me.VideoCodec.Text)
        Dict.TryAdd("Аудио кодек", Me.AudioCodec.Text)
        Dict.TryAdd("Субтитры", Me.SubT.Text)
        Dict.TryAdd("Озвучено", Me.Ozvucheno.Text)
        Dict.TryAdd("Видео", Me.InfoVideo.Text)
        Dict.TryAdd("Аудио", Me.InfoAudio.Text)
        ' The screenshot count is stored as text. A count of 0 becomes "0", which is exactly what
        ' Init checks before hiding ScrPanelTitle.
        Dict.TryAdd("Количество скриншотов", Me.ScrPanel.Count.ToString)
        Dict.TryAdd("Дополнительная информация", Me.DopInfo.Text)
        Return Dict
    End Function
End Class
