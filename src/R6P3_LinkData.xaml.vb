' A WPF control for one link of a richer type. It adds a development-environment field and a files
' field to the name, size, screenshot count and extra text, all read from CommonClass.LinkData.
' CompareEl grafts TPanel and ScrPanel onto the shared LinkEl, so it needs CommonClass to be set
' first. Init fills the fields on the UI thread and collapses each optional section whose value is
' null or empty. SetEditor reveals every section for editing, and GetData returns the edited
' values under the same keys Init reads.
Imports System.Collections.Concurrent
Imports System.Windows
Public Class R6P3_LinkData
    Public Property CommonClass As LinkEl
    Public Sub New()
        InitializeComponent()
        NameLink.FontSize = getVSize(NameLink.FontSize)
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
    End Sub
    ''' <summary>
    ''' Removing TPanel before adding it elsewhere is required because a WPF element can have only
    ''' one parent at a time.
    ''' </summary>
    Public Sub CompareEl()
        General.Children.Remove(TPanel)
        CommonClass.TopPanel.Children.Add(TPanel)
        CommonClass.ScrPanel = ScrPanel
        CommonClass.DescrPanel.Children.Add(Me)
    End Sub
    Public Sub Init(Optional isNew As Boolean = False)
        If isNew Then
            ' For a new link, only the size is reset to 0. The other fields keep whatever they
            ' already contain.
            Me.Dispatcher.Invoke(Sub()
                                     SizeTop.Init(0)
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     NameLink.Text = CommonClass.LinkData("Имя")
                                     SizeTop.Init(CommonClass.LinkData("Размер"))
                                     Native.Text = CommonClass.LinkData("Среда разработки")
                                     ExtensData.Init(CommonClass.LinkData("Файлы"))
                                     DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                                 End Sub)
            ' The screenshot title is hidden only when the count is exactly "0". An empty count
            ' leaves it visible.
            If CommonClass.LinkData("Количество скриншотов") = "0" Then Me.Dispatcher.Invoke(Sub() ScrPanelTitle.Visibility = Visibility.Collapsed)
            ' Each optional panel is set both ways. Calling Init again after the data changes
            ' therefore shows a section that was hidden before.
            If String.IsNullOrEmpty(CommonClass.LinkData("Среда разработки")) Then
                Me.Dispatcher.Invoke(Sub() NativePanel.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() NativePanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Файлы")) Then
                Me.Dispatcher.Invoke(Sub() ExtensDataPanel.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() ExtensDataPanel.Visibility = Visibility.Visible)
            End If
            If String.IsNullOrEmpty(CommonClass.LinkData("Дополнительная информация")) Then
                Me.Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() DopInfoPanel.Visibility = Visibility.Visible)
            End If
        End If
    End Sub
    Public Sub SetEditor(StatusEdit As Boolean)
        ' Every optional section is made visible so that empty fields can be filled in. Passing
        ' False does not hide them again until the next Init.
        If StatusEdit Then
            NativePanel.Visibility = Visibility.Visible
            ExtensDataPanel.Visibility = Visibility.Visible
            DopInfoPanel.Visibility = Visibility.Visible
            ScrPanelTitle.Visibility = Visibility.Visible
            ScrPanel.Visibility = Visibility.Visible
        End If
        SizeTop.Editor = StatusEdit
        DopInfo.Editor = StatusEdit
        Native.Editor = StatusEdit
        ExtensData.Editor = StatusEdit
        ScrPanel.Editor = StatusEdit
    End Sub
    Public Function GetData(Dict As ConcurrentDictionary(Of String, String)) As ConcurrentDictionary(Of String, String)
        ' Dict is filled in place and returned. TryAdd never overwrites, so keys that the caller
        ' has already set keep their values.
        Dict.TryAdd("Имя", CommonClass.LinkPathData.LName.Text)
        Dict.TryAdd("Размер", SizeTop.NewSize.ToString)
        Dict.TryAdd("Файлы", ExtensData.Text)
        Dict.TryAdd("Среда разработки", Native.Text)
        Dict.TryAdd("Количество скриншотов", ScrPanel.Count.ToString)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Return Dict
    End Function
End Class
