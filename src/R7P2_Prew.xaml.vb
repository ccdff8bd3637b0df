' Builds the preview tile for one console-game material. The constructor rescales the sizes fixed
' in XAML through getVSize. Init then fills the tile from the MDClass.Data dictionary, sending
' each UI change through Dispatcher.Invoke, and finally calls A_ShowUI. A left click opens the
' full view and records a view, while mouse enter and leave run opposite hover animations on the
' same rectangle, name colour and platform label.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class R7P2_Prew
    Inherits PrewEl

    Sub New()
        InitializeComponent()

        ' Each size is read from its XAML value and written back scaled, so scaled values depend
        ' on the markup defaults.
        ElBase.MaxWidth = getVSize(ElBase.MaxWidth)

        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)

        Year.FontSize = getVSize(Year.FontSize)

        MyLogo.MaxHeight = getVSize(MyLogo.MaxHeight)

        Separ1.Width = getVSize(Separ1.Width)

        MyName.FontSize = getVSize(MyName.FontSize)
        Platform.FontSize = getVSize(Platform.FontSize)
    End Sub
    Public Sub Init()

        ' The favourite state comes from the "Избранное" entry, converted with CBool.
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, CBool(MDClass.Data("Избранное")))

        Dispatcher.Invoke(Sub()
                              ' Clearing first keeps repeated Init calls from stacking id labels.
                              InfoPanel.Children.Clear()
                          End Sub)

        ' Only when the in_midprshow parameter equals 1 is the id shown, e.g. MaterialID 42 gives
        ' a bold "[id=42]".
        If Parameters("in_midprshow").Value = 1 Then
            Dispatcher.Invoke(Sub()
                                  Dim mIdTB As New TextBlock With {
                                      .FontFamily = New FontFamily("Courier New"),
                                      .FontSize = getVSize(12),
                                      .FontWeight = FontWeights.Bold,
                                      .Margin = New Thickness(0, 0, 10, 0),
                                      .Foreground = Brushes.Peru,
                                      .Text = "[id=" & MDClass.MaterialID & "]"}
                                  InfoPanel.Children.Add(mIdTB)
                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              ShowCount.CountData = CInt(MDClass.Data("Просмотров"))
                              LoadCount.CountData = CInt(MDClass.Data("Скачиваний"))
                              ComCount.CountData = CInt(MDClass.Data("Комментариев"))
                          End Sub)

        ' Rating is optional: without a "Рейтинг" key RateView is left as it was. Its MaterialID
        ' is set before its Init runs.
        If MDClass.Data.ContainsKey("Рейтинг") Then
            RateView.MaterialID = MDClass.MaterialID
            Dispatcher.Invoke(Sub()
                                  RateView.Init(CInt(MDClass.Data("Рейтинг")), CInt(MDClass.Data("Проголосовало")), CByte(MDClass.Data("Рейтинг свой")))
                              End Sub)
        End If

        ' Year is written in both branches, so an empty date clears any earlier text.
        If MDClass.Data("Дата выхода") <> "" Then
            Dispatcher.Invoke(Sub()
                                  Year.Text = MDClass.Data("Дата выхода")
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Year.Text = ""
                              End Sub)
        End If

        ' With an original title the name takes two lines, e.g. "Title" then "(Original)".
        If MDClass.Data("Оригинальное название") = "" Then
            Dispatcher.Invoke(Sub()
                                  MyName.Text = MDClass.Data("Название")
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  MyName.Text = "" & MDClass.Data("Название") & vbCrLf & "(" & MDClass.Data("Оригинальное название") & ")"
                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              Platform.Text = "Платформа: " & MDClass.Data("Платформа")
                          End Sub)


        ' A "Логотип" value of "0" selects the bundled NoLogo image. Any other value loads the
        ' logo by section, subsection, id and the adder's code.
        If MDClass.Data("Логотип") <> "0" Then
            MyLogo.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, CInt(MDClass.Data("Код добавившего")), "Logo0", 200)
        Else
            Dispatcher.Invoke(Sub()
                                  MyLogo.SetImage(New Uri($"/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), 0)
                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              MyLogo.Cursor = Cursors.Hand
                          End Sub)

        Dispatcher.Invoke(Sub()
                              ' The show animation runs last, after every field is filled.
                              A_ShowUI(Me, 0.3, -1)

                          End Sub)

    End Sub

    Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks whose source element carries a Tag are ignored here, so tagged child controls do
        ' not open the full view.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub

        ' The full view is added to the main window's Razdel_Grid, then logged, then
        ' SetViewStatistic receives ShowCount.
        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull())
        Console.WriteConsole("Показ игры приставки '" & MDClass.Data("Название") & "'", 0, 0)

        MDClass.SetViewStatistic(Dispatcher, ShowCount)
    End Sub
    Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' On enter the rectangle fades to opacity 1 over 0.5 s. The leave handler restores a black
        ' fill and fades it back to 0.2.
        MyRectangle.Fill = New SolidColorBrush

        MyName.Foreground = A_FlashSolidColorBrushUI(Color.FromRgb(243, 255, 154), Color.FromRgb(65, 215, 120), 0.4)

        ' Platform gets a 0.4 s A_OpacityUI call with target 1 here and 0 on leave.
        A_OpacityUI(Platform, 0.4, 1, Visibility.Collapsed)

        MyRectangle.BeginAnimation(UIElement.OpacityProperty, New Animation.DoubleAnimation(1, TimeSpan.FromSeconds(0.5)))
    End Sub
    Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(0, 0, 0))

        MyName.Foreground = A_FlashSolidColorBrushUI(Color.FromRgb(65, 215, 120), Color.FromRgb(243, 255, 154), 0.4)

        A_OpacityUI(Platform, 0.4, 0, Visibility.Hidden)

        MyRectangle.BeginAnimation(UIElement.OpacityProperty, New Animation.DoubleAnimation(0.2, TimeSpan.FromSeconds(0.5)))
    End Sub
End Class
