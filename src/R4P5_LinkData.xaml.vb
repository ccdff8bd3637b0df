''' <summary>
''' Shows and edits the name, size and extra-information fields of one link entry inside a LinkEl,
''' following the same CompareEl, Init, SetEditor and GetData sequence. GetData takes the name from
''' CommonClass.LinkPathData rather than NameLink, and it also records the screenshot count from
''' ScrPanel.
''' </summary>
Public Class R4P5_LinkData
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
        NameLink.FontSize = getVSize(NameLink.FontSize)
        tb1.FontSize = getVSize(tb1.FontSize)
    End Sub

    Public Sub CompareEl()
        ' CommonClass must be set beforehand, and TPanel leaves General before joining the
        ' LinkEl's top panel.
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
                                     ' NameLink is filled here but never written back, because
                                     ' GetData reads the name elsewhere.
                                     NameLink.Text = CommonClass.LinkData("Имя")
                                     SizeTop.Init(CDbl(CommonClass.LinkData("Размер")))
                                     DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                                 End Sub)
            ' After a count of "0", the title stays collapsed until SetEditor(True) runs.
            If CommonClass.LinkData("Количество скриншотов") = "0" Then
                Me.Dispatcher.Invoke(Sub() ScrPanelTitle.Visibility = Visibility.Collapsed)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Дополнительная информация")) Then
                Me.Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Visible)
            End If
        End If
    End Sub

    Public Sub SetEditor(StatusEdit As Boolean)
        ' The name is absent from the editable set, so NameLink never becomes editable here.
        If StatusEdit Then
            DopInfoPanel.Visibility = Visibility.Visible
            ScrPanelTitle.Visibility = Visibility.Visible
            ScrPanel.Visibility = Visibility.Visible
        End If
        SizeTop.Editor = StatusEdit
        DopInfo.Editor = StatusEdit
        ScrPanel.Editor = StatusEdit
    End Sub

    Public Function GetData(Dict As Concurrent.ConcurrentDictionary(Of String, String)) As Concurrent.ConcurrentDictionary(Of String, String)
        Dict.TryAdd("Имя", CommonClass.LinkPathData.LName.Text)
        Dict.TryAdd("Размер", SizeTop.NewSize.ToString)
        ' The count is taken from ScrPanel when saving, so it reflects the panel's current
        ' contents rather than the value Init read.
        Dict.TryAdd("Количество скриншотов", ScrPanel.Count.ToString)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Return Dict
    End Function

End Class
