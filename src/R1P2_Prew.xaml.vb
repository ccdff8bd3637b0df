' Builds and drives a clickable preview tile for one album, filled from the string dictionary
' MDClass.Data. The constructor sets up a fade-in storyboard for the highlight border and scales
' fixed sizes with getVSize. Init then fills text, counters, rating, favorite state and logo,
' sending UI writes through Dispatcher.Invoke, and finally shows the tile. Mouse enter and leave
' toggle the highlight, and a left click opens the full view and records a view.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Web

Public Class R1P2_Prew
    Inherits PrewEl
#If True Then 'Анимация контуров

    ''' <summary>
    ''' Runs LightBorder's opacity from 0 to 1 over half a second. With FillBehavior.Stop, the
    ''' opacity falls back to its local value when the animation ends.
    ''' </summary>
    Private ReadOnly OpacAnim As DoubleAnimation
    Private ReadOnly ColorAnim As DoubleAnimation

    Private ReadOnly SBAnim As Storyboard

#End If
    ''' <summary>
    ''' Each size set in XAML is replaced by its getVSize result, so fonts, the favorite icon and
    ''' the base width all scale by the same rule.
    ''' </summary>
    Sub New()
        InitializeComponent()

#If True Then
        SBAnim = New Storyboard()
        OpacAnim = New DoubleAnimation With {.From = 0, .To = 1, .Duration = TimeSpan.FromSeconds(0.5), .FillBehavior = FillBehavior.Stop, .EasingFunction = New QuadraticEase()}
        Storyboard.SetTarget(OpacAnim, LightBorder)
        Storyboard.SetTargetProperty(OpacAnim, New PropertyPath(Border.OpacityProperty))
        SBAnim.Children.Add(OpacAnim)

