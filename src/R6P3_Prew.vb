' A WPF preview tile for one material. The constructor scales its sizes with getVSize. Init fills
' the tile from MDClass.Data, and most of its UI changes go through Dispatcher.Invoke, which runs
' them on the UI thread and waits for them. It ends by fading the tile in. A click opens the full
' view in the main window and records a view. Mouse enter and leave fade the background and flash
' the border colour.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class R6P3_Prew : Inherits PrewEl
    Public Sub New()
        ' Этот вызов является обязательным.
        InitializeComponent()

        'Настройка элементов по текущему видео-сигналу
        ElBase.MaxWidth = getVSize(ElBase.MaxWidth)
        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)
        MyLogo.MaxHeight = getVSize(MyLogo.MaxHeight)
        Separ1.Width = getVSize(Separ1.Width)
        MyName.FontSize = getVSize(MyName.FontSize)

        ' The background rectangle starts hidden and appears only while the mouse is over the
        ' tile.
        MyRectangleFon.Opacity = 0
    End Sub

    ''' <summary>
    ''' Init can be called again on the same tile, because it clears InfoPanel before adding to it.
    ''' </summary>
    Public Sub Init()
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Избранное"))
        Me.Dispatcher.Invoke(Sub()
                                 InfoPanel.Children.Clear() 'Очищение инфопанели от старой информации
                             End Sub)
        'ID материала
        If Parameters("in_midprshow").Value = 1 Then
            ' The id label is added only when the in_midprshow parameter equals 1; for example,
            ' material 42 shows "[id=42]".
            Me.Dispatcher.Invoke(Sub()
                                     InfoPanel.Children.Add(New TextBlock With {.FontFamily = New Windows.Media.FontFamily("Courier New"), .FontSize = getVSize(12), .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 10, 0), .Foreground = Brushes.Peru, .Text = "[id=" & MDClass.MaterialID & "]"})
                                 End Sub)
        End If
        'Счетчики
        Me.Dispatcher.Invoke(Sub()
                                 ShowCount.CountData = MDClass.Data("Просмотров")
                                 LoadCount.CountData = MDClass.Data("Скачиваний")
                                 ComCount.CountData = MDClass.Data("Комментариев")
                             End Sub)
        'Рейтинг, если есть
        If MDClass.Data.ContainsKey("Рейтинг") Then
            ' The rating block runs only if Data has a "Рейтинг" key, so tiles without a rating
            ' keep RateView untouched.
            RateView.MaterialID = MDClass.MaterialID
            Me.Dispatcher.Invoke(Sub()
                                     RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой"))
                                 End Sub)
        End If
        'Название
        Me.Dispatcher.Invoke(Sub()
                                 MyName.Text = MDClass.Data("Название")
                             End Sub)
        'Логотип
        If MDClass.Data("Логотип") <> "0" Then
            ' A logo value of "0" means no logo, so the bundled NoLogo image is shown instead of
            ' loading one.
            MyLogo.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Код добавившего"), "Logo0", 200)
        Else
            Me.Dispatcher.Invoke(Sub()
                                     MyLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), 0)
                                 End Sub)
        End If
        Me.Dispatcher.Invoke(Sub()
                                 MyLogo.Cursor = Cursors.Hand
                             End Sub)
        'Показываем элемент
        Me.Dispatcher.Invoke(Sub()
                                 A_ShowUI(Me, 0.3, -1)
                             End Sub)
    End Sub

    'КЛИК по превью материала
    Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks on elements that carry a Tag are left to those elements; only untagged parts of
        ' the tile open the full view.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub
        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull)
        Console.WriteConsole("Показ 3D '" & MDClass.Data("Название") & "'", 0, 0)
        MDClass.SetViewStatistic(Me.Dispatcher, ShowCount)
    End Sub

    'НАВЕДЕНИЕ на превью
    Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' Each fade starts from the current opacity, so a fade that is cut short continues from
        ' where it stopped. With FillBehavior.Stop the animated value is dropped when the fade
        ' ends, so the next line after the border sets the base opacity to the target.
        MyRectangleFon.BeginAnimation(OpacityProperty, New Animation.DoubleAnimation(MyRectangleFon.Opacity, 1, TimeSpan.FromSeconds(0.2), Animation.FillBehavior.Stop))
        MyRectangleBorder.Stroke = A_FlashSolidColorBrushUI(CType(MyRectangleBorder.Stroke, SolidColorBrush).Color, Color.FromRgb(120, 120, 120), 0.4)
        MyRectangleFon.Opacity = 1
    End Sub

    'ОТВОД мыши с превью
    Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        MyRectangleFon.BeginAnimation(OpacityProperty, New Animation.DoubleAnimation(MyRectangleFon.Opacity, 0, TimeSpan.FromSeconds(0.2), Animation.FillBehavior.Stop))
        ' Leaving restores the dark border, where entering used the lighter grey 120,120,120.
        MyRectangleBorder.Stroke = A_FlashSolidColorBrushUI(CType(MyRectangleBorder.Stroke, SolidColorBrush).Color, Color.FromRgb(35, 35, 35), 0.4)
        MyRectangleFon.Opacity = 0
    End Sub

End Class
