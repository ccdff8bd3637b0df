''' <summary>
''' Shows a clickable preview tile for the material held in MDClass. The constructor rescales XAML
''' sizes, and Init fills the tile from MDClass.Data, so MDClass must be set up before Init runs.
''' Init routes most UI changes through Dispatcher.Invoke. A left click opens the full view, and the
''' hover handlers shade the background.
''' </summary>
Public Class R4P5_Prew

Public Sub New()
    InitializeComponent()
    ' Sizes set in XAML are passed through getVSize so the tile scales like the rest of the
    ' interface.
    Me.ElBase.MaxWidth = getVSize(Me.ElBase.MaxWidth)

Me.Favorite.Height = getVSize(Me.Favorite.Height)
Me.Favorite.Width = getVSize(Me.Favorite.Width)
Me.MyLogo.MaxHeight = getVSize(Me.MyLogo.MaxHeight)
Me.Separ1.Width = getVSize(Me.Separ1.Width)

Me.MyName.FontSize = getVSize(Me.MyName.FontSize)

End Sub

Public Sub Init()
Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, CBool(MDClass.Data.Item("Избранное")))

' Clearing InfoPanel first stops repeated Init calls from stacking id labels.
Me.Dispatcher.Invoke(Sub()
                         InfoPanel.Children.Clear()
                     End Sub)


' The id label appears only when the parameter in_midprshow equals 1.
If Parameters("in_midprshow").Value = 1 Then
    Me.Dispatcher.Invoke(Sub()
                             InfoPanel.Children.Add(New TextBlock With {.FontFamily = New FontFamily("Courier New"), .FontSize = getVSize(12), .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 10, 0), .Foreground = Brushes.Peru, .Text = "[id=" & MDClass.MaterialID & "]"})
End Sub)
End If


Me.Dispatcher.Invoke(Sub()
                                    ShowCount.CountData = MDClass.Data.Item("Просмотров")
                                    LoadCount.CountData = MDClass.Data.Item("Скачиваний")
                                    ComCount.CountData = MDClass.Data.Item("Комментариев")
                                End Sub)
' The rating is optional in the data. Without that key, RateView is neither given an id nor
' initialised.
If MDClass.Data.ContainsKey("Рейтинг") Then
    RateView.MaterialID = MDClass.MaterialID
    Me.Dispatcher.Invoke(Sub()
                             RateView.Init(CInt(MDClass.Data.Item("Рейтинг")), CInt(MDClass.Data.Item("Проголосовало")), MDClass.Data.Item("Рейтинг свой"))
                         End Sub)
End If
Me.Dispatcher.Invoke(Sub()
                         MyName.Text = MDClass.Data.Item("Название")
                     End Sub)

' A logo value of "0" makes the tile show the bundled NoLogo image instead of loading one.
If MDClass.Data.Item("Логотип") <> "0" Then
    MyLogo.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data.Item("Код добавившего"), "Logo0", 310)
Else
    Me.Dispatcher.Invoke(Sub()
                             MyLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), 0)
                         End Sub)
End If
Me.Dispatcher.Invoke(Sub()
                         MyLogo.Cursor = Cursors.Hand
                     End Sub)
Me.Dispatcher.Invoke(Sub()
                         A_ShowUI(Me, 0.3, -1)
                     End Sub)

End Sub

Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
    ' A click whose source element carries a Tag is ignored, so it does not also open the full
    ' view.
    If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub

    ' The full view is placed on the main window's Razdel_Grid. The view is then logged and
    ' recorded through ShowCount.
    CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull)

    Console.WriteConsole("Показ видеошаблона '" & MDClass.Data.Item("Название") & "'", 0, 0)


    MDClass.SetViewStatistic(Me.Dispatcher, ShowCount)
End Sub

Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
    ' The hover highlight is dark grey, and leaving restores black.
    MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(25, 25, 25))
End Sub

Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
    MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(0, 0, 0))
End Sub
End Class