#End If

        TopDate.FontSize = getVSize(TopDate.FontSize)
        Title.FontSize = getVSize(Title.FontSize)
        Year.FontSize = getVSize(Year.FontSize)
        TrackCount.FontSize = getVSize(TrackCount.FontSize)
        Duration.FontSize = getVSize(Duration.FontSize)

        tb1.FontSize = getVSize(tb1.FontSize)

        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)

        ElBase.Width = getVSize(ElBase.Width)

    End Sub

    Public Property Logo As TCPImage
        Get
            Return LogoImage
        End Get
        Set(value As TCPImage)
            LogoImage = value
        End Set
    End Property

    ''' <summary>
    ''' Dispatcher.Invoke is synchronous, so each block finishes on the dispatcher thread before the
    ''' next step starts. Panels are only ever collapsed here and never made visible again.
    ''' </summary>
    Public Sub Init()

        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data.Item("Избранное"))

        Dispatcher.Invoke(New Action(Sub()
                                         InfoPanel.Children.Clear()
                                     End Sub))

        ' The id label is added only when this parameter equals 1. InfoPanel was cleared just
        ' before, so calling Init again does not add a second label.
        If ModFS.Parameters("in_midprshow").Value = 1 Then
            Dispatcher.Invoke(New Action(Sub()
                                             InfoPanel.Children.Add(New TextBlock With {.FontFamily = New FontFamily("Courier New"), .FontSize = getVSize(12), .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 10, 0), .Foreground = Brushes.Peru, .Text = "[id=" & MDClass.MaterialID & "]"})
                                         End Sub))
        End If

        Dispatcher.Invoke(New Action(Sub()
                                         ShowCount.CountData = MDClass.Data.Item("Просмотров")
                                         LoadCount.CountData = MDClass.Data.Item("Скачиваний")
                                         ComCount.CountData = MDClass.Data.Item("Комментариев")
                                     End Sub))

        ' Rating data is optional. Without the key, RateView is never given a material id or
        ' initialised.
        If MDClass.Data.ContainsKey("Рейтинг") Then
            RateView.MaterialID = MDClass.MaterialID
            Dispatcher.Invoke(New Action(Sub()
                                             RateView.Init(MDClass.Data.Item("Рейтинг"), MDClass.Data.Item("Проголосовало"), MDClass.Data.Item("Рейтинг свой"))
                                         End Sub))
        End If

        Dispatcher.Invoke(New Action(Sub()
                                         Title.Text = MDClass.Data.Item("Название")
                                     End Sub))

        Dispatcher.Invoke(New Action(Sub()
                                         ' The stored value is parsed with ICult as an OLE
                                         ' Automation day number and shown as day.month.year.
                                         TopDate.Text = "Последнее изменение: " & Date.FromOADate(Double.Parse(MDClass.Data.Item("Дата изменения"), ICult)).ToString("dd.MM.yyyy")
                                     End Sub))

        Dispatcher.Invoke(New Action(Sub()
                                         Year.Text = MDClass.Data.Item("Год релиза")
                                         TrackCount.Text = MDClass.Data.Item("Треков")
                                         Duration.Text = MFS_GetTimeStringFromSec(MDClass.Data.Item("Продолжительность"), 1)
                                     End Sub))

        ' These checks compare raw strings, so a track count or duration of "0" hides its panel
        ' but "00" would not.
        If String.IsNullOrEmpty(MDClass.Data.Item("Год релиза")) Then
            Dispatcher.Invoke(New Action(Sub() YearPanel.Visibility = Visibility.Collapsed))
        End If

        If MDClass.Data.Item("Треков") = "0" Then
            Dispatcher.Invoke(New Action(Sub() TrackCountPanel.Visibility = Visibility.Collapsed))
        End If

        If MDClass.Data.Item("Продолжительность") = "0" Then
            Dispatcher.Invoke(New Action(Sub() DurationPanel.Visibility = Visibility.Collapsed))
        End If

        ' Long genre text is cut to its first 80 characters and "... " is appended. For example, a
        ' 100-character value becomes 84 characters.
        If MDClass.Data.Item("Тематика").Length > 80 Then
            Dim Gen As String = MDClass.Data.Item("Тематика").Substring(0, 80) & "... "
            Dispatcher.Invoke(New Action(Sub()
                                             MGenre.Text = Gen
                                         End Sub))
        Else
            Dispatcher.Invoke(New Action(Sub()
                                             MGenre.Text = MDClass.Data.Item("Тематика")
                                         End Sub))
        End If

        ' A value of "0" means there is no logo, and a bundled placeholder image is shown instead
        ' of loading one.
        If MDClass.Data.Item("Логотип") <> "0" Then
            LogoImage.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data.Item("Код добавившего"), "Logo0", 150)
        Else
            Dispatcher.Invoke(New Action(Sub() LogoImage.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/Music/R1P2_NoLogo.png", UriKind.Relative), 0)))
        End If

        Dispatcher.Invoke(New Action(Sub() LogoImage.Cursor = Cursors.Hand))

        Dispatcher.Invoke(New Action(Sub() A_ShowUI(Me, 0.3, -1)))

    End Sub


    Private Sub R5P1_Prew_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles MyBase.MouseLeftButtonDown

        ' A click that starts on any element with a Tag is left to that element, so tagged child
        ' controls do not also open the full view.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then
            Exit Sub
        End If

        ' The full view is added to the main window's Razdel_Grid before the log entry and the
        ' view-count update.
        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull())

        Console.WriteConsole("Показ альбома '" & MDClass.Data.Item("Название") & "'", 0, 0)

        'Загрузка просмотров
        MDClass.SetViewStatistic(Dispatcher, ShowCount)

    End Sub

    ''' <summary>
    ''' The local opacity is set to 1 before the storyboard starts. The fade from 0 therefore plays,
    ''' and once it stops, FillBehavior.Stop leaves the border fully lit. The background cast
    ''' requires NoneBorder to hold a SolidColorBrush.
    ''' </summary>
    Private Sub R5P1_Prew_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles MyBase.MouseEnter
        LightBorder.Opacity = 1
        NoneBorder.Background = A_FlashSolidColorBrushUI(CType(NoneBorder.Background, SolidColorBrush).Color, Color.FromRgb(0, 0, 0), 0.5)
        NoneBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(255, 190, 0))
        SBAnim.Begin()
    End Sub

    ''' <summary>
    ''' Stopping the storyboard removes the animated value, so the local opacity of 0 takes effect
    ''' at once, even in the middle of a fade.
    ''' </summary>
    Private Sub R5P1_Prew_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles MyBase.MouseLeave
        LightBorder.Opacity = 0
        NoneBorder.Background = A_FlashSolidColorBrushUI(CType(NoneBorder.Background, SolidColorBrush).Color, Color.FromRgb(15, 15, 15), 0.5)
        NoneBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(68, 68, 68))
        SBAnim.Stop()
    End Sub

End Class
