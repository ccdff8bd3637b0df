''' <summary>
''' Shows and edits the codec, size, rip type and extra-information fields of one link entry held by
''' a LinkEl. Once CommonClass is set, CompareEl moves the top panel and this control into the
''' LinkEl's containers and hands over the screenshot panel. Init then fills the fields from
''' CommonClass.LinkData, or only zeroes the size for a new entry. SetEditor switches between
''' viewing and editing, and GetData writes the fields back under the same keys Init reads.
''' </summary>
Public Class R1P2_LinkData
    Public _CommonClass As LinkEl

    Public Property CommonClass As LinkEl
        Get
            Return _CommonClass
        End Get
        Set(value As LinkEl)
            _CommonClass = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        tb1.FontSize = getVSize(tb1.FontSize)
        ScrPanelTitle.FontSize = getVSize(ScrPanelTitle.FontSize)
        Codec.SetFastChoices({"FLAC (Lossless)", "APE (Lossless)"})
        TypeRep.SetFastChoices({"tracks", "image + .cue"})
    End Sub

    Public Sub CompareEl()
        ' TPanel is detached from General first because a WPF element can have only one logical
        ' parent, and adding it while still attached would throw; CommonClass must already be set.
        General.Children.Remove(TPanel)
        CommonClass.TopPanel.Children.Add(TPanel)
        CommonClass.ScrPanel = ScrPanel
        CommonClass.DescrPanel.Children.Add(Me)
    End Sub

    Public Sub Init(Optional isNew As Boolean = False)
        If isNew Then
            Me.Dispatcher.Invoke(Sub()
                                     SizeTop.Init(0)
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     Codec.Text = CommonClass.LinkData("Кодек")
                                     ' CDbl throws if the stored size is not numeric; a stored
                                     ' value of "700" gives 700.0.
                                     SizeTop.Init(CDbl(CommonClass.LinkData("Размер")))
                                     TypeRep.Text = CommonClass.LinkData("Тип рипа")
                                     DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                                 End Sub)
            ' Only the title is hidden, never the screenshot panel itself, and nothing in Init
            ' shows it again; only SetEditor(True) restores it.
            If CommonClass.LinkData("Количество скриншотов") = "0" Then
                Me.Dispatcher.Invoke(Sub() ScrPanelTitle.Visibility = Visibility.Collapsed)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Тип рипа")) Then
                Me.Dispatcher.Invoke(Sub() TypeRepPanel.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() TypeRepPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Дополнительная информация")) Then
                Me.Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Visible)
            End If
        End If
    End Sub

    Public Sub SetEditor(StatusEdit As Boolean)
        ' Editing forces every optional panel visible so empty fields can be filled, while False
        ' leaves the visibility that Init chose.
        If StatusEdit Then
            TypeRepPanel.Visibility = Visibility.Visible
            DopInfoPanel.Visibility = Visibility.Visible
            ScrPanelTitle.Visibility = Visibility.Visible
            ScrPanel.Visibility = Visibility.Visible
        End If
        Codec.Editor = StatusEdit
        SizeTop.Editor = StatusEdit
        TypeRep.Editor = StatusEdit
        DopInfo.Editor = StatusEdit
        ScrPanel.Editor = StatusEdit
    End Sub

    Public Function GetData(Dict As Concurrent.ConcurrentDictionary(Of String, String)) As Concurrent.ConcurrentDictionary(Of String, String)
        ' TryAdd keeps any value already stored under a key, so entries already in Dict win over
        ' these fields; the same dictionary is returned.
        Dict.TryAdd("Кодек", Codec.Text)
        Dict.TryAdd("Размер", SizeTop.NewSize.ToString)
        Dict.TryAdd("Тип рипа", TypeRep.Text)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Return Dict
    End Function
End Class
