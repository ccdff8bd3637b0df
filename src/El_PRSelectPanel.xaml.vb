' A drop-down panel listing the subsections of one section as selectable items, with a title
' button that returns to the index page. Init fills the list on a worker thread and creates each
' item on the UI thread. Hovering an item or the title button fills the right-hand text area, but
' only when the panel is wider than 700. Clicking an item or calling AutoSelectPR keeps at most
' one item selected, starts a load through GlobalMainWindow and raises one of the two events.
' AboutRazdel switches the panel between the about mode (section 8, colour 4, lookup by name) and
' the normal mode (current GlobalRPM section, GlobalColor, lookup by number).
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class El_PRSelectPanel
    ''' <summary>
    ''' Raised instead of PodrazdelChecked when AboutRazdel is set, both from a click and from
    ''' AutoSelectPR.
    ''' </summary>
    Event OptionPodrazdelChecked(ByVal sender As El_PRSelectItem)
    Event PodrazdelChecked(ByVal sender As El_PRSelectItem)
    ''' <summary>
    ''' Must be set before Init, because it picks the section read, the title image and each item's
    ''' ColorType, and later it picks which load method and event the selection code uses.
    ''' </summary>
    Public Property AboutRazdel As Boolean
    ''' <summary>
    ''' Rebuilds the list from scratch, so calling it again replaces the items instead of adding to
    ''' them.
    ''' </summary>
    Sub Init()
        Me.PRStack.Children.Clear()
        If Me.AboutRazdel Then
            Me.TitleButton.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Design/Color/4/CenterOn.jpg", UriKind.Relative))
        Else
            Me.TitleButton.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Design/Color/" & GlobalColor & "/CenterOn.jpg", UriKind.Relative))
        End If

        ' The section data is filtered off the UI thread. Every control is still created inside
        ' Dispatcher.Invoke, because WPF elements may only be built and added on the dispatcher
        ' thread.
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()

                                                          Dim thisRazdel As Byte
                                                          If AboutRazdel Then
                                                              thisRazdel = 8
                                                          Else
                                                              thisRazdel = GlobalRPM.Razdel
                                                          End If

                                                          ' Only entries whose Razdel equals the chosen
                                                          ' section become items, in the order they appear in
                                                          ' GlobalPodrazdelsData. Each item keeps both Number
                                                          ' and NamePR, because the two selection paths match
                                                          ' on different keys.
                                                          For Each PR As GlobalPodrazdelStructure In GlobalPodrazdelsData.OfType(Of GlobalPodrazdelStructure).Where(Function(thisPR) thisPR.Razdel = thisRazdel)
                                                              Dim thisPRButton As El_PRSelectItem
                                                              Me.Dispatcher.Invoke(Sub()
                                                                                       thisPRButton = New El_PRSelectItem With {.PRNumber = PR.Number, .PRName = PR.NamePR, .Margin = New Thickness(0, 2, 0, 2)}
                                                                                       If AboutRazdel Then
                                                                                           thisPRButton.ColorType = 4
                                                                                       Else
                                                                                           thisPRButton.ColorType = GlobalColor
                                                                                       End If
                                                                                       Me.PRStack.Children.Add(thisPRButton)
                                                                                       AddHandler thisPRButton.MouseEnter, AddressOf PREl_MouseEnter
                                                                                       AddHandler thisPRButton.MouseLeave, AddressOf PREl_MouseLeave
                                                                                       AddHandler thisPRButton.MouseLeftButtonDown, AddressOf PREl_MouseLeftButtonDown
                                                                                   End Sub)
                                                          Next

                                                          ' Places the TrigerMouse strip just below the last
                                                          ' item, so moving the pointer past the list enters
                                                          ' it and hides the panel. With 3 items the top
                                                          ' margin is getVSize(30) + 3 × getVSize(63) plus the
                                                          ' scroll's bottom margin. With no items it is
                                                          ' getVSize(30) plus that bottom margin.
                                                          Me.Dispatcher.Invoke(Sub()
                                                                                   ' A single item gets its own height of getVSize(130)
                                                                                   ' rather than the header-plus-rows formula.
                                                                                   If PRStack.Children.Count = 1 Then
                                                                                       TrigerMouse.Margin = New Thickness(0, getVSize(130) * PRStack.Children.Count + PRScroll.Margin.Bottom, 0, 0)
                                                                                   Else
                                                                                       TrigerMouse.Margin = New Thickness(0, getVSize(30) + getVSize(63) * PRStack.Children.Count + PRScroll.Margin.Bottom, 0, 0)
                                                                                   End If
                                                                               End Sub)
                                                      End Sub)
    End Sub
    Private Sub TitleButton_MouseEnter(sender As Object, e As MouseEventArgs) Handles TitleButton.MouseEnter
        Me.TitleButton.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Design/Color/CenterOff.jpg", UriKind.Relative))
        ' The width test keeps the text area from being written while the panel is 700 or
        ' narrower.
        If Me.ActualWidth > 700 Then
            PRNameBlock.Text = "ТИТУЛЬНАЯ СТРАНИЦА"
            PRDescr.Text = "Файлохранилище Filestored" + Chr(13) + Chr(10) + "Официальный сайт - fileshelf.example" + Chr(13) + Chr(10) + "Разработчик - Demo Studio" + Chr(13) + Chr(10) + "Используется клиент - FS visio версии " + Version
        End If
    End Sub
    Private Sub TitleButton_MouseLeave(sender As Object, e As MouseEventArgs) Handles TitleButton.MouseLeave
        If Me.AboutRazdel Then
            Me.TitleButton.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Design/Color/4/CenterOn.jpg", UriKind.Relative))
        Else
            Me.TitleButton.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Design/Color/" & GlobalColor & "/CenterOn.jpg", UriKind.Relative))
        End If
        If Me.ActualWidth > 700 Then
            PRNameBlock.Text = ""
            PRDescr.Text = ""
            PRDopText.Text = ""
        End If
    End Sub
    ''' <summary>
    ''' Deselects the first selected item it finds before leaving. The click and AutoSelect paths
    ''' normally keep at most one item selected.
    ''' </summary>
    Private Sub TitleButton_Click(sender As Object, e As MouseButtonEventArgs) Handles TitleButton.MouseLeftButtonDown
        Dim thisPRSelectItem As El_PRSelectItem
        For Each thisPRSelectItem In Me.PRStack.Children
            If thisPRSelectItem.IsSelected Then
                thisPRSelectItem.IsSelected = False
                thisPRSelectItem.Animation_Off()
                Exit For
            End If
        Next
        ' The about view resets its own state to section 0, subsection 0 and clears the option
        ' menus before showing the index. The normal view goes through GoToRPM(0, 0, "") instead.
        If AboutRazdel Then
            GlobalMainWindow.Razdel_MultiCenterContent.ChildrenMulti.Clear()
            GlobalRPM.Razdel = 0
            GlobalRPM.Podrazdel = 0
            GlobalMainWindow.OptionRazdel_MultiCenterContent.ChildrenMulti.Clear()
            GlobalMainWindow.OptionRazdel_StackMenu.Children.Clear()
            GlobalOptionPodrazdel = ""
            GlobalOptionPodrazdelMenu = ""
            GlobalMainWindow.Index_Grid.Visibility = Visibility.Visible
            GlobalMainWindow.SetVisibleAbout(False)
            Console.WriteConsole("Переход на титульную")
            statiscticSend_Go("0", "0", "", "")
        Else
            GlobalMainWindow.GoToRPM(0, 0, "")
        End If
    End Sub
    ''' <summary>
    ''' Hover text is shown only for unselected items. For the selected item, MouseLeave skips
    ''' clearing as well, so its text is left as it was.
    ''' </summary>
    Private Sub PREl_MouseEnter(sender As Object, e As MouseEventArgs)
        If CType(sender, El_PRSelectItem).IsSelected = False Then
            Dim thisPRButton = CType(sender, El_PRSelectItem)
            If Me.ActualWidth > 700 Then

                System.Threading.ThreadPool.QueueUserWorkItem(Sub()

                                                                  Dim thisRazdel As Byte

                                                                  If AboutRazdel Then
                                                                      thisRazdel = 8
                                                                  Else
                                                                      thisRazdel = GlobalRPM.Razdel
                                                                  End If

                                                                  ' The description is found by section and display
                                                                  ' name, not by number. If two entries in a section
                                                                  ' share a name, the first one wins.
                                                                  Dim foundPR = GlobalPodrazdelsData.FirstOrDefault(Function(thisPR) thisPR.Razdel = thisRazdel And thisPR.NamePR = thisPRButton.PRName)
                                                                  ' Each of the three text updates is marshalled back
                                                                  ' to the UI thread separately. The name appears
                                                                  ' first, then the description, then the extra line
                                                                  ' is cleared.
                                                                  Me.Dispatcher.Invoke(Sub()
                                                                                           Me.PRNameBlock.Text = thisPRButton.PRName
                                                                                       End Sub)

                                                                  Me.Dispatcher.Invoke(Sub()
                                                                                           Me.PRDescr.Text = foundPR.Descr
                                                                                       End Sub)

                                                                  Me.Dispatcher.Invoke(Sub()
                                                                                           PRDopText.Text = ""
                                                                                       End Sub)
                                                              End Sub)
            End If
        End If
    End Sub
    Private Sub PREl_MouseLeave(sender As Object, e As MouseEventArgs)
        If CType(sender, El_PRSelectItem).IsSelected = False Then
            If Me.ActualWidth > 700 Then
                PRNameBlock.Text = ""
                PRDescr.Text = ""
                PRDopText.Text = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' A click on the item that is already selected does nothing, so the section is not reloaded.
    ''' </summary>
    Sub PREl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If CType(sender, El_PRSelectItem).IsSelected Then

        Else
            Dim thisPRSelectItem As El_PRSelectItem
            For Each thisPRSelectItem In Me.PRStack.Children
                If thisPRSelectItem.IsSelected Then
                    thisPRSelectItem.IsSelected = False
                    thisPRSelectItem.Animation_Off()
                    Exit For
                End If
            Next
            ' The new item is marked selected before HidePanel runs. HidePanel is called directly
            ' with empty arguments, so the panel closes as if the pointer had left it.
            CType(sender, El_PRSelectItem).IsSelected = True
            HidePanel(Nothing, Nothing)
            If AboutRazdel Then
                ' About mode loads the subsection by its name, the normal mode by its number. The
                ' matching event is raised only after the load has been started.
                GlobalMainWindow.BeginLoadOptionPR(CType(sender, El_PRSelectItem).PRName)
                RaiseEvent OptionPodrazdelChecked(CType(sender, El_PRSelectItem))
            Else
                GlobalMainWindow.BeginLoadPR(CType(sender, El_PRSelectItem).PRNumber)
                RaiseEvent PodrazdelChecked(CType(sender, El_PRSelectItem))
            End If

        End If
    End Sub
    ''' <summary>
    ''' Does a single pass that deselects any other selected item and selects items whose name
    ''' matches. If the matching item is already selected, nothing changes and no event is raised.
    ''' Example: with A selected, AutoSelectPR("B") turns A off, turns B on and raises one event for
    ''' B.
    ''' </summary>
    Sub AutoSelectPR(PRName As String)
        For Each thisPRSelectItem As El_PRSelectItem In Me.PRStack.Children
            ' Name comparison uses the default `=` for strings, so it is case-sensitive. If
            ' several items share the name, each of them ends up selected and each raises an
            ' event.
            If thisPRSelectItem.IsSelected And thisPRSelectItem.PRName <> PRName Then
                thisPRSelectItem.IsSelected = False
                thisPRSelectItem.Animation_Off()
            End If
            If thisPRSelectItem.PRName = PRName And thisPRSelectItem.IsSelected = False Then
                thisPRSelectItem.Animation_On()
                thisPRSelectItem.IsSelected = True
                If AboutRazdel Then
                    RaiseEvent OptionPodrazdelChecked(thisPRSelectItem)
                Else
                    RaiseEvent PodrazdelChecked(thisPRSelectItem)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same pass as the name overload, but it matches PRNumber. This suits callers that hold a
    ''' subsection number, such as the normal-mode load path.
    ''' </summary>
    Sub AutoSelectPR(PRNumber As Byte)
        For Each thisPRSelectItem As El_PRSelectItem In Me.PRStack.Children
            If thisPRSelectItem.IsSelected And thisPRSelectItem.PRNumber <> PRNumber Then
                thisPRSelectItem.IsSelected = False
                thisPRSelectItem.Animation_Off()
            End If
            If thisPRSelectItem.PRNumber = PRNumber And thisPRSelectItem.IsSelected = False Then
                thisPRSelectItem.Animation_On()
                thisPRSelectItem.IsSelected = True
                If AboutRazdel Then
                    RaiseEvent OptionPodrazdelChecked(thisPRSelectItem)
                Else
                    RaiseEvent PodrazdelChecked(thisPRSelectItem)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs when the pointer leaves CheckCursorGrid or enters TrigerMouse, and also after an item
    ''' click. CheckCursorGrid is disabled here and only ShowPanel enables it again.
    ''' </summary>
    Sub HidePanel(sender As Object, e As MouseEventArgs) Handles CheckCursorGrid.MouseLeave, TrigerMouse.MouseEnter
        Me.CheckCursorGrid.IsEnabled = False
        ' The text blocks are cleared only while the right-hand stack is visible, so the wide
        ' layout does not keep stale hover text after the panel closes.
        If RightStack.IsVisible Then
            PRNameBlock.Text = ""
            PRDescr.Text = ""
            PRDopText.Text = ""
        End If
        ' Fades the whole control out over 0.5 and ends Collapsed, so the panel stops taking
        ' layout space once hidden.
        A_HideUI(Me, 0.5, System.Windows.Visibility.Collapsed)
    End Sub
    ''' <summary>
    ''' Re-enables CheckCursorGrid before the fade-in, so leaving the grid can hide the panel again.
    ''' </summary>
    Sub ShowPanel()
        Me.CheckCursorGrid.IsEnabled = True
        A_ShowUI(Me, 0.5)
    End Sub
End Class
