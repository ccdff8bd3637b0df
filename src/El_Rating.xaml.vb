' Shows a material's average rating as a number, a verbal grade and a colour scheme, and lets a
' signed-in user give it one to five stars once. Init takes the vote total, the vote count and the
' user's own score, and pushes them through the Rating and MyRating setters, which repaint the
' control. Each UI change in Init goes through Dispatcher.Invoke, so Init can run off the UI
' thread. The star TextBlocks in SetRPanel share hover, leave and click handlers that compare each
' star's Tag with the Tag of the star under the mouse. A click sends the vote on a thread-pool
' thread through MUC_SetRating, re-runs Init with the returned figures and raises SetRating, while
' IsLoading keeps the handlers inert during that work.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class El_Rating
    Public Property Razdel As Byte
    Public Property Podrazdel As Byte
    ''' <summary>
    ''' A value of zero makes the click handler ignore votes.
    ''' </summary>
    Public Property MaterialID As Integer
    ''' <summary>
    ''' While True, the hover, leave and click handlers do nothing; both Init and the click handler
    ''' set and clear it.
    ''' </summary>
    Public Property IsLoading As Boolean
    ''' <summary>
    ''' Raised on the thread-pool thread after a vote is accepted, with the same three figures
    ''' passed to Init, so handlers that touch UI must marshal to their own dispatcher.
    ''' </summary>
    Public Event SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte)
    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent because the named elements it resizes only exist once the
        ' XAML is loaded.
        MinWidth = getVSize(MinWidth)
        NameRating.FontSize = getVSize(NameRating.FontSize)
        NumRating.FontSize = getVSize(NumRating.FontSize)
        NumRating.MinWidth = getVSize(NumRating.MinWidth)
        SetR1.FontSize = getVSize(SetR1.FontSize)
    End Sub
    ''' <summary>
    ''' RatingAll is the sum of all votes and CountVotes their number; RatingOwn is the current
    ''' user's stars, with 0 meaning not yet voted.
    ''' </summary>
    Public Sub Init(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte)
        IsLoading = True
        Try
            ' With no votes, Rating is set to Nothing, which becomes 0 for a Single, so the setter
            ' shows "--" and the no-ratings band; the tooltip is cleared so the empty checks below
            ' choose the "first to rate" texts.
            If RatingAll = 0 Then
                ' Each Invoke is synchronous, so every tooltip step below sees the text the
                ' previous step left.
                Dispatcher.Invoke(Sub()
                                      Rating = Nothing
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      NameRating.ToolTip = ""
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      ' Average rounded to two places, e.g. 23 over 5 votes gives
                                      ' 4.6, shown as "4.6" in the excellent band.
                                      Rating = Math.Round(RatingAll / CountVotes, 2)
                                  End Sub)
                Dispatcher.Invoke(Sub()
                                      NameRating.ToolTip = "Всего проголосовало: " & CountVotes
                                  End Sub)
            End If

            If UserClient.AutorizationStatus Then
                Dispatcher.Invoke(Sub()
                                      SetRPanel.Visibility = Visibility.Visible
                                  End Sub)

                Dispatcher.Invoke(Sub()
                                      ' Repaints the first RatingOwn stars as the user's own
                                      ' score, or resets all to grey when it is 0.
                                      MyRating = RatingOwn
                                  End Sub)


                ' A Byte used as a condition is True for any nonzero score, i.e. the user has
                ' already voted.
                If RatingOwn Then

                    Dispatcher.Invoke(Sub()
                                          ' The arrow cursor signals the stars are no longer
                                          ' clickable; the click handler enforces this by checking
                                          ' MyRating.
                                          SetR1.Cursor = Windows.Input.Cursors.Arrow
                                          SetR2.Cursor = Windows.Input.Cursors.Arrow
                                          SetR3.Cursor = Windows.Input.Cursors.Arrow
                                          SetR4.Cursor = Windows.Input.Cursors.Arrow
                                          SetR5.Cursor = Windows.Input.Cursors.Arrow
                                          NameRating.ToolTip = NameRating.ToolTip.ToString & vbNewLine & "В том числе и вы :)"
                                      End Sub)

                Else

                    Dispatcher.Invoke(Sub()
                                          SetR1.Cursor = Windows.Input.Cursors.Hand
                                          SetR2.Cursor = Windows.Input.Cursors.Hand
                                          SetR3.Cursor = Windows.Input.Cursors.Hand
                                          SetR4.Cursor = Windows.Input.Cursors.Hand
                                          SetR5.Cursor = Windows.Input.Cursors.Hand
                                          ' Empty here only when RatingAll was 0 and the tooltip
                                          ' was cleared above.
                                          If String.IsNullOrEmpty(NameRating.ToolTip.ToString) Then
                                              NameRating.ToolTip = "Оцените материал первыми! :)"
                                          Else
                                              NameRating.ToolTip = NameRating.ToolTip.ToString & vbNewLine & "Вы еще не оценили этот материал."
                                          End If
                                      End Sub)

                End If

            Else

                ' For a user who is not signed in the star panel is hidden, and the tooltip only
                ' explains that signing in is needed to vote.
                Dispatcher.Invoke(Sub()
                                      SetRPanel.Visibility = Visibility.Collapsed
                                      If String.IsNullOrEmpty(NameRating.ToolTip.ToString) Then
                                          NameRating.ToolTip = "Этот материал никто не оченил..." & vbNewLine & "Для оценки необходима авторизация."
                                      Else
                                          NameRating.ToolTip = NameRating.ToolTip.ToString & vbNewLine & "Для оценки материала необходима авторизация"
                                      End If
                                  End Sub)

            End If

            ' Reached only when every step succeeded; if an exception is caught, IsLoading keeps
            ' the value True set above, so the star handlers stay inert until a later Init runs to
            ' the end.
            IsLoading = False

        Catch ex As Exception
            Console.WriteConsole("Ошибка 40: Не удалось инициализировать элемент рейтинга. Причина - " & ex.Message, 1, 0)
            ' The message is shown through the Dispatcher because Init may be running on a worker
            ' thread.
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Ошибка 40: Не удалось инициализировать элемент рейтинга. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
                              End Sub)
        End Try
    End Sub

    Private Sub SetStars_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles SetR1.MouseEnter, SetR2.MouseEnter, SetR3.MouseEnter, SetR4.MouseEnter, SetR5.MouseEnter
        ' Hover preview is only offered before the user has voted and while nothing is loading.
        If MyRating <> 0 Or IsLoading Then Exit Sub
        Dim tb As TextBlock = sender
        ' Tags are converted to Byte, so each star's Tag must hold its number; the stars compared
        ' are those in SetRPanel.
        Dim n As Byte = tb.Tag
        For Each item As TextBlock In SetRPanel.Children
            Dim s As Byte = item.Tag
            ' Lights every star up to and including the hovered one, e.g. hovering star 3 paints
            ' stars 1 to 3 orange and leaves 4 and 5 as they were.
            If s <= n Then item.Foreground = New SolidColorBrush(Color.FromRgb(255, 128, 0))
        Next
    End Sub
    Private Sub SetStars_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles SetR1.MouseLeave, SetR2.MouseLeave, SetR3.MouseLeave, SetR4.MouseLeave, SetR5.MouseLeave
        ' Resets the preview; once the user has a score, MyRating's colouring is left untouched.
        If MyRating = 0 And Not IsLoading Then
            SetR1.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR2.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR3.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR4.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR5.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
        End If
    End Sub
    Private Sub SetStars_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles SetR1.MouseLeftButtonDown, SetR2.MouseLeftButtonDown, SetR3.MouseLeftButtonDown, SetR4.MouseLeftButtonDown, SetR5.MouseLeftButtonDown
        ' Ignores clicks after voting, during loading, or when no material is set.
        If MyRating <> 0 Or IsLoading Or MaterialID = 0 Then Exit Sub
        If Not UserClient.AutorizationStatus Then
            GlobalMessageEl.ShowMessage("Для оценки материалов необходима авторизация! Зарегистрируйтесь или выполните вход :)", "Информация FS Visio", 2, 0, "", 0)
            Exit Sub
        End If
        ' No caller sets Razdel and Podrazdel: they are taken as El_RatingStars takes them.
        Dim Host = El_RatingStars.HostMaterial(Me)
        If Host IsNot Nothing Then Razdel = Host.Razdel : Podrazdel = Host.Podrazdel
        ' Set before the request so repeated clicks and hover changes are blocked until the worker
        ' finishes.
        IsLoading = True
        Dim tb As TextBlock = sender
        Dim n As Byte = tb.Tag
        ' Marks the chosen score at once, stars up to the clicked one in bronze and the rest dark,
        ' while the request is in flight.
        For Each item As TextBlock In SetRPanel.Children
            Dim s As Byte = item.Tag
            If s <= n Then
                item.Foreground = New SolidColorBrush(Color.FromRgb(174, 115, 56))
            Else
                item.Foreground = New SolidColorBrush(Color.FromRgb(100, 100, 100))
            End If
        Next
        ThreadPool.QueueUserWorkItem(Sub()
                                         ' The Dispatcher is handed over along with the section,
                                         ' subsection, material id and chosen score n.
                                         Dim res As Concurrent.ConcurrentDictionary(Of String, String) = MUC_SetRating(Dispatcher, Razdel, Podrazdel, MaterialID, 0, n)
                                         ' An empty result counts as failure: Init is skipped,
                                         ' MyRating stays 0, and once IsLoading clears the next
                                         ' mouse leave greys the stars so the user can try again.
                                         If res.Count Then
                                             ' The dictionary values are strings converted
                                             ' implicitly to the Integer and Byte parameters; Init
                                             ' dispatches its own UI work, so calling it from this
                                             ' worker thread works.
                                             Init(res("Рейтинг"), res("Проголосовало"), res("Рейтинг свой"))
                                             RaiseEvent SetRating(res("Рейтинг"), res("Проголосовало"), res("Рейтинг свой"))
                                         End If
                                         ' Cleared here too so a failed request does not leave the
                                         ' control locked.
                                         IsLoading = False
                                     End Sub)
    End Sub
    Private _Rating As Single
    ''' <summary>
    ''' The setter touches UI elements and brushes, so it must run on the UI thread; Init calls it
    ''' only inside Dispatcher.Invoke.
    ''' </summary>
    Property Rating As Single
        Get
            Return _Rating
        End Get
        Set(value As Single)
            _Rating = value
            If value > 0 Then
                ' One decimal with a dot whatever the culture, e.g. 3.67 is shown as "3.7".
                NumRating.Text = Math.Round(value, 1).ToString.Replace(",", ".")
            Else
                NumRating.Text = "--"
            End If
            ' Bands are checked from the top down and the first match wins, so 4.5 is excellent
            ' while 4.49, which Init's two-place rounding can produce, falls in the very good band
            ' though it displays as "4.5".
            Select Case value
                Case Is > 4.49F
                    NameRating.Text = "ОТЛИЧНО"
                    ' Each band recolours the same gradient stops, so the brushes in the XAML must
                    ' be LinearGradientBrush with at least five stops on FonR.Fill and two on
                    ' SeparR.Fill and FonR.Stroke.
                    CType(FonBR.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(0, 81, 85)
                    CType(SeparR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 232, 255)
                    CType(FonR.Stroke, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 255, 220)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(39, 162, 151)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(48, 60, 65)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(48, 53, 56)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(4).Color = Color.FromRgb(94, 183, 187)

                Case Is > 3.99F
                    NameRating.Text = "ОЧЕНЬ ХОРОШО"
                    CType(FonBR.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(0, 85, 54)
                    CType(SeparR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 255, 128)
                    CType(FonR.Stroke, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 255, 116)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(39, 162, 112)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(48, 65, 58)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(48, 56, 53)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(4).Color = Color.FromRgb(94, 187, 124)

                Case Is > 3.49F
                    NameRating.Text = "ХОРОШО"
                    CType(FonBR.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(10, 85, 0)
                    CType(SeparR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(23, 250, 0)
                    CType(FonR.Stroke, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 250, 23)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(39, 162, 112)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(49, 65, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(48, 56, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(4).Color = Color.FromRgb(94, 187, 124)

                Case Is > 2.99F
                    NameRating.Text = "НОРМАЛЬНО"
                    CType(FonBR.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(54, 85, 0)
                    CType(SeparR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(174, 250, 0)
                    CType(FonR.Stroke, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(185, 250, 0)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(123, 162, 39)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(57, 65, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(52, 56, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(4).Color = Color.FromRgb(153, 187, 94)

                Case Is > 2.49F
                    NameRating.Text = "ПОСРЕДСТВЕННО"
                    CType(FonBR.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(73, 85, 0)
                    CType(SeparR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(220, 250, 0)
                    CType(FonR.Stroke, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(243, 250, 0)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(145, 162, 39)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(61, 65, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(54, 56, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(4).Color = Color.FromRgb(183, 187, 94)

                Case Is > 1.99F
                    NameRating.Text = "ПЛОХО"
                    CType(FonBR.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(85, 62, 0)
                    CType(SeparR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(250, 185, 0)
                    CType(FonR.Stroke, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(250, 209, 0)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(162, 134, 39)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(65, 60, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(56, 54, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(4).Color = Color.FromRgb(187, 158, 94)

                Case Is > 1.49F
                    NameRating.Text = "ОЧЕНЬ ПЛОХО"
                    CType(FonBR.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(85, 39, 0)
                    CType(SeparR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(250, 104, 0)
                    CType(FonR.Stroke, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(255, 115, 0)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(162, 89, 39)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(65, 55, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(56, 51, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(4).Color = Color.FromRgb(187, 128, 94)

                Case Is >= 1.0F
                    NameRating.Text = "УЖАСНО"
                    CType(FonBR.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(85, 0, 0)
                    CType(SeparR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(255, 46, 0)
                    CType(FonR.Stroke, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(255, 0, 0)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(162, 39, 39)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(65, 48, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(56, 48, 48)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(4).Color = Color.FromRgb(187, 94, 94)

                ' Covers every value below 1, including the 0 set when there are no votes.
                Case Else
                    NameRating.Text = "НЕТ ОЦЕНОК"
                    CType(FonBR.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(85, 85, 85)
                    CType(SeparR.Fill, LinearGradientBrush).GradientStops(1).Color = Colors.White
                    CType(FonR.Stroke, LinearGradientBrush).GradientStops(1).Color = Colors.White
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(162, 162, 162)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(65, 65, 65)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(56, 56, 56)
                    CType(FonR.Fill, LinearGradientBrush).GradientStops(4).Color = Color.FromRgb(187, 187, 187)
            End Select
        End Set
    End Property
    Private _MyRating As Byte
    ''' <summary>
    ''' Holds the user's own score, 0 when they have not voted; the handlers treat any nonzero value
    ''' as already voted.
    ''' </summary>
    Property MyRating As Byte
        Get
            Return _MyRating
        End Get
        Set(value As Byte)
            _MyRating = value
            ' All stars are greyed first so a lower new score leaves no stale highlight.
            SetR1.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR2.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR3.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR4.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR5.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            If value > 0 Then
                ' Colours the first value children of SetRPanel cyan, e.g. 4 paints the first four
                ' stars, which relies on the panel's child order matching the star numbers.
                For n = 0 To value - 1
                    CType(SetRPanel.Children(n), TextBlock).Foreground = New SolidColorBrush(Color.FromRgb(0, 216, 216))
                Next
            End If
        End Set
    End Property
End Class
