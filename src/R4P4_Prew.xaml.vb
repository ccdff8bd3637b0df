' A preview tile for one material. The constructor rescales the sizes set in XAML through
' ModFS.getVSize. Init fills the favorite mark, counters, rating, title and logo from MDClass, so
' MDClass must be populated before Init or a click. Most UI changes in Init go through
' Dispatcher.Invoke. A left click opens the full view, and hovering shades the background.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Логика взаимодействия для R4P4_Prew.xaml
''' </summary>
Partial Public Class R4P4_Prew
    Inherits PrewEl

    Public Sub New()
        InitializeComponent()
        ' This must follow InitializeComponent, because the named elements exist only after it
        ' runs; each XAML size is passed through getVSize.
        ElBase.MaxWidth = ModFS.getVSize(ElBase.MaxWidth)
        Favorite.Height = ModFS.getVSize(Favorite.Height)
        Favorite.Width = ModFS.getVSize(Favorite.Width)
        MyLogo.MaxHeight = ModFS.getVSize(MyLogo.MaxHeight)
        Separ1.Width = ModFS.getVSize(Separ1.Width)
        MyName.FontSize = ModFS.getVSize(MyName.FontSize)
    End Sub

    ''' <summary>
    ''' Показ содержимого
    ''' </summary>
    Sub Init()
        'Избранности
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Избранное"))
        '----------------------------------------
        'Очищаем панельку информации
        Dispatcher.Invoke(Sub()
                              ' Clearing first means a repeated Init call replaces the labels in
                              ' the panel instead of stacking them.
                              InfoPanel.Children.Clear()
                          End Sub)
        'Идентификатор если надо
        If ModFS.Parameters("in_midprshow").Value = 1 Then
            ' The "[id=…]" label is added only when the in_midprshow parameter equals 1.
            Dispatcher.Invoke(Sub()
                                  InfoPanel.Children.Add(
                                      New TextBlock With {.FontFamily = New FontFamily("Courier New"), .FontSize = ModFS.getVSize(12), .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 10, 0), .Foreground = Brushes.Peru, .Text = "[id=" & MDClass.MaterialID & "]"})
                              End Sub)
        End If
        'Информация количественная 
        Dispatcher.Invoke(Sub()
                              ShowCount.CountData = MDClass.Data("Просмотров")
                              LoadCount.CountData = MDClass.Data("Скачиваний")
                              ComCount.CountData = MDClass.Data("Комментариев")
                          End Sub)
        'Рейтинг
        If MDClass.Data.ContainsKey("Рейтинг") Then
            ' The rating control gets the material id before its Init and is filled only when the
            ' data has a "Рейтинг" entry.
            RateView.MaterialID = MDClass.MaterialID
            Dispatcher.Invoke(Sub()
                                  RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой"))
                              End Sub)
        End If
        'Название
        Dispatcher.Invoke(Sub()
                              MyName.Text = MDClass.Data("Название")
                          End Sub)
        'Логотип
        If MDClass.Data("Логотип") <> "0" Then
            ' A "Логотип" value of "0" means there is no logo, so the else branch shows the
            ' bundled NoLogo placeholder instead of loading "Logo0".
            MyLogo.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Код добавившего"), "Logo0", 200)
        Else 'Печать заглушки
            Dispatcher.Invoke(Sub()
                                  MyLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), 0)
                              End Sub)
        End If
        Dispatcher.Invoke(Sub()
                              MyLogo.Cursor = Cursors.Hand
                          End Sub)
        Dispatcher.Invoke(Sub()
                              ' The tile is revealed last, after all its content has been set.
                              ModFS.A_ShowUI(Me, 0.3, -1)
                          End Sub)
    End Sub
    'Открытие шаблона
    Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks whose original source carries a Tag are ignored, so those elements do not open
        ' the full view.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub
        ' The full view from MDClass.CreateFull is placed in the main window's Razdel_Grid, then
        ' the opening is logged and a view is recorded against ShowCount.
        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull)
        ModFS.Console.WriteConsole("Показ видеошаблона '" & MDClass.Data("Название") & "'", 0, 0)
        MDClass.SetViewStatistic(Dispatcher, ShowCount)
    End Sub
    Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' Hovering lightens the background to dark grey (25,25,25), and MouseLeave restores black.
        MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(25, 25, 25))
    End Sub
    Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(0, 0, 0))
    End Sub
End Class
