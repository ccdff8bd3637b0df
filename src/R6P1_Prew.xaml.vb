' A preview tile for one material. The constructor rescales its XAML sizes with getVSize. Init
' then fills the favourite control, counters, optional id label, rating, title and logo from
' MDClass.Data, sending UI changes through Dispatcher.Invoke, and finally fades the tile in. A
' click on the tile adds the full view to the main window grid, logs it and records a view. Hover
' animates the background and border colour.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class R6P1_Prew
    Inherits PrewEl
    Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks whose original source carries a Tag are ignored, so tagged child elements do not
        ' open the full view.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub

        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull())

        Console.WriteConsole("Показ изображения '" & MDClass.Data("Название") & "'", 0, 0)

        ' The tile's view counter is passed along with the dispatcher.
        MDClass.SetViewStatistic(Dispatcher, ShowCount)
    End Sub

    Public Sub New()

        InitializeComponent()

        ' Each size set in XAML is rescaled through getVSize.
        ElBase.MaxWidth = getVSize(ElBase.MaxWidth)
        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)
        MyLogo.MaxHeight = getVSize(MyLogo.MaxHeight)
        Separ1.Width = getVSize(Separ1.Width)

        MyName.FontSize = getVSize(MyName.FontSize)

        ' The background starts hidden, and mouse enter fades it in.
        MyRectangleFon.Opacity = 0
    End Sub

    Public Sub Init()
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, CBool(MDClass.Data("Избранное")))

        Dispatcher.Invoke(Sub()
                              InfoPanel.Children.Clear()
                          End Sub)

        ' The bold id label is added only when the parameter in_midprshow equals 1.
        If Parameters("in_midprshow").Value = 1 Then
            Dispatcher.Invoke(Sub()

                                  Dim Buf_TextBlock_MaterialID As New TextBlock With {
                                      .FontFamily = New FontFamily("Courier New"),
                                      .FontSize = getVSize(12),
                                      .FontWeight = FontWeights.Bold,
                                      .Margin = New Thickness(0, 0, 10, 0),
                                      .Foreground = Brushes.Peru,
                                      .Text = "[id=" & MDClass.MaterialID & "]"}

                                  InfoPanel.Children.Add(Buf_TextBlock_MaterialID)

                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              ShowCount.CountData = CInt(MDClass.Data("Просмотров"))
                              LoadCount.CountData = CInt(MDClass.Data("Скачиваний"))
                              ComCount.CountData = CInt(MDClass.Data("Комментариев"))
                          End Sub)

        ' Rating is shown only if the data has that key, and MaterialID is assigned before
        ' RateView.Init.
        If MDClass.Data.ContainsKey("Рейтинг") Then
            RateView.MaterialID = MDClass.MaterialID
            Dispatcher.Invoke(Sub()
                                  RateView.Init(CInt(MDClass.Data("Рейтинг")), CInt(MDClass.Data("Проголосовало")), CByte(MDClass.Data("Рейтинг свой")))
                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              MyName.Text = MDClass.Data("Название")
                          End Sub)

        ' A logo value of "0" selects the packaged NoLogo image instead of loading one.
        If MDClass.Data("Логотип") <> "0" Then
            MyLogo.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, CInt(MDClass.Data("Код добавившего")), "Logo0", 240)
        Else
            Dispatcher.Invoke(Sub()
                                  MyLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", System.UriKind.Relative), 0)
                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              MyLogo.Cursor = Cursors.Hand
                          End Sub)

        Dispatcher.Invoke(Sub()
                              ' The fade-in runs last, after every field has been filled.
                              A_ShowUI(Me, 0.3, -1)
                          End Sub)
    End Sub

#Region "Mouse"
    Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter

        MyRectangleFon.BeginAnimation(OpacityProperty, New Animation.DoubleAnimation(MyRectangleFon.Opacity, 1, TimeSpan.FromSeconds(0.2), Animation.FillBehavior.Stop))
        ' Each channel is Rnd()*80+100, in [100,180), which CByte rounds to between 100 and 180,
        ' so a value of 0.5 gives 140.
        MyRectangleBorder.Stroke = A_FlashSolidColorBrushUI(CType(MyRectangleBorder.Stroke, SolidColorBrush).Color, Color.FromRgb(CByte(Rnd() * 80 + 100), CByte(Rnd() * 80 + 100), CByte(Rnd() * 80 + 100)), 0.4)
        ' The animation uses FillBehavior.Stop, so setting the base value to 1 keeps the
        ' background visible once it ends.
        MyRectangleFon.Opacity = 1
    End Sub

    Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        MyRectangleFon.BeginAnimation(OpacityProperty, New Animation.DoubleAnimation(MyRectangleFon.Opacity, 0, TimeSpan.FromSeconds(0.2), Animation.FillBehavior.Stop))
        ' The border fades back to the dark grey 35,35,35.
        MyRectangleBorder.Stroke = A_FlashSolidColorBrushUI(CType(MyRectangleBorder.Stroke, SolidColorBrush).Color, Color.FromRgb(35, 35, 35), 0.4)
        ' The base value 0 stays once the stopped animation releases the property.
        MyRectangleFon.Opacity = 0
    End Sub
#End Region


End Class
