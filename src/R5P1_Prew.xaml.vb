' A preview card for one program entry, filled from `MDClass.Data` values looked up by Russian
' field names. The constructor builds a half-second fade-in for LightBorder and scales the XAML
' sizes with getVSize. Init fills in the favorite state, an optional id label, counters, rating,
' date, title, a shortened description, the license and the logo, then shows the card. Its UI
' writes go through Dispatcher.Invoke. Hovering raises and highlights the card. A click opens the
' full view by adding `MDClass.CreateFull()` to the main window's Razdel_Grid and records a view.
Imports System.Windows.Media.Animation

'''<summary>
''' Логика взаимодействия для R5P1_Prew.xaml
'''</summary>
Partial Public Class R5P1_Prew
    Inherits PrewEl

    Dim OpacAnim As DoubleAnimation
    Dim ColorAnim As DoubleAnimation
    Dim SBAnim As Storyboard
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        SBAnim = New Storyboard
        ' With FillBehavior.Stop, Opacity goes back to its local value when the animation ends.
        ' MouseEnter sets that local value to 1 first, so the glow stays visible.
        OpacAnim = New DoubleAnimation With {.From = 0, .To = 1, .Duration = TimeSpan.FromSeconds(0.5), .FillBehavior = FillBehavior.Stop}
        OpacAnim.EasingFunction = New QuadraticEase
        Storyboard.SetTarget(OpacAnim, LightBorder)
        Storyboard.SetTargetProperty(OpacAnim, New PropertyPath(OpacityProperty))
        SBAnim.Children.Add(OpacAnim)
        ' Each size declared in XAML is used as the base and scaled once, here in the constructor.
        TopDate.FontSize = getVSize(TopDate.FontSize)
        Title.FontSize = getVSize(Title.FontSize)
        Descr.FontSize = getVSize(Descr.FontSize)
        Ptype.FontSize = getVSize(Ptype.FontSize)

        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)
        ElBase.Width = getVSize(ElBase.Width)
    End Sub

    Public Sub Init()
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, CBool(MDClass.Data("Избранное")))
        Dispatcher.Invoke(Sub()
                              InfoPanel.Children.Clear()
                          End Sub)
        ' The id label is shown only when this parameter equals 1.
        If ModFS.Parameters("in_midprshow").Value = 1 Then
            Dispatcher.Invoke(Sub()
                                  Dim MIDElement = New TextBlock With {
                                                .FontFamily = New FontFamily("Courier New"),
                                                .FontSize = getVSize(12),
                                                .FontWeight = FontWeights.Bold,
                                                .Margin = New Thickness(0, 0, 10, 0),
                                                .Foreground = Brushes.Peru,
                                                .Text = "[id=" & MDClass.MaterialID & "]"
                                             }
                                  InfoPanel.Children.Add(MIDElement)
                              End Sub)
        End If
        Dispatcher.Invoke(Sub()
                              ' CInt throws if a stored count is not numeric text.
                              ShowCount.CountData = CInt(MDClass.Data("Просмотров"))
                              LoadCount.CountData = CInt(MDClass.Data("Скачиваний"))
                              ComCount.CountData = CInt(MDClass.Data("Комментариев"))
                          End Sub)
        ' Rating data is optional. When the key is missing, RateView is neither given the id nor
        ' initialised.
        If MDClass.Data.ContainsKey("Рейтинг") Then
            RateView.MaterialID = MDClass.MaterialID
            Dispatcher.Invoke(Sub()
                                  RateView.Init(CInt(MDClass.Data("Рейтинг")), CInt(MDClass.Data("Проголосовало")), CByte(MDClass.Data("Рейтинг свой")))
                              End Sub)
        End If
        Dispatcher.Invoke(Sub()
                              ' The stored value is an OLE Automation date number parsed with
                              ' ModFS.ICult. The month name comes from the current culture.
                              TopDate.Text = DateTime.FromOADate(Double.Parse(MDClass.Data("Дата изменения"), ModFS.ICult)).ToString("dd MMMM yyyy")
                          End Sub)
        Dispatcher.Invoke(Sub()
                              Title.Text = MDClass.Data("Название")
                          End Sub)

        ' A 200-character description shows its first 150 characters, then "... ", a line break
        ' and ">>> подробнее". A text of exactly 150 characters is shown whole.
        If MDClass.Data("Описание").Length > 150 Then
            Dim LocDesc = MDClass.Data("Описание").Substring(0, 150) & "... " & vbCrLf & ">>> подробнее"
            Dispatcher.Invoke(Sub()
                                  Descr.Text = LocDesc
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Descr.Text = MDClass.Data("Описание")
                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              ProgramType = MDClass.Data("Лицензия")
                          End Sub)
        ' "0" marks an entry with no logo, which gets the bundled placeholder image instead.
        If MDClass.Data("Логотип") <> "0" Then
            LogoImage.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, CInt(MDClass.Data("Код добавившего")), "Logo0", 150)
        Else
            Dispatcher.Invoke(Sub()
                                  LogoImage.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/Soft/R5P1_NoLogo.png", UriKind.Relative), 0)
                              End Sub)
        End If
        Dispatcher.Invoke(Sub()
                              LogoImage.Cursor = Cursors.Hand
                          End Sub)
        Dispatcher.Invoke(Sub()
                              A_ShowUI(Me, 0.3, -1)
                          End Sub)
    End Sub

    Private Sub R5P1_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks whose original element has a Tag are ignored, so tagged child controls don't also
        ' open the full view.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Return
        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull())
        ModFS.Console.WriteConsole("Показ программы '" & MDClass.Data("Название") & "'", 0, 0)
        MDClass.SetViewStatistic(Dispatcher, ShowCount)
    End Sub

    Private Sub R5P1_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' Z-index 1 draws the hovered card over its neighbors, and MouseLeave sets it back to 0.
        Panel.SetZIndex(Me, 1)
        Me.LightBorder.Opacity = 1
        NoneBorder.Background = A_FlashSolidColorBrushUI(CType(NoneBorder.Background, SolidColorBrush).Color, Color.FromRgb(0, 0, 0), 0.5)
        NoneBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(50, 114, 255))
        SBAnim.Begin()
    End Sub

    Private Sub R5P1_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Panel.SetZIndex(Me, 0)
        LightBorder.Opacity = 0
        NoneBorder.Background = A_FlashSolidColorBrushUI(CType(NoneBorder.Background, SolidColorBrush).Color, Color.FromRgb(15, 15, 15), 0.5)
        NoneBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(68, 68, 68))
        ' Stopping removes the animation, so the local Opacity of 0 set above takes effect.
        SBAnim.Stop()
    End Sub

    Public Property ProgramType As String
        Get
            ' Removes the brackets and every space, so "[ open source ]" reads back as
            ' "opensource" and "[ ??? ]" as "???".
            Return Ptype.Text.Replace("[", "").Replace("]", "").Replace(" ", "")
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                Ptype.Text = "[ ??? ]"
            Else
                Ptype.Text = "[ " & value.ToLower & " ]"
            End If
            ' `If(value, "")` keeps ToLower safe on Nothing, and the match ignores case.
            ' "Freeware" is shown as "[ freeware ]" in green, and unknown or empty values are
            ' gray.
            Select Case If(value, "").ToLower
                Case "freeware"
                    Ptype.Foreground = New SolidColorBrush(Color.FromRgb(0, 220, 0))
                Case "shareware"
                    Ptype.Foreground = New SolidColorBrush(Color.FromRgb(220, 130, 0))
                Case "open source"
                    Ptype.Foreground = New SolidColorBrush(Color.FromRgb(0, 220, 220))
                Case "commercial"
                    Ptype.Foreground = New SolidColorBrush(Color.FromRgb(220, 0, 0))
                Case Else
                    Ptype.Foreground = New SolidColorBrush(Color.FromRgb(130, 130, 130))
            End Select
        End Set
    End Property

End Class
