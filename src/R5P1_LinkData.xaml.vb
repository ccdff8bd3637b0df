' Shows and edits a download entry's release details (version, size, systems, requirements,
' features, install notes, extra info and screenshots), backed by the LinkData dictionary of a
' LinkEl. The constructor scales fonts and sets auto-marking. Init fills the fields from the
' dictionary and hides sections with no text. SetEditor switches every field in or out of edit
' mode, and GetData writes the values back under the same keys. CompareEl moves parts of this
' control into the LinkEl's panels, so CommonClass must be set before CompareEl or Init is called.
Imports System.Windows.Controls

Partial Public Class R5P1_LinkData
    Inherits UserControl
    Public _CommonClass As LinkEl

    Public Property CommonClass As LinkEl
        Get
            Return _CommonClass
        End Get
        Set(ByVal value As LinkEl)
            _CommonClass = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
        tb2.FontSize = ModFS.getVSize(tb2.FontSize)
        ' Auto-marking is on for any nonzero "in_automarks" value, and that item must exist in
        ' ModFS.Parameters.
        Me.Osob.AutoMarking = ModFS.Parameters.Item("in_automarks").Value <> 0
        Me.SysDescr.AutoMarking = ModFS.Parameters.Item("in_automarks").Value <> 0
        ScrPanelTitle.FontSize = ModFS.getVSize(ScrPanelTitle.FontSize)
    End Sub

    Public Sub CompareEl()
        ' TPanel is removed from General first because a WPF element can have only one parent, and
        ' adding it to TopPanel while it is still in General throws.
        Me.General.Children.Remove(TPanel)
        CommonClass.TopPanel.Children.Add(TPanel)
        CommonClass.ScrPanel = ScrPanel
        CommonClass.DescrPanel.Children.Add(Me)
    End Sub

    Public Sub Init(Optional ByVal isNew As Boolean = False)
        If isNew Then
            ' For a new entry no LinkData key is read; only the size control is reset to zero and
            ' the other fields keep their defaults.
            Me.Dispatcher.Invoke(Sub()
                                     Me.SizeTop.Init(0.0)
                                 End Sub)
            Exit Sub
        End If
        ' UI updates go through Dispatcher.Invoke so Init can be called off the UI thread, while
        ' the dictionary reads in the If tests below run on the caller's thread. The "Размер"
        ' value must convert with CDbl or Init throws.
        Me.Dispatcher.Invoke(Sub()
                                 Me.VersionProg.Text = CommonClass.LinkData("Версия")
                                 Me.SizeTop.Init(CDbl(CommonClass.LinkData("Размер")))
                                 Me.Systems.Text = CommonClass.LinkData("Система")
                                 Me.SysDescr.Text = CommonClass.LinkData("Системные требования")
                                 Me.Osob.Text = CommonClass.LinkData("Особенности версии")
                                 Me.InstallInfo.Text = CommonClass.LinkData("Установка")
                                 Me.DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                             End Sub)
        ' Only the exact string "0" hides the screenshot title; the screenshot panel itself is
        ' left as it is.
        If CommonClass.LinkData("Количество скриншотов") = "0" Then
            Me.Dispatcher.Invoke(Sub()
                                     Me.ScrPanelTitle.Visibility = Windows.Visibility.Collapsed
                                 End Sub)
        End If
        'Если  нет описания текста, тогда убираем
        If String.IsNullOrEmpty(CommonClass.LinkData("Системные требования")) Then
            Me.Dispatcher.Invoke(Sub()
                                     Me.SysPanel.Visibility = Windows.Visibility.Collapsed
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     Me.SysPanel.Visibility = Windows.Visibility.Visible
                                 End Sub)
        End If
        'Если  нет описания текста, тогда убираем
        If String.IsNullOrEmpty(CommonClass.LinkData("Особенности версии")) Then
            Me.Dispatcher.Invoke(Sub()
                                     Me.OsobPanel.Visibility = Windows.Visibility.Collapsed
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     Me.OsobPanel.Visibility = Windows.Visibility.Visible
                                 End Sub)
        End If
        ' Each section is set both ways on every call, so running Init again after an edit makes
        ' visibility match the current data.
        If String.IsNullOrEmpty(CommonClass.LinkData("Установка")) Then
            Me.Dispatcher.Invoke(Sub()
                                     Me.InstallPanel.Visibility = Windows.Visibility.Collapsed
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     Me.InstallPanel.Visibility = Windows.Visibility.Visible
                                 End Sub)
        End If
        If String.IsNullOrEmpty(CommonClass.LinkData("Дополнительная информация")) Then
            Me.Dispatcher.Invoke(Sub()
                                     Me.DopInfoPanel.Visibility = Windows.Visibility.Collapsed
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     Me.DopInfoPanel.Visibility = Windows.Visibility.Visible
                                 End Sub)
        End If
    End Sub

    Public Sub SetEditor(ByVal StatusEdit As Boolean)
        ' Editing shows every section so empty ones can be filled in, but turning editing off does
        ' not hide them again until Init runs.
        If StatusEdit Then
            Me.OsobPanel.Visibility = Windows.Visibility.Visible
            Me.SysPanel.Visibility = Windows.Visibility.Visible
            Me.InstallPanel.Visibility = Windows.Visibility.Visible
            Me.DopInfoPanel.Visibility = Windows.Visibility.Visible
            Me.ScrPanelTitle.Visibility = Windows.Visibility.Visible
            Me.ScrPanel.Visibility = Windows.Visibility.Visible
        End If
        Me.VersionProg.Editor = StatusEdit
        Me.SizeTop.Editor = StatusEdit
        Me.Systems.Editor = StatusEdit
        Me.SysDescr.Editor = StatusEdit
        Me.Osob.Editor = StatusEdit
        Me.InstallInfo.Editor = StatusEdit
        Me.DopInfo.Editor = StatusEdit
        Me.ScrPanel.Editor = StatusEdit
    End Sub

    ''' <summary>
    ''' TryAdd skips keys that are already present, so those keep their old values; pass an empty
    ''' dictionary to get the current fields. The same instance is returned. The size comes from
    ''' NewSize, and the screenshot count is what Init later compares with "0".
    ''' </summary>
    Public Function GetData(ByVal Dict As System.Collections.Concurrent.ConcurrentDictionary(Of String, String)) As System.Collections.Concurrent.ConcurrentDictionary(Of String, String)
        Dict.TryAdd("Версия", Me.VersionProg.Text)
        Dict.TryAdd("Размер", Me.SizeTop.NewSize.ToString)
        Dict.TryAdd("Система", Me.Systems.Text)
        Dict.TryAdd("Количество скриншотов", Me.ScrPanel.Count.ToString)
        Dict.TryAdd("Системные требования", Me.SysDescr.Text)
        Dict.TryAdd("Особенности версии", Me.Osob.Text)
        Dict.TryAdd("Установка", Me.InstallInfo.Text)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Return Dict
    End Function

End Class
