' Shows and edits the values of one link record inside a host LinkEl: edition type, size, version,
' repack author, repack features, DLC, install notes, extra info and screenshots. The host must be
' assigned to CommonClass before CompareEl, which moves this control's top panel and the control
' itself into the host's panels. It must also be assigned before Init, which copies the host's
' LinkData into the fields and hides every optional panel whose value is empty. SetEditor switches
' all child fields between viewing and editing. GetData writes the edited values back under the
' same keys Init reads.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class R7P1_LinkData
    Inherits UserControl

    ''' <summary>
    ''' Backing store for CommonClass; it is public, so setting it directly or through the property
    ''' has the same effect.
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

    Public Sub New()
        ' Этот вызов является обязательным.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        ' A stored in_automarks value of 0 turns automatic marking off for the three text fields;
        ' any other value turns it on.
        Dim st As Boolean = If(Parameters.Item("in_automarks").Value = 0, False, True)
        DLCInfo.AutoMarking = st
        InstallInfo.AutoMarking = st
        DopInfo.AutoMarking = st
        ' The first choice, lowercased, is the value Init compares against to colour the edition
        ' type red.
        TypeIzdat.SetFastChoices({"Лицензия", "Repack", "Пиратка", "Ранний доступ"})
        ScrPanelTitle.FontSize = getVSize(ScrPanelTitle.FontSize)
    End Sub
    Public Sub CompareEl()
        ' TPanel is removed first because a WPF element can have only one parent. A second call
        ' finds it already in TopPanel, and the Add then throws.
        General.Children.Remove(TPanel)
        CommonClass.TopPanel.Children.Add(TPanel)
        CommonClass.ScrPanel = ScrPanel
        CommonClass.DescrPanel.Children.Add(Me)
    End Sub

    ''' <summary>
    ''' Инициализируем данные
    ''' </summary>
    Public Sub Init(Optional isNew As Boolean = False)
        ' A new record only resets the size selector to 0; the other fields and panel visibility
        ' keep their designed state.
        If isNew = True Then

            Me.Dispatcher.Invoke(Sub()
                                     SizeTop.Init(0)
                                 End Sub)

        Else
            ' UI changes go through Dispatcher.Invoke, which runs them synchronously on the
            ' control's thread, so Init may be called from a worker thread. The LinkData lookups
            ' in the If conditions still run on the caller's thread.
            Me.Dispatcher.Invoke(Sub()
                                     TypeIzdat.Text = CommonClass.LinkData.Item("Тип издания")
                                     ' CDbl parses with the current culture, so "1.5" and "1,5"
                                     ' depend on regional settings; an empty or non-numeric size
                                     ' throws.
                                     SizeTop.Init(CDbl(CommonClass.LinkData.Item("Размер")))
                                     VersionGame.Text = CommonClass.LinkData.Item("Версия")
                                     RepackFrom.Text = CommonClass.LinkData.Item("Репак от")
                                     ' Stored HTML becomes a FlowDocument here; GetData converts
                                     ' it back with CreateHTMLFromFlow.
                                     RepackInfo.Document = El_EditDescrBox.CreateFlowFromHTML(CommonClass.LinkData.Item("Особенности репака"))
                                     DLCInfo.Text = CommonClass.LinkData.Item("DLC")
                                     InstallInfo.Text = CommonClass.LinkData.Item("Установка")
                                     DopInfo.Text = CommonClass.LinkData.Item("Дополнительная информация")
                                 End Sub)

            ' Only the exact string "0" hides the title. Init never shows it again; only
            ' SetEditor(True) does.
            If CommonClass.LinkData.Item("Количество скриншотов") = "0" Then
                Me.Dispatcher.Invoke(Sub()
                                         ScrPanelTitle.Visibility = Visibility.Collapsed
                                     End Sub)
            End If
            'VersionPanel
            If String.IsNullOrEmpty(CommonClass.LinkData.Item("Версия")) Then
                Me.Dispatcher.Invoke(Sub()
                                         VersionPanel.Visibility = Visibility.Collapsed
                                     End Sub)
            Else
                Me.Dispatcher.Invoke(Sub()
                                         VersionPanel.Visibility = Visibility.Visible
                                     End Sub)
            End If
            'TypeIzdat
            If CommonClass.LinkData.Item("Тип издания").ToLower = "лицензия" Then
                Me.Dispatcher.Invoke(Sub()
                                         TypeIzdat.tData.Foreground = Brushes.Red
                                     End Sub)
            Else
                Me.Dispatcher.Invoke(Sub()
                                         TypeIzdat.tData.Foreground = Brushes.WhiteSmoke
                                     End Sub)
            End If
            'RepackFromPanel
            If String.IsNullOrEmpty(CommonClass.LinkData.Item("Репак от")) Then
                Me.Dispatcher.Invoke(Sub()
                                         RepackFromPanel.Visibility = Visibility.Collapsed
                                     End Sub)
            Else
                Me.Dispatcher.Invoke(Sub()
                                         RepackFromPanel.Visibility = Visibility.Visible
                                     End Sub)
            End If
            'RepackPanel
            If String.IsNullOrEmpty(CommonClass.LinkData.Item("Особенности репака")) Then
                Me.Dispatcher.Invoke(Sub()
                                         RepackPanel.Visibility = Visibility.Collapsed
                                     End Sub)
            Else
                Me.Dispatcher.Invoke(Sub()
                                         RepackPanel.Visibility = Visibility.Visible
                                     End Sub)
            End If
            'DLCPanel
            If String.IsNullOrEmpty(CommonClass.LinkData.Item("DLC")) Then
                Me.Dispatcher.Invoke(Sub()
                                         DLCPanel.Visibility = Visibility.Collapsed
                                     End Sub)
            Else
                Me.Dispatcher.Invoke(Sub()
                                         DLCPanel.Visibility = Visibility.Visible
                                     End Sub)
            End If

            'InstallPanel
            If String.IsNullOrEmpty(CommonClass.LinkData.Item("Установка")) Then
                Me.Dispatcher.Invoke(Sub()
                                         InstallPanel.Visibility = Visibility.Collapsed
                                     End Sub)
            Else
                Me.Dispatcher.Invoke(Sub()
                                         InstallPanel.Visibility = Visibility.Visible
                                     End Sub)
            End If
            'DopInfoPanel
            If String.IsNullOrEmpty(CommonClass.LinkData.Item("Дополнительная информация")) Then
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

    ''' <summary>
    ''' True forces every panel visible so empty fields can be filled in. False only clears the
    ''' Editor flags, so panels stay visible until Init runs again.
    ''' </summary>
    Public Sub SetEditor(StatusEdit As Boolean)
        If StatusEdit Then
            VersionPanel.Visibility = Visibility.Visible
            RepackFromPanel.Visibility = Visibility.Visible
            RepackPanel.Visibility = Visibility.Visible
            DLCPanel.Visibility = Visibility.Visible
            InstallPanel.Visibility = Visibility.Visible
            DopInfoPanel.Visibility = Visibility.Visible
            ScrPanelTitle.Visibility = Visibility.Visible
            ScrPanel.Visibility = Visibility.Visible
        End If

        VersionGame.Editor = StatusEdit
        TypeIzdat.Editor = StatusEdit
        RepackFrom.Editor = StatusEdit
        DLCInfo.Editor = StatusEdit
        SizeTop.Editor = StatusEdit
        InstallInfo.Editor = StatusEdit
        DopInfo.Editor = StatusEdit
        ScrPanel.Editor = StatusEdit
    End Sub

    ''' <summary>
    ''' TryAdd never overwrites, so any key the caller already put in Dict keeps its old value. The
    ''' same instance is returned for chaining.
    ''' </summary>
    Public Function GetData(Dict As Concurrent.ConcurrentDictionary(Of String, String)) As Concurrent.ConcurrentDictionary(Of String, String)
        Dict.TryAdd("Версия", VersionGame.Text)
        Dict.TryAdd("Тип издания", TypeIzdat.Text)
        Dict.TryAdd("Репак от", RepackFrom.Text)
        Dict.TryAdd("Размер", SizeTop.NewSize.ToString)
        ' The screenshot count is stored as text, which Init later compares with "0" to hide the
        ' screenshot title.
        Dict.TryAdd("Количество скриншотов", ScrPanel.Count.ToString)
        Dict.TryAdd("Особенности репака", El_EditDescrBox.CreateHTMLFromFlow(RepackInfo.Document))
        Dict.TryAdd("DLC", DLCInfo.Text)
        Dict.TryAdd("Установка", InstallInfo.Text)
        Dict.TryAdd("Дополнительная информация", DopInfo.Text)
        Return Dict
    End Function
End Class
