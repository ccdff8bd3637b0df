' A collapsible block whose header button shows or hides a checkbox and a wrap panel of tag words.
' init stores the tag array and hands the build to a thread-pool thread. That thread reads the
' saved "r9_showbrtags" setting and then creates each tag TextBlock through Dispatcher.Invoke,
' since only the UI thread may touch the controls. The checkbox mirrors that setting and writes it
' back through SetParameter when clicked. When the setting is on, the block opens expanded once
' loading finishes.
Imports System.Windows
Imports System.Windows.Controls

Public Class CenterBrokenTagEl
    Inherits StackPanel

    Private myTopButton As Button
    Private myTagsPanel As WrapPanel
    Private myDowmShowStat As CheckBox

    ''' <summary>
    ''' Assigned by init before the worker is queued, and read by init_OneWay on the worker thread.
    ''' </summary>
    Public brokenTags As String()

    Public Sub New()
        ' FindResource throws if no resource named Button_01 exists in the application's scope.
        myTopButton = New Button With {.Style = Application.Current.FindResource("Button_01"),
                                       .Foreground = Media.Brushes.Khaki,
                                       .FontSize = getVSize(16),
                                       .FontFamily = New Media.FontFamily("Book Antiqua"),
                                       .Content = "Исключенные тематики"}
        Children.Add(myTopButton)
        AddHandler myTopButton.Click, AddressOf myTopButton_Click

        ' Stays collapsed until the header opens the block.
        myDowmShowStat = New CheckBox With {
            .Background = Media.Brushes.Black,
            .Margin = New Thickness(5, 0, 0, 0),
            .Visibility = Visibility.Collapsed,
            .Content = New TextBlock With {
                .Foreground = Media.Brushes.White,
                .FontFamily = New Media.FontFamily("Courier New"),
                .FontSize = getVSize(14),
                .TextWrapping = TextWrapping.Wrap,
                .Text = "Всегда отображать при загрузке"
            }
        }
        Children.Add(myDowmShowStat)

        myTagsPanel = New WrapPanel With {.Background = New Media.SolidColorBrush(Media.Color.FromRgb(30, 20, 10)),
                                          .Visibility = Visibility.Collapsed,
                                          .Margin = New Thickness(0, 5, 0, 5)}
        Children.Add(myTagsPanel)
    End Sub

#Region "Method"
    Public Sub init(Tags() As String)
        brokenTags = Tags
        ' Returns at once; the tags appear as the worker's Invoke calls are processed by the UI
        ' thread.
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf init_OneWay)
    End Sub
    ''' <summary>
    ''' Runs on a pool thread. Dispatcher.Invoke blocks until the UI thread has run each lambda, so
    ''' the steps below happen strictly in order.
    ''' </summary>
    Public Sub init_OneWay()
        Dim resist As Boolean

        ' A stored 0 leaves the box unchecked; any other value checks it.
        If ModFS.Parameters("r9_showbrtags").Value = 0 Then
            Dispatcher.Invoke(Sub() myDowmShowStat.IsChecked = False)
        Else
            Dispatcher.Invoke(Sub() myDowmShowStat.IsChecked = True)
        End If
        Dispatcher.Invoke(Sub()
                              AddHandler myDowmShowStat.Click, AddressOf myDowmShowStat_Click
                          End Sub)

        ' Declared outside the lambdas so the TextBlock built in one Invoke is the one the next
        ' Invoke wires up and adds; this relies on Invoke being synchronous.
        Dim myTag As TextBlock = Nothing
        ' Each tag costs three round trips to the UI thread. A Nothing array throws here on the
        ' worker thread.
        For Each pTag As String In brokenTags
            Dispatcher.Invoke(Sub()
                                  myTag = New TextBlock With {.FontFamily = New Media.FontFamily("Book Antiqua"),
                                                              .FontSize = getVSize(16),
                                                              .Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(255, 206, 183)),
                                                              .Margin = New Thickness(7, 2, 7, 2),
                                                              .Text = pTag,
                                                              .TextWrapping = TextWrapping.Wrap}
                              End Sub)
            Dispatcher.Invoke(Sub()
                                  AddHandler myTag.MouseEnter, AddressOf Tag_MouseEnter
                                  AddHandler myTag.MouseLeave, AddressOf Tag_MouseLeave
                              End Sub)

            Dispatcher.Invoke(Sub() myTagsPanel.Children.Add(myTag))
        Next
        ' An empty array shows one gray explanatory line instead, without hover handlers.
        If brokenTags.Count = 0 Then
            Dispatcher.Invoke(Sub() myTag = New TextBlock With {.FontFamily = New Media.FontFamily("Book Antiqua"),
                                                                 .FontSize = getVSize(16),
                                                                 .Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(200, 200, 200)),
                                                                 .Margin = New Thickness(7, 2, 7, 2),
                                                                 .Text = "Вы не добавили ни одной тематики / категории для исключения из списка поиска",
                                                                 .TextWrapping = TextWrapping.Wrap})
            Dispatcher.Invoke(Sub() myTagsPanel.Children.Add(myTag))
        End If
        ' The checkbox is read on the UI thread and the result is carried back to the worker
        ' through resist.
        Dispatcher.Invoke(Sub() resist = myDowmShowStat.IsChecked)

        ' Uses the same three settings as the open branch of myTopButton_Click, so the next header
        ' click collapses the block.
        If resist Then
            Dispatcher.Invoke(Sub() myTopButton.Content = "Скрыть тематики")
            Dispatcher.Invoke(Sub() myTagsPanel.Visibility = Visibility.Visible)
            Dispatcher.Invoke(Sub() myDowmShowStat.Visibility = Visibility.Visible)
        End If
    End Sub
#End Region

#Region "Event"
    Private Sub Tag_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        CType(sender, TextBlock).Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(183, 255, 183))
    End Sub
    Private Sub Tag_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        ' Restores the colour the tags were created with.
        CType(sender, TextBlock).Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(255, 206, 183))
    End Sub

    ''' <summary>
    ''' The panel's visibility alone decides the direction, and the three controls always change
    ''' together.
    ''' </summary>
    Private Sub myTopButton_Click(sender As Object, e As RoutedEventArgs)
        If myTagsPanel.Visibility = Visibility.Visible Then
            myTopButton.Content = "Исключенные тематики"
            myTagsPanel.Visibility = Visibility.Collapsed
            myDowmShowStat.Visibility = Visibility.Collapsed
        Else
            myTopButton.Content = "Скрыть тематики"
            myTagsPanel.Visibility = Visibility.Visible
            myDowmShowStat.Visibility = Visibility.Visible
        End If
    End Sub
    Private Sub myDowmShowStat_Click(sender As Object, e As RoutedEventArgs)
        Dim theString As String = ""

        If myDowmShowStat.IsChecked Then
            ' Stores 1 or 0 to match the box, passing a fresh empty string as the third argument.
            SetParameter("r9_showbrtags", 1, theString)
        Else
            SetParameter("r9_showbrtags", 0, theString)
        End If
    End Sub
#End Region

End Class
