' Paging bar for a list, built in code as a StackPanel: a caption with the current and total page,
' then first, back, page box, next and last controls between two separators. Callers pass the item
' count and page size through Init, UpdateItem or AddItem, each of which finds the page count by
' ceiling division. Every page change goes through the Page property, which refreshes the box and
' buttons and raises PageCheck. Buttons are told apart by their Tag strings. Right-clicking back
' or next cycles its step among 1, 10 and 100, and SetButtonsVisible shrinks that step again once
' it no longer fits.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class PagesEl
    Inherits StackPanel

    ''' <summary>
    ''' PageCheck is raised only by the Page setter, so a click, Enter in the box or a direct
    ''' assignment all reach handlers; Init, UpdateItem and AddItem move the page without raising
    ''' it.
    ''' </summary>
    Public Delegate Sub PageCheckEventHandler(ByVal Number As Integer)
    Public Event PageCheck As PageCheckEventHandler

    Dim myTopText As TextBlock
    Dim myButtonFirst As Button
    Dim myButtonBack As Button
    Dim myButtonNext As Button
    Dim myButtonLast As Button
    Dim myPage As TextBox
    ''' <summary>
    ''' Only Hide reads this. An empty string makes Hide a no-op.
    ''' </summary>
    Public meCategory As String = ""
    ''' <summary>
    ''' The page count and the 1-based current page are both 0 while there is no data.
    ''' </summary>
    Dim mePageCount As Integer
    Dim meNowPage As Integer
    Public meDataCount As Integer
    Public meItemsFromPage As Integer
    ''' <summary>
    ''' Set while TextBox_TextChanged rewrites the box, so the TextChanged raised by that rewrite is
    ''' ignored.
    ''' </summary>
    Dim BlockRecurse As Boolean = False

    Sub New()
        Me.Visibility = Visibility.Collapsed
        ' Focusable so TextBox_KeyDown can move focus off the page box onto the panel itself.
        Me.Focusable = True
        mePageCount = 0
        meNowPage = 0

        Dim mySeparator As Separator
        mySeparator = New Separator()
        mySeparator.Height = 5
        mySeparator.Background = New SolidColorBrush(Color.FromRgb(154, 0, 0))
        Me.Children.Add(mySeparator)

        myTopText = New TextBlock
        myTopText.FontFamily = New FontFamily("Times New Roman")
        myTopText.FontSize = getVSize(16)
        myTopText.FontWeight = System.Windows.FontWeights.Bold
        myTopText.TextAlignment = System.Windows.TextAlignment.Center
        myTopText.Foreground = New SolidColorBrush(Color.FromRgb(226, 226, 226))
        Me.Children.Add(myTopText)

        Dim myButtonStackPanel As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Center}
        Me.Children.Add(myButtonStackPanel)
        myButtonFirst = New Button
        myButtonFirst.FontWeight = System.Windows.FontWeights.Bold
        myButtonFirst.FontSize = getVSize(16)
        myButtonFirst.Foreground = New SolidColorBrush(Color.FromRgb(226, 226, 226))
        myButtonFirst.FontFamily = New FontFamily("Courier New")
        myButtonFirst.Content = "Первая <<"
        myButtonFirst.Style = CType(Application.Current.FindResource("Button_01"), Style)
        ' Buttons_Click tells the controls apart by these Tag strings.
        myButtonFirst.Tag = "First"
        AddHandler myButtonFirst.Click, AddressOf Buttons_Click
        myButtonStackPanel.Children.Add(myButtonFirst)

        myButtonBack = New Button
        myButtonBack.FontWeight = System.Windows.FontWeights.Bold
        myButtonBack.FontSize = getVSize(32)
        myButtonBack.Foreground = New SolidColorBrush(Color.FromRgb(242, 118, 12))
        myButtonBack.FontFamily = New FontFamily("Courier New")
        myButtonBack.Content = "-"
        myButtonBack.Style = CType(Application.Current.FindResource("Button_01"), Style)
        ' Step tag for the back button. Buttons_RightClick switches it to "-10" or "-100", and
        ' SetButtonsVisible switches it back.
        myButtonBack.Tag = "-1"
        AddHandler myButtonBack.Click, AddressOf Buttons_Click
        AddHandler myButtonBack.MouseRightButtonDown, AddressOf Buttons_RightClick
        myButtonStackPanel.Children.Add(myButtonBack)

        myPage = New TextBox
        myPage.VerticalAlignment = VerticalAlignment.Center
        myPage.FontSize = getVSize(22)
        myPage.FontWeight = System.Windows.FontWeights.Bold
        myPage.Foreground = New SolidColorBrush(Color.FromRgb(199, 199, 199))
        myPage.FontFamily = New FontFamily("Courier New")
        myPage.Background = Nothing
        myPage.BorderBrush = Nothing
        myPage.ToolTip = "Укажите страницу и нажмине Enter"
        ' TextChanged only clamps the typed value; the page itself changes on Enter in
        ' TextBox_KeyDown.
        AddHandler myPage.TextChanged, AddressOf TextBox_TextChanged
        AddHandler myPage.KeyDown, AddressOf TextBox_KeyDown
        myButtonStackPanel.Children.Add(myPage)

        myButtonNext = New Button
        myButtonNext.FontWeight = System.Windows.FontWeights.Bold
        myButtonNext.FontSize = getVSize(32)
        myButtonNext.Foreground = New SolidColorBrush(Color.FromRgb(96, 255, 26))
        myButtonNext.FontFamily = New FontFamily("Courier New")
        myButtonNext.Content = "+"
        myButtonNext.Style = CType(Application.Current.FindResource("Button_01"), Style)
        myButtonNext.Tag = "+1"
        AddHandler myButtonNext.Click, AddressOf Buttons_Click
        AddHandler myButtonNext.MouseRightButtonDown, AddressOf Buttons_RightClick
        myButtonStackPanel.Children.Add(myButtonNext)

        myButtonLast = New Button
        myButtonLast.FontWeight = System.Windows.FontWeights.Bold
        myButtonLast.FontSize = getVSize(16)
        myButtonLast.Foreground = New SolidColorBrush(Color.FromRgb(226, 226, 226))
        myButtonLast.FontFamily = New FontFamily("Courier New")
        myButtonLast.Content = ">> Последняя"
        myButtonLast.Style = CType(Application.Current.FindResource("Button_01"), Style)
        ' Any Tag not matched in Buttons_Click falls to Case Else, which jumps to the last page.
        myButtonLast.Tag = 6 'Нет разницы чему равен Tag
        AddHandler myButtonLast.Click, AddressOf Buttons_Click
        myButtonStackPanel.Children.Add(myButtonLast)

        mySeparator = New Separator()
        mySeparator.Height = 5
        mySeparator.Background = New SolidColorBrush(Color.FromRgb(154, 0, 0))
        Me.Children.Add(mySeparator)
    End Sub

    ''' <summary>
    ''' Resets the pager for a new data set. ItemsFromPage must be non-zero whenever CountItems is
    ''' non-zero, because it is used as a divisor. With SavePageNubmer the current page is kept but
    ''' clamped into range; otherwise the pager goes to page 1.
    ''' </summary>
    Public Sub Init(ByVal CountItems As Integer, ByVal ItemsFromPage As Integer, Optional SavePageNubmer As Boolean = False)
        meDataCount = CountItems
        meItemsFromPage = ItemsFromPage

        If CountItems = 0 Then
            ' Dispatcher.Invoke runs each UI change synchronously on the UI thread, so Init can
            ' also be called from a background thread.
            Me.Dispatcher.Invoke(New System.Action(Sub()
                                                       Me.Visibility = Visibility.Collapsed
                                                   End Sub))
            mePageCount = 0
            meNowPage = 0
        Else
            Me.Dispatcher.Invoke(New System.Action(Sub()
                                                       Me.Visibility = Visibility.Visible
                                                   End Sub))
            ' Ceiling division: 25 items at 10 per page gives 25 Mod 10 = 5, so 25 \ 10 + 1 = 3
            ' pages; 30 items gives exactly 3.
            If CountItems Mod ItemsFromPage <> 0 Then mePageCount = CountItems \ ItemsFromPage + 1 Else mePageCount = CountItems \ ItemsFromPage
            If SavePageNubmer Then
                ' Example: page 5 with only 3 pages left becomes 3; page 0 left by ClearItem
                ' becomes 1.
                If meNowPage > mePageCount Then meNowPage = mePageCount
                If meNowPage < 1 Then meNowPage = 1
                Me.Dispatcher.Invoke(New System.Action(Sub()
                                                           myPage.Text = meNowPage
                                                       End Sub))
                Me.Dispatcher.Invoke(New System.Action(Sub()
                                                           myTopText.Text = "Страницы (" & meNowPage & " - " & mePageCount & "):"
                                                       End Sub))
            Else
                meNowPage = 1
                Me.Dispatcher.Invoke(New System.Action(Sub()
                                                           myPage.Text = meNowPage
                                                       End Sub))
                Me.Dispatcher.Invoke(New System.Action(Sub()
                                                           myTopText.Text = "Страницы (1 - " & mePageCount & "):"
                                                       End Sub))
            End If

            Me.Dispatcher.Invoke(New System.Action(Sub()
                                                       SetButtonsVisible()
                                                   End Sub))

        End If
    End Sub

    ''' <summary>
    ''' Recomputes the page count like Init, but without Dispatcher calls, so it must run on the UI
    ''' thread. It changes neither the panel's visibility nor the page box, and the caption is
    ''' rebuilt with 1 as its first number.
    ''' </summary>
    Public Sub UpdateItem(ByVal CountItems As Integer, ByVal ItemsFromPage As Integer)
        meDataCount = CountItems
        meItemsFromPage = ItemsFromPage

        If CountItems = 0 Then
            mePageCount = 0
            meNowPage = 0
        Else
            If CountItems Mod ItemsFromPage <> 0 Then mePageCount = CountItems \ ItemsFromPage + 1 Else mePageCount = CountItems \ ItemsFromPage
            ' The current page is only lowered into range; the text box is not rewritten here.
            If mePageCount < meNowPage Then meNowPage = mePageCount

            myTopText.Text = "Страницы (1 - " & mePageCount & "):"

            SetButtonsVisible()
        End If
    End Sub

    ''' <summary>
    ''' Adds items one batch at a time. It relies on meItemsFromPage being set earlier by Init or
    ''' UpdateItem, since it divides by it. The caption and buttons are refreshed only when the page
    ''' count changes. Example: at 10 per page, going from 10 to 11 items changes 1 page to 2.
    ''' </summary>
    Public Sub AddItem(Optional ByVal CountItems As Integer = 1)
        Dim iPageCount As Integer
        If meDataCount = 0 Then
            Me.Visibility = Visibility.Visible
            meDataCount = CountItems
            meNowPage = 1
            ' A provisional count of 1. The recount below corrects it when the first batch is
            ' larger, e.g. 25 items at 10 per page gives 3.
            mePageCount = 1
            myPage.Text = meNowPage
            myTopText.Text = "Страницы (1 - " & mePageCount & "):"

            SetButtonsVisible()
        Else
            meDataCount += CountItems
        End If
        If meDataCount Mod meItemsFromPage <> 0 Then iPageCount = meDataCount \ meItemsFromPage + 1 Else iPageCount = meDataCount \ meItemsFromPage
        If iPageCount <> mePageCount Then
            mePageCount = iPageCount
            myTopText.Text = "Страницы (1 - " & mePageCount & "):"

            SetButtonsVisible()
        End If
    End Sub

    ''' <summary>
    ''' Zeros the counts but keeps meItemsFromPage and meCategory, so the next AddItem takes its
    ''' empty-pager branch.
    ''' </summary>
    Public Sub ClearItem()
        Me.Visibility = Visibility.Collapsed
        mePageCount = 0
        meNowPage = 0
        meDataCount = 0
    End Sub

    ''' <summary>
    ''' Hides any control that would lead outside 1..mePageCount. It also steps a widened back or
    ''' next step down when that step no longer fits the current page.
    ''' </summary>
    Private Sub SetButtonsVisible()
        If meNowPage = 1 Then
            myButtonFirst.Visibility = Visibility.Hidden
        Else
            myButtonFirst.Visibility = Visibility.Visible
        End If

        If meNowPage - 1 > 0 Then
            myButtonBack.Visibility = Visibility.Visible

            ' Example: on page 50 with "-100", 50 - 100 < 1 but 50 - 10 >= 1, so the step drops to
            ' "-10".
            If myButtonBack.Tag.ToString() = "-100" Then
                If meNowPage - 100 < 1 Then
                    If meNowPage - 10 < 1 Then
                        myButtonBack.FontSize = getVSize(32)
                        myButtonBack.Foreground = New SolidColorBrush(Color.FromRgb(242, 118, 12))
                        myButtonBack.Content = "-"
                        myButtonBack.Tag = "-1"
                    Else
                        myButtonBack.FontSize = getVSize(22)
                        myButtonBack.Foreground = New SolidColorBrush(Color.FromRgb(210, 130, 40))
                        myButtonBack.Content = "-10"
                        myButtonBack.Tag = "-10"
                    End If
                End If
            ElseIf myButtonBack.Tag.ToString() = "-10" Then
                If meNowPage - 10 < 1 Then
                    myButtonBack.FontSize = getVSize(32)
                    myButtonBack.Foreground = New SolidColorBrush(Color.FromRgb(242, 118, 12))
                    myButtonBack.Content = "-"
                    myButtonBack.Tag = "-1"
                End If
            End If
        Else
            myButtonBack.Visibility = Visibility.Hidden
        End If

        If meNowPage + 1 <= mePageCount Then
            myButtonNext.Visibility = Visibility.Visible

            ' Example: on page 95 of 100 with "+100", 95 + 100 and 95 + 10 both exceed 100, so the
            ' step drops to "+1".
            If myButtonNext.Tag.ToString() = "+100" Then
                If meNowPage + 100 > mePageCount Then
                    If meNowPage + 10 > mePageCount Then
                        myButtonNext.FontSize = getVSize(32)
                        myButtonNext.Foreground = New SolidColorBrush(Color.FromRgb(96, 255, 26))
                        myButtonNext.Content = "+"
                        myButtonNext.Tag = "+1"
                    Else
                        myButtonNext.FontSize = getVSize(22)
                        myButtonNext.Foreground = New SolidColorBrush(Color.FromRgb(130, 200, 40))
                        myButtonNext.Content = "+10"
                        myButtonNext.Tag = "+10"
                    End If
                End If
            ElseIf myButtonNext.Tag.ToString() = "+10" Then
                If meNowPage + 10 > mePageCount Then
                    myButtonNext.FontSize = getVSize(32)
                    myButtonNext.Foreground = New SolidColorBrush(Color.FromRgb(96, 255, 26))
                    myButtonNext.Content = "+"
                    myButtonNext.Tag = "+1"
                End If
            End If
        Else
            myButtonNext.Visibility = Visibility.Hidden
        End If

        ' Last is hidden on the final page, and also when both counters are 0.
        If meNowPage < mePageCount Then
            myButtonLast.Visibility = Visibility.Visible
        Else
            myButtonLast.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' The single entry point for page changes. The setter stores the value as given, so callers
    ''' must keep it within 1..mePageCount. Button steps stay in range because SetButtonsVisible and
    ''' Buttons_RightClick only offer steps that fit.
    ''' </summary>
    Public Property Page() As Integer
        Get
            Return meNowPage
        End Get
        Set(value As Integer)
            meNowPage = value
            myPage.Text = meNowPage
            SetButtonsVisible()

            ' Raised after the box and buttons are updated, so handlers reading Page or isLastPage
            ' see the new state.
            RaiseEvent PageCheck(meNowPage)
        End Set
    End Property

    ''' <summary>
    ''' The Tag is read at click time, so a step chosen by right-click takes effect at once.
    ''' Example: Tag "-10" on page 37 sets Page to 27.
    ''' </summary>
    Private Sub Buttons_Click(sender As Object, e As RoutedEventArgs)
        Select Case CType(sender, Button).Tag.ToString()
            Case "First" : Page = 1
            Case "-100" : Page -= 100
            Case "-10" : Page -= 10
            Case "-1" : Page -= 1
            Case "+1" : Page += 1
            Case "+10" : Page += 10
            Case "+100" : Page += 100
            Case Else : Page = mePageCount
        End Select
    End Sub
    ''' <summary>
    ''' Right-click cycles the step: 1 goes to 10, 10 goes to 100, and 100 goes back to 1. A larger
    ''' step is offered only if it stays in range, otherwise the cycle returns to 1. Example: on
    ''' page 10, "-10" is not offered, because 10 - 10 = 0 fails the "&gt; 0" test.
    ''' </summary>
    Private Sub Buttons_RightClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Select Case CType(sender, Button).Tag.ToString()
            Case "+1"
                If meNowPage + 10 <= mePageCount Then
                    myButtonNext.FontSize = getVSize(22)
                    myButtonNext.Foreground = New SolidColorBrush(Color.FromRgb(130, 200, 40))
                    myButtonNext.Content = "+10"
                    myButtonNext.Tag = "+10"
                End If
            Case "+10"
                If meNowPage + 100 <= mePageCount Then
                    myButtonNext.FontSize = getVSize(18)
                    myButtonNext.Foreground = New SolidColorBrush(Color.FromRgb(150, 180, 60))
                    myButtonNext.Content = "+100"
                    myButtonNext.Tag = "+100"
                Else
                    myButtonNext.FontSize = getVSize(32)
                    myButtonNext.Foreground = New SolidColorBrush(Color.FromRgb(96, 255, 26))
                    myButtonNext.Content = "+"
                    myButtonNext.Tag = "+1"
                End If
            Case "+100"
                myButtonNext.FontSize = getVSize(32)
                myButtonNext.Foreground = New SolidColorBrush(Color.FromRgb(96, 255, 26))
                myButtonNext.Content = "+"
                myButtonNext.Tag = "+1"
            Case "-1"
                If meNowPage - 10 > 0 Then
                    myButtonBack.FontSize = getVSize(22)
                    myButtonBack.Foreground = New SolidColorBrush(Color.FromRgb(210, 130, 40))
                    myButtonBack.Content = "-10"
                    myButtonBack.Tag = "-10"
                End If
            Case "-10"
                If meNowPage - 100 > 0 Then
                    myButtonBack.FontSize = getVSize(18)
                    myButtonBack.Foreground = New SolidColorBrush(Color.FromRgb(185, 150, 60))
                    myButtonBack.Content = "-100"
                    myButtonBack.Tag = "-100"
                Else
                    myButtonBack.FontSize = getVSize(32)
                    myButtonBack.Foreground = New SolidColorBrush(Color.FromRgb(242, 118, 12))
                    myButtonBack.Content = "-"
                    myButtonBack.Tag = "-1"
                End If
            Case "-100"
                myButtonBack.FontSize = getVSize(32)
                myButtonBack.Foreground = New SolidColorBrush(Color.FromRgb(242, 118, 12))
                myButtonBack.Content = "-"
                myButtonBack.Tag = "-1"
        End Select
    End Sub

    ''' <summary>
    ''' Clamps typed text to 1..mePageCount and replaces non-numeric text with the last page number.
    ''' An empty box is left alone so the user can clear it and retype. Example: typing 15 with 12
    ''' pages gives "12". Assigning Text raises TextChanged again, which BlockRecurse ignores.
    ''' </summary>
    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If BlockRecurse = False Then
            BlockRecurse = True
            If myPage.Text <> "" Then
                If Not IsNumeric(myPage.Text) Then
                    myPage.Text = mePageCount
                Else
                    If CDbl(myPage.Text) > mePageCount Then
                        myPage.Text = mePageCount
                    ElseIf CDbl(myPage.Text) < 1 Then
                        myPage.Text = "1"
                    End If
                End If
            End If
            BlockRecurse = False
        End If
    End Sub
    ''' <summary>
    ''' On Enter, text that is not numeric, including an empty box, becomes 1. Focus then leaves the
    ''' box, and the page is set through Page, which raises PageCheck. CInt rounds half to even, so
    ''' "2.5" selects page 2.
    ''' </summary>
    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            If Not IsNumeric(myPage.Text) Then
                myPage.Text = "1"
            End If
            Me.Focus()
            Page = CInt(myPage.Text)
        End If
    End Sub

    ''' <summary>
    ''' Also true when both counts are 0, i.e. there is no data.
    ''' </summary>
    Public Function isLastPage() As Boolean
        If meNowPage = mePageCount Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Acts only while meCategory is set. Init(0, 0) takes the zero-count branch, so there is no
    ''' division; it collapses the panel and zeros the counters. Clearing meCategory afterwards
    ''' makes a repeat call a no-op.
    ''' </summary>
    Public Sub Hide()
        If meCategory = "" Then Exit Sub
        Init(0, 0)
        meCategory = ""
    End Sub
End Class
