' A five-star rating control shows a material's average rating, lets a signed-in user cast one
' vote, and then shows that user's own vote. Hovering previews a vote by colouring stars up to the
' hovered one, and leaving restores the average through the Rating setter. A click sets IsLoading,
' paints the chosen stars and sends the vote from a thread-pool worker. The server's answer goes
' through Init, which moves UI changes onto the Dispatcher, and is then raised again as SetRating.
' Stars are matched to values by their Tag, which must convert to Byte.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class El_RatingStars

    ''' <summary>
    ''' The average shown in stars: a star is lit when its Tag is at most this value, so 3.4 lights
    ''' stars 1 to 3.
    ''' </summary>
    Private _Rating As Single
    ''' <summary>
    ''' The user's own vote, with 0 meaning none; any nonzero value turns off hovering and clicking.
    ''' </summary>
    Private _MyRating As Byte

    Private Sub SetStars_MouseEnter(sender As Object, e As MouseEventArgs) Handles SetR1.MouseEnter, SetR2.MouseEnter, SetR3.MouseEnter, SetR4.MouseEnter, SetR5.MouseEnter
        ' The preview only colours stars up to the hovered one; the leave handler repaints all of
        ' them first, so moving down from star 4 to star 2 leaves no stale colour.
        If MyRating <> 0 Or IsLoading Or OnlyView Then Exit Sub
        Dim Rate As Byte = CType(CType(sender, TextBlock).Tag, Byte)
        For Each StarItem As TextBlock In SetRPanel.Children
            If CType(StarItem.Tag, Byte) <= Rate Then
                StarItem.Foreground = New SolidColorBrush(Color.FromRgb(255, 128, 0))
            End If
        Next
    End Sub

    Private Sub SetStars_MouseLeave(sender As Object, e As MouseEventArgs) Handles SetR1.MouseLeave, SetR2.MouseLeave, SetR3.MouseLeave, SetR4.MouseLeave, SetR5.MouseLeave
        If MyRating <> 0 Or IsLoading Or OnlyView Then Exit Sub
        ' Assigning Rating to itself runs its setter, which repaints every star from the stored
        ' average and undoes the hover colours.
        Rating = Rating
    End Sub

    Public Event SetRating(ByVal RatingAll As Integer, ByVal CountVotes As Integer, ByVal RatingOwn As Byte)

    Private Sub SetStars_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SetR1.MouseLeftButtonDown, SetR2.MouseLeftButtonDown, SetR3.MouseLeftButtonDown, SetR4.MouseLeftButtonDown, SetR5.MouseLeftButtonDown
        ' A MaterialID of 0 means there is nothing to rate.
        If MaterialID = 0 Or MyRating <> 0 Or IsLoading Or OnlyView Then Exit Sub
        If Not UserClient.AutorizationStatus Then
            GlobalMessageEl.ShowMessage("Для оценки материалов необходима авторизация! Зарегистрируйтесь или выполните вход :)", "Информация FS Visio", 2, 0, "", 0)
            Exit Sub
        End If
        ' No caller sets Razdel and Podrazdel: they are taken from the material of the preview or
        ' full view that holds the stars.
        Dim Host = HostMaterial(Me)
        ' When no host is found, Razdel and Podrazdel keep their previous values.
        If Host IsNot Nothing Then Razdel = Host.Razdel : Podrazdel = Host.Podrazdel
        ' Set before the worker is queued, so further clicks and hovers are ignored until the
        ' worker clears it.
        IsLoading = True
        Dim Rate As Byte = CType(CType(sender, TextBlock).Tag, Byte)
        Dim TOperate = Sub()
                           Dim Answer = ModUserClient.MUC_SetRating(Me.Dispatcher, Razdel, Podrazdel, MaterialID, 0, Rate)
                           ' An empty answer is treated as failure: nothing is redrawn, but
                           ' IsLoading is still cleared below.
                           If Answer.Count Then
                               ' Init sends its UI writes through Dispatcher.Invoke, which is why
                               ' it can be called from this worker thread.
                               Me.Init(Answer("Рейтинг"), Answer("Проголосовало"), Answer("Рейтинг свой"))
                               ' Raised on the worker thread, so handlers that touch the UI must
                               ' marshal the call themselves.
                               RaiseEvent SetRating(Answer("Рейтинг"), Answer("Проголосовало"), Answer("Рейтинг свой"))
                           End If
                           Me.IsLoading = False
                       End Sub
        ' The chosen stars are painted at once, before the server answers, so the vote is visible
        ' while it is pending.
        For Each StarItem As TextBlock In SetRPanel.Children
            If CType(StarItem.Tag, Byte) <= Rate Then
                StarItem.Foreground = New SolidColorBrush(Color.FromRgb(174, 115, 56))
            Else
                StarItem.Foreground = New SolidColorBrush(Color.FromRgb(100, 100, 100))
            End If
        Next
        System.Threading.ThreadPool.QueueUserWorkItem(TOperate)
    End Sub

    Public Property Razdel As Byte
    Public Property Podrazdel As Byte
    Public Property MaterialID As Integer

    Public Property IsLoading As Boolean
    Public Property OnlyView As Boolean

    Public Property FontSizeStars As Double
        Set(value As Double)
            ' Only the first star's size is written and read back.
            SetR1.FontSize = getVSize(value)
        End Set
        Get
            Return SetR1.FontSize
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Init(ByVal RatingAll As Integer, ByVal CountVotes As Integer, ByVal RatingOwn As Byte)
        IsLoading = True
        Try
            ' Set first: its setter greys all stars and paints the user's own vote, and the
            ' average is drawn only when there is no own vote.
            Me.Dispatcher.Invoke(Sub() MyRating = RatingOwn)

            If RatingOwn = 0 Then
                If RatingAll = 0 Then
                    Me.Dispatcher.Invoke(Sub() Rating = 0)
                Else
                    ' With RatingAll 17 and CountVotes 5, this gives 3.4, which lights stars 1 to
                    ' 3.
                    Me.Dispatcher.Invoke(Sub() Rating = Math.Round(RatingAll / CountVotes, 2))
                End If
            End If

            If RatingAll = 0 Then
                Me.Dispatcher.Invoke(Sub() Me.ToolTip = "Никто еще не оценил...")
            Else
                Me.Dispatcher.Invoke(Sub() Me.ToolTip = "Общая оценка: " & Math.Round(RatingAll / CountVotes, 2).ToString _
                    & vbCrLf & "Проголосовало: " & CountVotes.ToString)
            End If

            If RatingOwn = 0 Then
                If RatingAll <> 0 Then
                    ' Appends to the tooltip built in the previous step, so the two steps must
                    ' stay in this order.
                    Me.Dispatcher.Invoke(Sub() Me.ToolTip = Me.ToolTip.ToString() _
                        & vbCrLf & "Вы еще не оценили.")
                End If
            Else
                Me.Dispatcher.Invoke(Sub() Me.ToolTip = Me.ToolTip.ToString() _
                        & vbCrLf & "Ваша оценка: " & RatingOwn.ToString)
            End If

            ' The hand cursor appears only when a click would be accepted.
            If UserClient.AutorizationStatus And Not OnlyView And RatingOwn = 0 Then
                Me.Dispatcher.Invoke(Sub() Me.Cursor = Cursors.Hand)
            Else
                Me.Dispatcher.Invoke(Sub() Me.Cursor = Cursors.Arrow)
            End If
            IsLoading = False
        Catch ex As Exception
            Console.WriteConsole("Ошибка 45: Не удалось инициализировать элемент рейтинга. Причина - " & ex.Message, 1, 0)
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 45: Не удалось инициализировать элемент рейтинга. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
        End Try
    End Sub

    Public Property Rating As Single
        Get
            Return _Rating
        End Get
        Set(value As Single)
            _Rating = value
            For Each StarItem As TextBlock In SetRPanel.Children
                If CType(StarItem.Tag, Byte) <= value Then
                    StarItem.Foreground = ForegroundIn
                Else
                    StarItem.Foreground = ForegroundOut
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Colours of the stars inside the average rating (lit) and outside it.
    ''' </summary>
    Public Property ForegroundIn As Brush = New SolidColorBrush(Color.FromRgb(200, 200, 50))
    Public Property ForegroundOut As Brush = New SolidColorBrush(Color.FromRgb(180, 180, 180))

    ''' <summary>
    ''' Material (MDClass) of the nearest preview or full view holding El; Nothing when none does.
    ''' </summary>
    Friend Shared Function HostMaterial(El As DependencyObject) As MaterialDirector
        ' Walks up the visual tree until it reaches an element that has a public MDClass property.
        Do Until El Is Nothing OrElse El.GetType.GetProperty("MDClass") IsNot Nothing
            El = VisualTreeHelper.GetParent(El)
        Loop
        ' The property is read late-bound through CObj, because the host's type is known only at
        ' run time.
        Return If(El Is Nothing, Nothing, CObj(El).MDClass)
    End Function

    Public Property MyRating As Byte
        Get
            Return _MyRating
        End Get
        Set(value As Byte)
            _MyRating = value
            SetR1.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR2.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR3.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR4.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            SetR5.Foreground = New SolidColorBrush(Color.FromRgb(180, 180, 180))
            If value > 0 Then
                ' The user's own vote lights stars by their position in the panel, not by Tag, so
                ' a vote of 4 lights children 0 to 3.
                For i0 = 0 To value - 1 Step 1
                    Dim StarLoaded As TextBlock = CType(SetRPanel.Children(i0), TextBlock)
                    StarLoaded.Foreground = New SolidColorBrush(Color.FromRgb(0, 170, 200))
                Next
            End If
        End Set
    End Property
End Class
