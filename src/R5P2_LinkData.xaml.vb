' Shows and edits one link's version details (version, size, version features, extra info and
' screenshots) stored in the LinkData dictionary of the LinkEl held in CommonClass. Init fills the
' controls from that dictionary and hides empty sections. SetEditor switches the child controls
' between viewing and editing. GetData writes the current values back under the same keys.
' CompareEl and Init without isNew both need CommonClass to be set first.
Imports System.Collections.Concurrent

Class R5P2_LinkData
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
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Font sizes from the XAML are rescaled through getVSize, so this must run after
        ' InitializeComponent has created tb1, tb2 and ScrPanelTitle.
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        Osob.AutoMarking = ModFS.Parameters("in_automarks").Value
        ScrPanelTitle.FontSize = getVSize(ScrPanelTitle.FontSize)

    End Sub

    Public Sub CompareEl()
        ' A WPF element can have only one parent, so TPanel must leave General before it is added
        ' to the top panel of CommonClass; otherwise Add throws.
        General.Children.Remove(TPanel)
        CommonClass.TopPanel.Children.Add(TPanel)
        CommonClass.ScrPanel = ScrPanel
        CommonClass.DescrPanel.Children.Add(Me)
    End Sub

    Public Sub Init(Optional isNew As Boolean = False)
        If isNew Then
            ' Dispatcher.Invoke runs each block synchronously on the UI thread, so Init can be
            ' called from a worker thread.
            Me.Dispatcher.Invoke(Sub()
                                     SizeTop.Init(0)
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     VersionData.Text = CommonClass.LinkData("Версия")
                                     SizeTop.Init(CommonClass.LinkData("Размер"))
                                     Osob.Text = CommonClass.LinkData("Особенности версии")
                                     DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                                 End Sub)
            ' The title is hidden only when the stored count is exactly the string "0". Init never
            ' makes it visible again; only SetEditor(True) does.
            If CommonClass.LinkData("Количество скриншотов") = "0" Then Me.Dispatcher.Invoke(Sub() ScrPanelTitle.Visibility = Visibility.Collapsed)

            If String.IsNullOrEmpty(CommonClass.LinkData("Особенности версии")) Then
                Me.Dispatcher.Invoke(Sub() OsobPanel.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() OsobPanel.Visibility = Visibility.Visible)
            End If

            If String.IsNullOrEmpty(CommonClass.LinkData("Дополнительная информация")) Then
                Me.Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Visible)
            End If
        End If

    End Sub

    Public Sub SetEditor(StatusEdit As Boolean)
        ' Edit mode shows every section so that empty ones can be filled in. Switching edit mode
        ' off does not collapse them again.
        If StatusEdit Then
            OsobPanel.Visibility = Visibility.Visible
            DopInfoPanel.Visibility = Visibility.Visible
            ScrPanelTitle.Visibility = Visibility.Visible
            ScrPanel.Visibility = Visibility.Visible
        End If
        VersionData.Editor = StatusEdit
        SizeTop.Editor = StatusEdit
        Osob.Editor = StatusEdit
        DopInfo.Editor = StatusEdit
        ScrPanel.Editor = StatusEdit


    End Sub

    ''' <summary>
    ''' TryAdd leaves any existing key unchanged. The same dictionary that was passed in is
    ''' returned.
    ''' </summary>
    Public Function GetData(Dict As ConcurrentDictionary(Of String, String)) As ConcurrentDictionary(Of String, String)
        Dict.TryAdd("Версия", VersionData.Text)
        Dict.TryAdd("Размер", SizeTop.NewSize.ToString)
        Dict.TryAdd("Количество скриншотов", ScrPanel.Count.ToString)
        Dict.TryAdd("Особенности версии", Osob.Text)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Return Dict
    End Function

End Class
