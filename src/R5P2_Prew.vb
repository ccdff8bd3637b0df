' A preview card that shows one material's data from MDClass.Data and reacts to hover and click.
' The constructor builds a half-second LightBorder fade storyboard and scales fonts and sizes with
' getVSize. Init reads MDClass and writes to controls through Dispatcher.Invoke, so it can be
' called from a non-UI thread, then fades the card in. Hovering raises the card and plays the
' highlight, and leaving undoes both. A click on an untagged area opens the full view and records
' a view.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class R5P2_Prew
    Inherits PrewEl

    ''' <summary>
    ''' FillBehavior.Stop hands Opacity back to its local value when the fade ends. MouseEnter sets
    ''' that value to 1 first, so the border stays lit after the 0 to 1 fade.
    ''' </summary>
    Private OpacAnim As New DoubleAnimation With {
        .From = 0,
        .[To] = 1,
        .Duration = TimeSpan.FromSeconds(0.5),
        .FillBehavior = FillBehavior.Stop,
        .EasingFunction = New QuadraticEase
    }

    Private SBAnim As New Storyboard

    Sub New()

        ' Этот вызов является обязательным.
        InitializeComponent()

        ' The target is set here rather than in markup, after InitializeComponent has created
        ' LightBorder.
        Storyboard.SetTarget(OpacAnim, LightBorder)
        Storyboard.SetTargetProperty(OpacAnim, New PropertyPath(OpacityProperty))

        SBAnim.Children.Add(OpacAnim)

        'Настройка шрифтов

        TopDate.FontSize = getVSize(TopDate.FontSize)
        ' Each size read from the markup is passed through getVSize so the card scales with the
        ' rest of the UI.
        Title.FontSize = getVSize(Title.FontSize)
        Descr.FontSize = getVSize(Descr.FontSize)
        RepackFrom.FontSize = getVSize(RepackFrom.FontSize)

        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)

        ElBase.Width = getVSize(ElBase.Width)

    End Sub

    Sub Init()
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Избранное"))

        ' Clearing first keeps repeated Init calls from stacking extra id labels.
        Dispatcher.Invoke(Sub() InfoPanel.Children.Clear())

        ' The debug id label appears only when this parameter equals exactly 1.
        If Parameters("in_midprshow").Value = 1 Then
            Dispatcher.Invoke(Sub()
                                  Dim id As New TextBlock With {
                                      .FontFamily = New FontFamily("Courier New"),
                                      .FontSize = getVSize(12),
                                      .FontWeight = FontWeights.Bold,
                                      .Margin = New Thickness(0, 0, 10, 0),
                                      .Foreground = Brushes.Peru,
                                      .Text = "[id=" & MDClass.MaterialID & "]"
                                  }

                                  InfoPanel.Children.Add(id)

                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              ShowCount.CountData = MDClass.Data("Просмотров")
                              LoadCount.CountData = MDClass.Data("Скачиваний")
                              ComCount.CountData = MDClass.Data("Комментариев")
                          End Sub)

        If MDClass.Data.ContainsKey("Рейтинг") Then
            RateView.MaterialID = MDClass.MaterialID
            Dispatcher.Invoke(Sub() RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой")))
        End If

        ' The stored value is an OLE Automation date held as text and parsed with ICult. It is
        ' shown as day, full month name and year.
        Dispatcher.Invoke(Sub() TopDate.Text = Date.FromOADate(Double.Parse(MDClass.Data("Дата изменения"), ICult)).ToString("dd MMMM yyyy"))

        Dispatcher.Invoke(Sub() Title.Text = MDClass.Data("Название"))

        ' A 200-character description becomes its first 150 characters plus "... ", a line break
        ' and the "more" hint. One of exactly 150 characters is shown whole.
        If MDClass.Data("Описание").Length > 150 Then
            Dim descrText = MDClass.Data("Описание").Substring(0, 150) & "... " & vbCrLf & ">>> подробнее"
            Dispatcher.Invoke(Sub() Descr.Text = descrText)
        Else
            Dispatcher.Invoke(Sub() Descr.Text = MDClass.Data("Описание"))
        End If

        Dispatcher.Invoke(Sub() RepackFromData = MDClass.Data("Сборка от"))

        ' A logo value of "0" means no logo, so the bundled placeholder is shown instead of
        ' loading one.
        If MDClass.Data("Логотип") <> "0" Then
            LogoImage.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Код добавившего"), "Logo0", 150)
        Else
            Dispatcher.Invoke(Sub() LogoImage.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/Soft/R5P1_NoLogo.png", UriKind.Relative), 0))
        End If
        Dispatcher.Invoke(Sub() LogoImage.Cursor = Cursors.Hand)

        Dispatcher.Invoke(Sub() A_ShowUI(Me, 0.3))

    End Sub

    Private Sub Prew_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks whose original source carries a Tag are left to that element, and only untagged
        ' parts of the card open the full view.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub

        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull())
        Console.WriteConsole($"Показ образа '{MDClass.Data("Название")}'", 0)

        MDClass.SetViewStatistic(Dispatcher, ShowCount)
    End Sub

    Private Sub Prew_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
        ' Z-index 1 draws the hovered card above its neighbours, and MouseLeave puts it back to 0.
        Panel.SetZIndex(Me, 1)
        LightBorder.Opacity = 1
        NoneBorder.Background = A_FlashSolidColorBrushUI(CType(NoneBorder.Background, SolidColorBrush).Color, Color.FromRgb(0, 0, 0), 0.5)
        NoneBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(70, 225, 255))

        SBAnim.Begin()
    End Sub

    Private Sub Prew_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
        Panel.SetZIndex(Me, 0)
        LightBorder.Opacity = 0
        NoneBorder.Background = A_FlashSolidColorBrushUI(CType(NoneBorder.Background, SolidColorBrush).Color, Color.FromRgb(15, 15, 15), 0.5)
        NoneBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(68, 68, 68))

        SBAnim.Stop()
    End Sub

    Property RepackFromData As String
        Get
            ' The getter strips the three-character "by " prefix added by the setter, so "by Foo"
            ' gives "Foo". Text shorter than three characters gives "".
            Return If(RepackFrom.Text.Length >= 3, RepackFrom.Text.Substring(3), "")
        End Get
        Set(value As String)

            If String.IsNullOrEmpty(value) Then
                RepackFrom.Text = ""
            Else
                RepackFrom.Text = "by " & value
            End If

            ' If(value, "") keeps ToLower from failing on Nothing. "Microsoft" in any letter case
            ' gets blue, and everything else gets grey.
            Select Case If(value, "").ToLower
                Case "microsoft"
                    RepackFrom.Foreground = New SolidColorBrush(Color.FromRgb(0, 110, 220))
                Case Else
                    RepackFrom.Foreground = New SolidColorBrush(Color.FromRgb(174, 174, 174))
            End Select
        End Set
    End Property

End Class
