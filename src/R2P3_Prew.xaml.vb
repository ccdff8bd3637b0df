' Builds one preview card for a material: the constructor scales sizes with getVSize and writes
' rating changes back into MDClass.Data, and Init then fills the favorite mark, comment count,
' rating, date, title and text from that same dictionary before fading the card in. MDClass must
' be set before Init is called, and clicking the description opens the full view.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class R2P3_Prew
    Inherits PrewEl

    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте код инициализации после вызова InitializeComponent().
        ElBase.MaxWidth = getVSize(ElBase.MaxWidth)
        Favorite.Height = getVSize(Favorite.Height)
        Favorite.Width = getVSize(Favorite.Width)
        Year.FontSize = getVSize(Year.FontSize)
        Title.FontSize = getVSize(Title.FontSize)
        TopSepar.FontSize = getVSize(TopSepar.FontSize)
        Descr.FontSize = getVSize(Descr.FontSize)
        RateView.FontSize = getVSize(RateView.FontSize)
        ' Values are stored back as strings, so the CInt and CByte reads in Init see the user's
        ' latest vote.
        AddHandler RateView.SetRating, Sub(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte)
                                           MDClass.Data("Рейтинг") = RatingAll.ToString()
                                           MDClass.Data("Проголосовало") = CountVotes.ToString()
                                           MDClass.Data("Рейтинг свой") = RatingOwn.ToString()
                                       End Sub
    End Sub

    Public Sub Init()
        ' если материал является фаворитом
        Favorite.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, CBool(MDClass.Data("Избранное")))
        Me.Dispatcher.Invoke(Sub() ComCount.CountData = CInt(MDClass.Data("Комментариев")))    'количество комментариев

        ' Rating is optional: without the "Рейтинг" key, RateView is left uninitialized.
        If MDClass.Data.ContainsKey("Рейтинг") Then
            RateView.MaterialID = MDClass.MaterialID
            Me.Dispatcher.Invoke(Sub() RateView.Init(CInt(MDClass.Data("Рейтинг")), CInt(MDClass.Data("Проголосовало")), CByte(MDClass.Data("Рейтинг свой"))))    'количество  рейтинг
        End If

        ' The date is held as an OLE Automation number string parsed with ICult, while the month
        ' name comes from the current culture.
        Me.Dispatcher.Invoke(Sub() Year.Text = Date.FromOADate(Double.Parse(MDClass.Data("Дата изменения"), ICult)).ToString("dd MMMM yyyy"))
        Me.Dispatcher.Invoke(Sub() Title.Text = MDClass.Data("Тематика") & " № " & CStr(MDClass.MaterialID))
        Me.Dispatcher.Invoke(Sub() Descr.Text = MDClass.Data("Текст"))

        Me.Dispatcher.Invoke(Sub() A_ShowUI(Me, 0.3, -1))
    End Sub

    Private Sub RP_Prew_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Descr.MouseLeftButtonDown
        ' Clicks whose source carries a Tag are ignored, so tagged elements inside Descr do not
        ' open the full view.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing Then Exit Sub

        ' The full view is added to the main window's grid, then logged by its "Код" value and
        ' counted as viewed.
        CType(My.Application.MainWindow, MainWindow).Razdel_Grid.Children.Add(MDClass.CreateFull)
        Console.WriteConsole("Показ юмора № " & MDClass.Data("Код"), 0, 0)
        MDClass.SetViewStatistic(Me.Dispatcher, Nothing)
    End Sub

    Private Sub RP_Prew_MouseEnter(sender As Object, e As MouseEventArgs) Handles Descr.MouseEnter
        ' Hover tints the text yellow, and MouseLeave sets it back to near-white.
        Descr.Foreground = New SolidColorBrush(Color.FromRgb(245, 245, 155))
    End Sub

    Private Sub RP_Prew_MouseLeave(sender As Object, e As MouseEventArgs) Handles Descr.MouseLeave
        Descr.Foreground = New SolidColorBrush(Color.FromRgb(245, 245, 245))
    End Sub

End Class
