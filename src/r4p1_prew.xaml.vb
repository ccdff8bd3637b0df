' Builds a clickable preview tile for one material from the values in MDClass.Data. The
' constructor rescales the XAML sizes through GetVSize. Init then fills the favorite control,
' counters, rating, year, title and logo, and wraps each visual change in Dispatcher.Invoke so
' that it runs on the control's UI thread. MDClass must therefore be filled before Init runs. A
' left click on an untagged area adds MDClass.CreateFull to the main window's Razdel_Grid and
' records a view, and hovering darkens or restores the background rectangle.
Imports System.Data.OleDb
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Public Class R4P1_Prew
    Inherits PrewEl

    Public Sub New()
        InitializeComponent()
        ' These lines replace the design-time values from the XAML with their GetVSize results, so
        ' they must run after InitializeComponent has created the elements.
        ElBase.MaxWidth = GetVSize(ElBase.MaxWidth)
        Favorite.Height = GetVSize(Favorite.Height)
        Favorite.Width = GetVSize(Favorite.Width)
        Year.FontSize = GetVSize(Year.FontSize)
        MyLogo.MaxHeight = GetVSize(MyLogo.MaxHeight)
        Separ1.Width = GetVSize(Separ1.Width)
        MyName.FontSize = GetVSize(MyName.FontSize)
    End Sub

    Public Sub Init()
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Избранное"))
        Me.Dispatcher.Invoke(New Action(Sub()
                                            ' The panel is emptied first so that calling Init
                                            ' again does not stack a second id label.
                                            InfoPanel.Children.Clear()
                                        End Sub))
        ' The id label in Courier New is added only when the in_midprshow parameter equals 1.
        If Parameters("in_midprshow").Value = 1 Then
            Me.Dispatcher.Invoke(New Action(Sub()
                                                Dim MyObjectID As New TextBlock With
                                            {.FontFamily = New FontFamily("Courier New"),
                                             .FontSize = GetVSize(12),
                                             .FontWeight = FontWeights.Bold,
                                             .Margin = New Thickness(0, 0, 10, 0),
                                             .Foreground = Brushes.Peru,
                                             .Text = "[id=" & MDClass.MaterialID & "]"}
                                                InfoPanel.Children.Add(MyObjectID)
                                            End Sub))
        End If


        Me.Dispatcher.Invoke(New Action(Sub()
                                            ShowCount.CountData = MDClass.Data("Просмотров")
                                            LoadCount.CountData = MDClass.Data("Скачиваний")
                                            ComCount.CountData = MDClass.Data("Комментариев")
                                        End Sub))

        ' The rating control is set up only when Data holds a rating entry, and it receives the
        ' material id before its Init call.
        If MDClass.Data.ContainsKey("Рейтинг") Then
            RateView.MaterialID = MDClass.MaterialID
            Me.Dispatcher.Invoke(New Action(Sub()
                                                RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой"))
                                            End Sub))
        End If
        Me.Dispatcher.Invoke(New Action(Sub()
                                            Year.Text = MDClass.Data("Год") & " г."
                                        End Sub))
        ' An empty original title shows the plain name. Otherwise, with a name "X" and an original
        ' title "Y", the text becomes "X", a line break, then "(Y)".
        If MDClass.Data("Оригинальное название") = "" Then
            Me.Dispatcher.Invoke(New Action(Sub()
                                                MyName.Text = MDClass.Data("Название")
                                            End Sub))
        Else
            Me.Dispatcher.Invoke(New Action(Sub()
                                                MyName.Text = MDClass.Data("Название") & vbNewLine & "(" & MDClass.Data("Оригинальное название") & ")"
                                            End Sub))
        End If
        ' A logo value of "0" selects the bundled NoLogo image, and any other value loads "Logo0"
        ' for this material and its adding user's code.
        If MDClass.Data("Логотип") <> "0" Then
            MyLogo.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Код добавившего"), "Logo0", 200)
        Else
            Me.Dispatcher.Invoke(New Action(Sub()
                                                MyLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), 0)
                                            End Sub))

        End If
        Me.Dispatcher.Invoke(New Action(Sub()
                                            MyLogo.Cursor = Cursors.Hand
                                        End Sub))

        Me.Dispatcher.Invoke(New Action(Sub()
                                            ' A_ShowUI is called last, after every field has been
                                            ' filled.
                                            A_ShowUI(Me, 0.3, -1)
                                        End Sub))
    End Sub

    Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' A click whose original source carries a Tag exits here, so tagged child elements do not
        ' open the full view.
        If DirectCast(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub
        ' The full view is added to the main window's grid, and then the showing is logged and the
        ' view is recorded through SetViewStatistic with the ShowCount counter.
        DirectCast(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull)
        Console.WriteConsole("Показ фильма '" & MDClass.Data("Название") & "'", 0, 0)
        MDClass.SetViewStatistic(Dispatcher, ShowCount)
    End Sub

    Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' The hover colour (25,25,25) is reset to black in MouseLeave.
        MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(25, 25, 25))
    End Sub

    Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(0, 0, 0))
    End Sub
End Class
