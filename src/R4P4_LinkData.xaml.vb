''' <summary>
''' Displays and edits a link's name, size, screenshot count and additional information, read from
''' and written back to a shared LinkEl assigned to CommonClass. CompareEl moves the top panel and
''' the control itself into the LinkEl's panels. Init fills the fields from LinkData, resetting only
''' the size for a new link, and SetEditor toggles the child editors. GetData collects the values
''' under the keys Init reads. CommonClass must be set before CompareEl, GetData, or Init on an
''' existing link.
''' </summary>
Public Class R4P4_LinkData
    Public Property CommonClass As LinkEl

    Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Добавьте все инструкции инициализации после вызова InitializeComponent().
        NameLink.FontSize = getVSize(NameLink.FontSize)
        tb1.FontSize = getVSize(tb1.FontSize)
    End Sub

    Public Sub CompareEl()
        ' A WPF element can have only one logical parent, so TPanel must leave General before it
        ' is added to TopPanel; otherwise Add throws.
        Me.General.Children.Remove(Me.TPanel)
        CommonClass.TopPanel.Children.Add(Me.TPanel)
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
                                     NameLink.Text = CommonClass.LinkData("Имя")
                                     SizeTop.Init(CommonClass.LinkData("Размер"))
                                     DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                                 End Sub)
            ' Only the exact string "0" hides the screenshot title; any other count leaves the
            ' title's visibility as it was.
            If CommonClass.LinkData("Количество скриншотов") = "0" Then Me.Dispatcher.Invoke(Sub()
                                                                                                 ScrPanelTitle.Visibility = Visibility.Collapsed
                                                                                             End Sub)
            If String.IsNullOrEmpty(CommonClass.LinkData("Дополнительная информация")) Then
                Me.Dispatcher.Invoke(Sub()
                                         DopInfoPanel.Visibility = Visibility.Collapsed
                                     End Sub)
            Else
                Me.Dispatcher.Invoke(Sub()
                                         DopInfoPanel.Visibility = Visibility.Visible
                                     End Sub)
            End If
        End If
    End Sub
    Public Sub SetEditor(StatusEdit As Boolean)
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
        ' TryAdd never overwrites, so keys already in Dict keep their old values; the name is read
        ' from LinkPathData, not from NameLink.
        Dict.TryAdd("Имя", CommonClass.LinkPathData.LName.Text)
        Dict.TryAdd("Размер", SizeTop.NewSize.ToString)
        Dict.TryAdd("Количество скриншотов", ScrPanel.Count.ToString)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Return Dict
    End Function

End Class
