' A preview tile for one material, built from the MDClass data inherited through PrewEl, whose
' Data values are read by key. The constructor rescales the XAML sizes once, and Init then fills
' the tile from the stored Razdel, Podrazdel, MaterialID and Data values, so MDClass must already
' be populated when Init runs. Clicking the tile opens the full view built by MDClass.CreateFull
' and records a view through MDClass.SetViewStatistic. Mouse enter and leave run opposite
' animations, so the tile returns to its resting look after hover.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class R7P1_Prew
    Inherits PrewEl

    ''' <summary>
    ''' Every size set in XAML is passed through getVSize once here, so the layout values are the
    ''' results of getVSize rather than the raw designer numbers.
    ''' </summary>
    Public Sub New()

        ' Этот вызов является обязательным.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        ElBase.Maxwidth = getVSize(ElBase.Maxwidth)
        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)
        Year.Fontsize = getVSize(Year.Fontsize)
        MyLogo.Maxheight = getVSize(MyLogo.Maxheight)
        Separ1.Width = getVSize(Separ1.Width)
        MyName.Fontsize = getVSize(MyName.Fontsize)
        Izdat.Fontsize = getVSize(Izdat.Fontsize)
    End Sub

    ''' <summary>
    ''' Init fills the whole tile from MDClass and ends by running A_ShowUI on it.
    ''' </summary>
    Public Sub Init()
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Избранное"))
        ' Each change to a visual element goes through Dispatcher.Invoke, which runs it on the
        ' control's own thread even when Init is called from elsewhere.
        Dispatcher.Invoke(Sub() InfoPanel.Children.Clear())
        ' The id label is added only when the in_midprshow parameter equals 1, and it is cleared
        ' first so that calling Init again does not stack labels.
        If Parameters("in_midprshow").Value = 1 Then Dispatcher.Invoke(Sub()
                                                                           InfoPanel.Children.Add(New TextBlock With {
                                                                                                  .FontFamily = New FontFamily("Courier New"),
                                                                                                  .FontSize = getVSize(12),
                                                                                                  .FontWeight = FontWeights.Bold,
                                                                                                  .Margin = New Thickness(0, 0, 10, 0),
                                                                                                  .Foreground = Brushes.Peru,
                                                                                                  .Text = "[id=" & MDClass.MaterialID & "]"})

                                                                       End Sub)
        '######################################################################################################################################
        Dispatcher.Invoke(Sub()
                              ShowCount.CountData = MDClass.Data("Просмотров")
                              LoadCount.CountData = MDClass.Data("Скачиваний")
                              ComCount.CountData = MDClass.Data("Комментариев")
                          End Sub)
        '######################################################################################################################################
        If MDClass.Data.ContainsKey("Рейтинг") = True Then
            ' The rating block runs only when Data holds a rating key; the other keys here are
            ' read without such a check.
            RateView.MaterialID = MDClass.MaterialID
            Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
        End If
        '######################################################################################################################################
        If MDClass.Data("Дата выхода") <> "0" Then
            ' The stored value is an OLE Automation date number parsed with ICult, and only its
            ' year is shown: 45000 becomes 15 March 2023, so the text is "2023 г.".
            Dispatcher.Invoke(Sub() Year.Text = Date.FromOADate(Double.Parse(MDClass.Data("Дата выхода"), ICult)).Year.ToString & " г.")
        ElseIf MDClass.Data("Ранний доступ") <> "0" Then
            Dispatcher.Invoke(Sub() Year.Text = Date.FromOADate(Double.Parse(MDClass.Data("Ранний доступ"), ICult)).Year.ToString & " г.")
        Else
            ' When both date values are "0", the year text is emptied so no value from an earlier
            ' Init remains.
            Dispatcher.Invoke(Sub() Year.Text = "")
        End If
        '######################################################################################################################################
        If MDClass.Data("Оригинальное название") = "" Then
            Dispatcher.Invoke(Sub() MyName.Text = MDClass.Data("Название"))
        Else
            ' The original title goes on a second line in brackets after the main title.
            Dispatcher.Invoke(Sub() MyName.Text = MDClass.Data("Название") & vbCrLf & "(" & MDClass.Data("Оригинальное название") & ")")
        End If
        Dispatcher.Invoke(Sub() Izdat.Text = "Издательство: " & MDClass.Data("Издательство"))
        '######################################################################################################################################
        If MDClass.Data("Логотип") <> "0" Then
            ' A non-zero logo value loads the "Logo0" image for this material and the uploader
            ' code; otherwise a bundled placeholder image is shown.
            MyLogo.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Код добавившего"), "Logo0", 200)
        Else
            Dispatcher.Invoke(Sub() MyLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), 0))
        End If
        '######################################################################################################################################
        Dispatcher.Invoke(Sub() MyLogo.cursor = Cursors.Hand)
        Dispatcher.Invoke(Sub() A_ShowUI(Me, 0.3, -1))

    End Sub

    Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles MyBase.MouseLeftButtonDown
        ' Clicks whose original source carries a Tag are left to that element, so they do not open
        ' the full view.
        If (CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing) Then Exit Sub
        ' The full view from MDClass.CreateFull is added on top of the main window's Razdel_Grid,
        ' and the view is then logged and counted through ShowCount.
        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull())
        Console.WriteConsole("Показ игры ПК '" & MDClass.Data("Название") & "'", 0, 0)
        MDClass.SetViewStatistic(Dispatcher, ShowCount)
    End Sub

    Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles MyBase.MouseEnter
        ' A new SolidColorBrush has the default transparent colour, so the rectangle keeps no
        ' black fill while it fades to full opacity.
        MyRectangle.Fill = New SolidColorBrush
        ' The title colour flashes over 0.4 seconds; MouseLeave uses the same two colours in
        ' reverse.
        MyName.Foreground = A_FlashSolidColorBrushUI(Color.FromRgb(243, 255, 154), Color.FromRgb(65, 215, 120), 0.4)
        A_OpacityUI(Izdat, 0.4, 1, Visibility.Collapsed)
        MyRectangle.BeginAnimation(OpacityProperty, New Animation.DoubleAnimation(1, TimeSpan.FromSeconds(0.5)))
    End Sub

    Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles MyBase.MouseLeave
        ' Leaving restores the black fill and fades the rectangle back to 0.2 opacity over half a
        ' second, undoing MouseEnter.
        MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(0, 0, 0))
        MyName.Foreground = A_FlashSolidColorBrushUI(Color.FromRgb(65, 215, 120), Color.FromRgb(243, 255, 154), 0.4)
        A_OpacityUI(Izdat, 0.4, 0, Visibility.Hidden)
        MyRectangle.BeginAnimation(OpacityProperty, New Animation.DoubleAnimation(0.2, TimeSpan.FromSeconds(0.5)))
    End Sub

End Class
