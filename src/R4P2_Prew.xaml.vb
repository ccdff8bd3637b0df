' Builds a preview tile for one material and fills its labels, counters, rating, logo and favorite
' toggle from the MDClass data dictionary. The constructor picks a random bright frame color and
' rescales the markup sizes through getVSize. Init must run next to fill in the content, and it
' also darkens that same color for the hover fill. Most UI changes in Init are wrapped in
' Dispatcher.Invoke. A left click on an untagged part of the tile opens the full view from
' MDClass.CreateFull and records a view.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class R4P2_Prew : Inherits PrewEl
    ''' <summary>
    ''' Red, green and blue of the tile's random color, kept so the hover fill can reuse a darker
    ''' shade of the frame color.
    ''' </summary>
    Private myRndColorFill() As Byte
    Sub New()
        ' Этот вызов является обязательным.
        InitializeComponent()
        ReDim myRndColorFill(2)
        ' Each channel falls in 50..250, so the color is never close to black or white; the Double
        ' is rounded when it is stored in the Byte.
        myRndColorFill(0) = Rnd() * 200 + 50
        myRndColorFill(1) = Rnd() * 200 + 50
        myRndColorFill(2) = Rnd() * 200 + 50
        ' Only gradient stops 0 and 2 get the random color, and the middle stop keeps its markup
        ' value.
        CType(MyRectangle.Stroke, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(myRndColorFill(0), myRndColorFill(1), myRndColorFill(2))
        CType(MyRectangle.Stroke, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(myRndColorFill(0), myRndColorFill(1), myRndColorFill(2))
        ' Fixed widths, heights and font sizes from the markup all pass through getVSize, so the
        ' whole tile is rescaled the same way.
        ElBase.MaxWidth = getVSize(ElBase.MaxWidth)
        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)
        Year.FontSize = getVSize(Year.FontSize)
        MyLogo.MaxHeight = getVSize(MyLogo.MaxHeight)
        Separ1.Width = getVSize(Separ1.Width)
        MyName.FontSize = getVSize(MyName.FontSize)
    End Sub


    ''' <summary>
    ''' Инициализация информации в превью
    ''' </summary>
    Public Sub Init()
        ' Dividing by ten turns the bright frame color into a dark shade for the hover fill, e.g.
        ' 200 becomes 20. The stroke keeps the bright color set in the constructor. Each call to
        ' Init divides again.
        myRndColorFill(0) /= 10
        myRndColorFill(1) /= 10
        myRndColorFill(2) /= 10

        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Избранное"))

        Dispatcher.Invoke(Sub()
                              InfoPanel.Children.Clear()
                          End Sub)
        ' The id label is added only when the in_midprshow parameter equals 1.
        If Parameters("in_midprshow").Value = 1 Then
            Dispatcher.Invoke(Sub()
                                  InfoPanel.Children.Add(New TextBlock With {
                                  .FontFamily = New FontFamily("Courier New"),
                                  .FontSize = getVSize(12.0),
                                  .FontWeight = Windows.FontWeights.Bold,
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


        ' RateView is filled only when the data holds a rating; otherwise it is left untouched.
        If MDClass.Data.ContainsKey("Рейтинг") Then
            RateView.MaterialID = MDClass.MaterialID
            Dispatcher.Invoke(Sub()
                                  RateView.Init(MDClass.Data("Рейтинг"), MDClass.Data("Проголосовало"), MDClass.Data("Рейтинг свой"))
                              End Sub)
        End If
        Dispatcher.Invoke(Sub()
                              Year.Text = MDClass.Data("Год") & " г."
                          End Sub)

        ' When an original title exists, it goes on a second line in parentheses under the main
        ' title.
        If MDClass.Data("Оригинальное название") = "" Then
            Dispatcher.Invoke(Sub()
                                  MyName.Text = MDClass.Data("Название")
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  MyName.Text = MDClass.Data("Название") & vbNewLine & "(" & MDClass.Data("Оригинальное название") & ")"
                              End Sub)
        End If
        ' A logo value of "0" means no logo, so the bundled NoLogo image is shown instead of
        ' loading Logo0 at size 200.
        If MDClass.Data("Логотип") <> "0" Then
            MyLogo.LoadImage(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, MDClass.Data("Код добавившего"), "Logo0", 200)
        Else
            Dispatcher.Invoke(Sub()
                                  MyLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), 0)
                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              MyLogo.Cursor = Cursors.Hand
                          End Sub)

        ' This call comes last, after all the content has been set.
        Dispatcher.Invoke(Sub()
                              A_ShowUI(Me, 0.3, -1)
                          End Sub)
    End Sub

    Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks on elements that carry a Tag are left to those elements, so only the untagged
        ' parts of the tile open the full view.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Return
        ' The full view is placed in the main window's Razdel_Grid. SetViewStatistic then receives
        ' ShowCount along with the Dispatcher.
        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull)
        ModFS.Console.WriteConsole("Показ мультфильма '" & MDClass.Data("Название") & "'", 0, 0)
        MDClass.SetViewStatistic(Dispatcher, ShowCount)
    End Sub


    Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' The hover fill uses the shade darkened by Init. Before Init runs, it would still be the
        ' bright frame color.
        MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(myRndColorFill(0), myRndColorFill(1), myRndColorFill(2)))
    End Sub

    Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        ' Leaving the tile restores the black fill.
        MyRectangle.Fill = New SolidColorBrush(Color.FromRgb(0, 0, 0))
    End Sub
End Class
