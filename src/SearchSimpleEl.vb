' Builds a two-row search bar. The first row holds a label, a text box of up to 50 characters and
' a search button; the second holds radio buttons for where to search. Two overlays span the whole
' bar: a title panel that hides while the mouse is over the bar, and a status panel with three
' text lines and an OK button. Init fills the radio buttons and resets the selection. Pressing the
' button or Enter validates the input and raises StartSearch with the text, the selected radio
' label and SearchConst, while SearchStatus blocks a second search and keeps the title overlay in
' place.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class SearchSimpleEl
    Inherits Grid

    ''' <summary>
    ''' Raised only by StartSearching, and only after the text box is non-empty and SearchStatus is
    ''' False.
    ''' </summary>
    Public Event StartSearch(ByVal sData As String, ByVal Parameter As String, ByVal sConst As String)

    Private myPanelPlaceSearch As WrapPanel
    ''' <summary>
    ''' The overlays and status texts are exposed as fields; this class only creates, shows and
    ''' hides them and never writes the status texts.
    ''' </summary>
    Public myTitleGrid As Grid
    Public mySearchGrid As Grid
    Private mySearchPlaces As TextBlock
    Private mySearchDataBox As TextBox
    Public mySearchButtonStop As Button
    Public mySearchText As TextBlock
    Public mySearchProgress As TextBlock
    Public mySearchFind As TextBlock


    ''' <summary>
    ''' Gates StartSearching and the mouse handlers; nothing in this class sets it, so it stays
    ''' False unless changed from outside.
    ''' </summary>
    Public SearchStatus As Boolean = False
    ''' <summary>
    ''' Caption of the checked radio button, or an empty string after Init is given no places.
    ''' </summary>
    Public PlaceChecked As String
    Public SearchText As String
    Public SearchConst As String

    Public Sub New()

        ' Columns hold an auto-width label, a text box taking the remaining width and an
        ' auto-width button. The second row puts the places label under the first and the radio
        ' panel across the other two columns.
        Me.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto)})
        Me.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        Me.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto)})

        Me.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Auto)})
        Me.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Auto)})

        Me.Margin = New Thickness(0, 2, 0, 2)

        Me.Background = Brushes.Black

        '----- title text - Поиск
        Dim myLabel1 As New TextBlock
        myLabel1.Text = "Текст поиска:"
        myLabel1.Foreground = Brushes.White
        myLabel1.FontFamily = New FontFamily("Global Serif")
        myLabel1.FontSize = getVSize(16)
        myLabel1.Margin = New Thickness(0, 2, 0, 5)
        myLabel1.VerticalAlignment = VerticalAlignment.Center
        Me.Children.Add(myLabel1)


        '------- search Input
        mySearchDataBox = New TextBox
        mySearchDataBox.Background = New SolidColorBrush(Color.FromRgb(200, 200, 200))
        mySearchDataBox.BorderBrush = New SolidColorBrush(Color.FromRgb(111, 255, 236))
        mySearchDataBox.Foreground = Brushes.Black
        mySearchDataBox.FontSize = getVSize(16)
        mySearchDataBox.MaxLength = 50
        mySearchDataBox.FontWeight = FontWeights.Bold
        mySearchDataBox.Margin = New Thickness(10, 2, 0, 5)
        Grid.SetColumn(mySearchDataBox, 1)
        AddHandler mySearchDataBox.KeyDown, AddressOf TextSearch_KeyDown
        Me.Children.Add(mySearchDataBox)


        Dim myBtn As New Button
        myBtn.Content = "Поиск"
        myBtn.Foreground = Brushes.White
        myBtn.FontFamily = New FontFamily("Courier New")
        myBtn.FontSize = getVSize(16)
        myBtn.FontWeight = FontWeights.Bold
        myBtn.Margin = New Thickness(0, 2, 0, 5)
        ' FindResource throws if the application resources lack a Button_01 entry, so that style
        ' must exist before this control is constructed.
        myBtn.Style = Application.Current.FindResource("Button_01")
        Grid.SetColumn(myBtn, 2)

        AddHandler myBtn.Click, AddressOf ButtonStartSearch_Click
        Me.Children.Add(myBtn)

        '----- title text - Параметры поиска
        mySearchPlaces = New TextBlock
        mySearchPlaces.Text = "Параметры поиска:"
        mySearchPlaces.Foreground = Brushes.White
        mySearchPlaces.FontFamily = New FontFamily("Global Serif")
        mySearchPlaces.FontSize = getVSize(16)
        ' Collapsed until Init receives at least one place.
        mySearchPlaces.Visibility = Visibility.Collapsed
        Grid.SetRow(mySearchPlaces, 1)
        Me.Children.Add(mySearchPlaces)


        'панель объектов поиска
        myPanelPlaceSearch = New WrapPanel With {.Margin = New Thickness(5, 0, 0, 0)}
        Grid.SetColumn(myPanelPlaceSearch, 1)
        Grid.SetRow(myPanelPlaceSearch, 1)
        Grid.SetColumnSpan(myPanelPlaceSearch, 2)
        Me.Children.Add(myPanelPlaceSearch)

        '+++++++++++++++++
        Dim myTirleTxt As TextBlock
        ' Added after the input controls and spanning all three columns and both rows, so while it
        ' is visible its black background covers them completely.
        myTitleGrid = New Grid With {.Background = Brushes.Black}
        Grid.SetColumnSpan(myTitleGrid, 3)
        Grid.SetRowSpan(myTitleGrid, 2)
        Me.Children.Add(myTitleGrid)
        '----- title text - Поиск
        myTirleTxt = New TextBlock
        myTirleTxt.Text = "ПОИСК"
        myTirleTxt.Foreground = Brushes.White
        myTirleTxt.FontFamily = New FontFamily("Courier New")
        myTirleTxt.FontSize = 24
        myTirleTxt.VerticalAlignment = VerticalAlignment.Center
        myTirleTxt.HorizontalAlignment = HorizontalAlignment.Center
        myTitleGrid.Children.Add(myTirleTxt)

        '+++++++++ search stop
        Dim mySP As StackPanel
        ' Added last, so when visible it sits above the title overlay too. Its two equal columns
        ' let the right-aligned status texts in the left half meet the left-aligned OK button in
        ' the right half at the centre.
        mySearchGrid = New Grid With {.Background = Brushes.Black}
        Grid.SetColumnSpan(mySearchGrid, 3)
        Grid.SetRowSpan(mySearchGrid, 2)
        mySearchGrid.Visibility = Visibility.Collapsed
        mySearchGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        mySearchGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        Me.Children.Add(mySearchGrid)

        mySP = New StackPanel With {.VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Right}
        mySearchGrid.Children.Add(mySP)

        mySearchText = New TextBlock
        mySearchText.Foreground = Brushes.White
        mySearchText.FontFamily = New FontFamily("Global Serif")
        mySearchText.FontSize = getVSize(16)
        mySearchText.HorizontalAlignment = HorizontalAlignment.Center
        mySP.Children.Add(mySearchText)


        mySearchProgress = New TextBlock
        mySearchProgress.Foreground = Brushes.White
        mySearchProgress.FontFamily = New FontFamily("Global Serif")
        mySearchProgress.FontSize = getVSize(16)
        mySearchProgress.HorizontalAlignment = HorizontalAlignment.Center
        mySP.Children.Add(mySearchProgress)


        mySearchFind = New TextBlock
        mySearchFind.Foreground = Brushes.White
        mySearchFind.FontFamily = New FontFamily("Global Serif")
        mySearchFind.FontSize = getVSize(16)
        mySearchFind.HorizontalAlignment = HorizontalAlignment.Center
        mySP.Children.Add(mySearchFind)


        mySearchButtonStop = New Button
        mySearchButtonStop.Foreground = New SolidColorBrush(Color.FromRgb(255, 203, 203))
        mySearchButtonStop.FontFamily = New FontFamily("Courier New")
        mySearchButtonStop.FontSize = 24
        mySearchButtonStop.FontWeight = FontWeights.Bold
        mySearchButtonStop.Margin = New Thickness(10, 0, 0, 0)
        mySearchButtonStop.HorizontalAlignment = HorizontalAlignment.Left
        mySearchButtonStop.Style = Application.Current.FindResource("Button_01")
        mySearchButtonStop.Content = "  ОК  "
        ' Hidden rather than Collapsed, because TextSearch_KeyDown starts a search on Enter only
        ' while this button is in exactly the Hidden state.
        mySearchButtonStop.Visibility = Visibility.Hidden
        Grid.SetColumn(mySearchButtonStop, 1)
        AddHandler mySearchButtonStop.Click, AddressOf ButtonStopSearch_Click

        mySearchGrid.Children.Add(mySearchButtonStop)

    End Sub

    Public Sub Init(ByVal PlaceSearch() As String)
        ' Resets to the idle look: the title overlay is shown, the status overlay hidden, old
        ' radio buttons removed and the three strings emptied.
        myTitleGrid.Visibility = Visibility.Visible
        mySearchGrid.Visibility = Visibility.Hidden

        myPanelPlaceSearch.Children.Clear()

        PlaceChecked = ""
        SearchText = ""
        SearchConst = ""

        Dim myFirst As Boolean = True
        ' The radio buttons share the WrapPanel as their parent, so WPF groups them and checking
        ' one unchecks the rest.
        For Each myTxt In PlaceSearch
            Dim myRB As New RadioButton With {
                .Background = Brushes.Black,
                .Foreground = Brushes.White,
                .FontFamily = New FontFamily("Courier New"),
                .FontSize = getVSize(14),
                .Margin = New Thickness(5, 0, 5, 0),
                .Content = myTxt}
            myRB.Style = Application.Current.FindResource("RadioButtonStyle_Black")

            ' Border colour follows GlobalColor: 1 red, 2 yellow, 3 green, and any other value
            ' blue.
            Select Case GlobalColor
                Case 1 'Красный
                    myRB.BorderBrush = Brushes.Red
                Case 2
                    myRB.BorderBrush = Brushes.Yellow
                Case 3
                    myRB.BorderBrush = Brushes.Green
                Case Else '0
                    myRB.BorderBrush = Brushes.Blue
            End Select

            ' The first button is checked before its Checked handler is attached, so PlaceChecked
            ' is assigned here directly; for example, with {"A","B"} PlaceChecked becomes "A"
            ' without the handler running.
            If myFirst Then
                myRB.IsChecked = True
                PlaceChecked = myTxt
                myFirst = False
            End If
            AddHandler myRB.Checked, AddressOf mePlace_Checked

            myPanelPlaceSearch.Children.Add(myRB)
        Next

        'параметры поиска заголовок
        If PlaceSearch.Length = 0 Then
            mySearchPlaces.Visibility = Visibility.Collapsed
        Else
            mySearchPlaces.Visibility = Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Hovering reveals the input row by hiding the title overlay, unless a search is running.
    ''' </summary>
    Private Sub Me_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        If Not SearchStatus Then myTitleGrid.Visibility = Visibility.Hidden
    End Sub

    Private Sub Me_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        ' The title returns only if the text box has no focus, so the user can keep typing after
        ' the pointer leaves.
        If Not SearchStatus And Not mySearchDataBox.IsFocused Then myTitleGrid.Visibility = Visibility.Visible
    End Sub

    Private Sub mePlace_Checked(sender As Object, e As RoutedEventArgs)
        ' Stores the button's caption, so two places with the same caption cannot be told apart by
        ' whoever handles StartSearch.
        PlaceChecked = CType(sender, RadioButton).Content.ToString
    End Sub

    Private Sub ButtonStartSearch_Click(sender As Object, e As RoutedEventArgs)
        StartSearching()
    End Sub

    Private Sub TextSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Return Then
            ' Enter is ignored whenever the OK button is Visible or Collapsed; only the Hidden
            ' state lets it through.
            If mySearchButtonStop.Visibility = Windows.Visibility.Hidden Then StartSearching()
        End If
    End Sub

    Private Sub StartSearching()
        ' Only an empty string is rejected; text made of spaces passes and is raised as typed.
        If mySearchDataBox.Text.Length = 0 Then
            GlobalMessageEl.ShowMessage("Введите текст для поиска", "Поиск FS Visio", 2, 0, "", 0)
            Return
        End If

        If SearchStatus Then
            ' While SearchStatus is True a message is shown and no event is raised, so searches
            ' started from this control cannot overlap.
            GlobalMessageEl.ShowMessage("Предыдущий поиск еще не завершен. Подождите...", "Поиск FS Visio", 2, 0, "", 0)
            Return
        End If

        SearchText = mySearchDataBox.Text
        ' SearchConst is passed through unchanged; within this class only Init assigns it, always
        ' to an empty string.
        RaiseEvent StartSearch(SearchText, PlaceChecked, SearchConst)
    End Sub

    Private Sub ButtonStopSearch_Click(sender As Object, e As RoutedEventArgs)
        ' Closes the result view: the status overlay and its OK button both return to Hidden,
        ' which lets Enter in the text box start a search again.
        mySearchGrid.Visibility = Visibility.Hidden
        mySearchButtonStop.Visibility = Visibility.Hidden
    End Sub

End Class
