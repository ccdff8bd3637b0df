' Shows and edits one link's details (name, size, format, extra info, screenshot count) read from
' the string dictionary in CommonClass.LinkData. CommonClass must be set before CompareEl, Init or
' GetData are called. CompareEl moves this control's parts into the host containers that
' CommonClass exposes. Init fills the fields and hides empty sections, SetEditor switches edit
' mode, and GetData writes the current values back under the same keys Init reads.
Imports System.Collections.Concurrent
Imports System.Windows

Public Class RPDop_LinkData
    Public Property CommonClass As LinkEl


    Sub New()
        InitializeComponent()
        'Подогнка размеров элементов под текущие
        NameLink.FontSize = getVSize(NameLink.FontSize)
        NameLink.MaxWidth = getVSize(NameLink.MaxWidth)
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        tb4.FontSize = getVSize(tb4.FontSize)

        ScrPanelTitle.FontSize = getVSize(ScrPanelTitle.FontSize)
    End Sub


    Sub CompareEl()
        ' TPanel is detached from General first because a WPF element can have only one parent,
        ' and adding it to TopPanel while still attached would throw.
        General.Children.Remove(TPanel)
        CommonClass.TopPanel.Children.Add(TPanel)
        CommonClass.ScrPanel = ScrPanel
        CommonClass.DescrPanel.Children.Add(Me)
    End Sub
    Sub Init(Optional isNew As Boolean = False)
        If isNew Then
            ' Each UI change goes through Dispatcher.Invoke, so Init can be called from a worker
            ' thread; each block runs synchronously on the UI thread.
            Me.Dispatcher.Invoke(Sub()
                                     NameLink.Text = "Имя ссылки изменится при добавлении"
                                 End Sub)

            Me.Dispatcher.Invoke(Sub()
                                     SizeTop.Init(0)
                                 End Sub)
            ' A new link skips reading LinkData, so section visibility stays as it was.
            Return
        End If
        Me.Dispatcher.Invoke(Sub()
                                 NameLink.Text = CommonClass.LinkData("Имя")
                                 ' CDbl throws if the stored size text is not numeric.
                                 SizeTop.Init(CDbl(CommonClass.LinkData("Размер")))
                                 Ext.Text = CommonClass.LinkData("Формат")
                                 DopInfo.Text = CommonClass.LinkData("Дополнительная информация")
                             End Sub)


        ' The count is compared as text, and only the title is collapsed, not ScrPanel itself.
        If CommonClass.LinkData("Количество скриншотов") = "0" Then
            Me.Dispatcher.Invoke(Sub()
                                     ScrPanelTitle.Visibility = Visibility.Collapsed
                                 End Sub)
        End If

        ' Only the exact text "0" hides the size, so "0.0" would keep it visible.
        If CommonClass.LinkData("Размер") = "0" Then
            Me.Dispatcher.Invoke(Sub()
                                     SizePanel.Visibility = Visibility.Collapsed
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     SizePanel.Visibility = Visibility.Visible
                                 End Sub)
        End If

        If String.IsNullOrEmpty(CommonClass.LinkData("Формат")) Then
            Me.Dispatcher.Invoke(Sub()
                                     ExtPanel.Visibility = Visibility.Collapsed
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     ExtPanel.Visibility = Visibility.Visible
                                 End Sub)
        End If

        If String.IsNullOrEmpty(CommonClass.LinkData("Дополнительная информация")) Then
            Me.Dispatcher.Invoke(Sub()
                                     DopInfoPanel.Visibility = Visibility.Collapsed
                                 End Sub)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     DopInfoPanel.Visibility = Visibility.Visible
                                 End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Passing False does not collapse anything, so sections shown in edit mode stay visible until
    ''' Init runs again.
    ''' </summary>
    Sub SetEditor(StatusEdit As Boolean)
        If StatusEdit Then
            SizePanel.Visibility = Visibility.Visible
            ExtPanel.Visibility = Visibility.Visible
            DopInfoPanel.Visibility = Visibility.Visible
            ScrPanelTitle.Visibility = Visibility.Visible
            ScrPanel.Visibility = Visibility.Visible
        End If

        SizeTop.Editor = StatusEdit
        Ext.Editor = StatusEdit
        DopInfo.Editor = StatusEdit
        ScrPanel.Editor = StatusEdit
    End Sub

    ''' <summary>
    ''' TryAdd never overwrites a key, so values already in Dict win. The name comes from
    ''' CommonClass.LinkPathData, not from NameLink.
    ''' </summary>
    Function GetData(Dict As ConcurrentDictionary(Of String, String)) As ConcurrentDictionary(Of String, String)
        Dict.TryAdd("Имя", CommonClass.LinkPathData.LName.Text)
        Dict.TryAdd("Размер", SizeTop.NewSize.ToString)
        Dict.TryAdd("Формат", Ext.Text)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Dict.TryAdd("Количество скриншотов", ScrPanel.Count.ToString)

        Return Dict
    End Function
End Class
