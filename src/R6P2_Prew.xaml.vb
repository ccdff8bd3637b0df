' Builds a WPF preview tile for one material, filled from the MDClass.Data dictionary, which is
' looked up by Russian keys. The constructor scales element sizes through getVSize. Init then
' fills the favorite marker, the optional id label, the counters, the rating, the title and the
' logo, and finally fades the tile in. Most UI writes in Init go through Dispatcher.Invoke, so
' Init can be called from a non-UI thread. A click opens the full view and records a view, and
' hovering animates the background and border.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Class R6P2_Prew : Inherits PrewEl
#Region "Инициализация"
    Public Sub New()
        InitializeComponent()
        ElBase.MaxWidth = getVSize(ElBase.MaxWidth)
        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)
        MyLogo.MaxHeight = getVSize(MyLogo.MaxHeight)
        Separ1.Width = getVSize(Separ1.Width)
        MyName.FontSize = getVSize(MyName.FontSize)
        ' The background starts hidden and only fades in while the mouse is over the tile.
        MyRectangleFon.Opacity = 0
    End Sub
#End Region
#Region "Загрузка данных"
    Public Sub Init()
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Избранное"))
        'id материала
        Dispatcher.Invoke(Sub() InfoPanel.Children.Clear())
        ' The "[id=…]" label is added only when this parameter equals 1; the panel is cleared
        ' first so repeated Init calls do not stack labels.
        If Parameters("in_midprshow").Value = 1 Then
            Dispatcher.Invoke(Sub()
                                  InfoPanel.Children.Add(New TextBlock With {
                                      .FontFamily = New FontFamily("Courier New"),
                                      .FontSize = getVSize(12),
                                      .FontWeight = FontWeights.Bold,
                                      .Margin = New Thickness(0, 0, 10, 0),
                                      .Foreground = Brushes.Peru,
                                      .Text = "[id=" & MDClass.MaterialID & "]"
                                      })
                              End Sub)
        End If
        Dispatcher.Invoke(Sub()
                              ShowCount.CountData = MDClass.Data("Просмотров")
                              LoadCount.CountData = MDClass.Data("Скачиваний")
                              ComCount.CountData = MDClass.Data("Комментариев")
                          End Sub)
        ' Rating data is optional, so it is read only when present, while views, downloads,
        ' comments and the title are read without a key check.
        If MDClass.Data.ContainsKey("Рейтинг") Then
            RateView.MaterialID = MDClass.MaterialID
            Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
        End If
        Dispatcher.Invoke(Sub() MyName.Text = MDClass.Data("Название"))
        ' A logo value of "0" means there is no logo, so a bundled placeholder is shown instead of
        ' loading an image.
        If MDClass.Data("Логотип") = "0" Then
            Dispatcher.Invoke(Sub() MyLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), 0))
        Else
            MyLogo.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Код добавившего"), "Logo0", 240)
        End If
        Dispatcher.Invoke(Sub() MyLogo.Cursor = Cursors.Hand)
        Dispatcher.Invoke(Sub() A_ShowUI(Me, 0.3, -1))
    End Sub
#End Region
#Region "Действия в превью"
    Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Any element carrying a Tag blocks opening the full view, not only the star.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub 'Чтобы звезда не срабатывала
        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull)
        Console.WriteConsole("Показ графики '" & MDClass.Data("Название") & "'", 0, 0)
        MDClass.SetViewStatistic(Dispatcher, ShowCount)
    End Sub
    Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        MyRectangleFon.BeginAnimation(OpacityProperty, New DoubleAnimation(MyRectangleFon.Opacity, 1, TimeSpan.FromSeconds(0.2), FillBehavior.Stop))
        ' Each channel is Rnd()*80+100, so it lies between 100 and just under 180; for example,
        ' Rnd 0.5 gives 140.
        MyRectangleBorder.Stroke = A_FlashSolidColorBrushUI(CType(MyRectangleBorder.Stroke, SolidColorBrush).Color, Color.FromRgb(CByte(Rnd() * 80 + 100), CByte(Rnd() * 80 + 100), CByte(Rnd() * 80 + 100)), 0.4)
        ' FillBehavior.Stop releases the animated value when the animation ends, so the base value
        ' is set to the target to keep the tile from snapping back.
        MyRectangleFon.Opacity = 1
    End Sub
    Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        MyRectangleFon.BeginAnimation(OpacityProperty, New DoubleAnimation(MyRectangleFon.Opacity, 0, TimeSpan.FromSeconds(0.2), FillBehavior.Stop))
        MyRectangleBorder.Stroke = A_FlashSolidColorBrushUI(CType(MyRectangleBorder.Stroke, SolidColorBrush).Color, Color.FromRgb(35, 35, 35), 0.4)
        MyRectangleFon.Opacity = 0
    End Sub
#End Region

End Class
