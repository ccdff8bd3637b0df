Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Partial Public Class El_StatusPanel
    Private IsOpen As Boolean = False
    Private IsOpenLittle As Boolean = False
    Private IsMouseEnter As Boolean = False
    Private AutoHideTick As Integer

    Public Sub New()
        ' Этот вызов является обязательным.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        StatusAlert.IsActive = False
        StatusNewMsg.IsActive = False
        StatusActivity.IsActive = False
        StatusGlobal.IsActive = False

        AddHandler StatusNewMsg.ChangeCount, AddressOf OnChangeCount

        AddHandler Timer_1s.Tick, AddressOf AutoClose_Tick

        AddHandler UserClient.ChatMessageReceived, AddressOf OnChatMessageReceived
    End Sub
    '----
    Public Sub StatusRound_MouseEnter(sender As Object, e As MouseEventArgs) Handles StatusRound.MouseEnter
        IsMouseEnter = True
        StatusDescr.Text = DirectCast(sender, El_RoundStat).getStatText
        ShowPanel()
    End Sub

    ''' <summary> обновить/показать/предупредить/скрыть - текст. при наведении мыши </summary>
    Private Sub Top_Stats_MouseEnter(sender As Object, e As MouseEventArgs) Handles StatusAlert.MouseEnter, StatusNewMsg.MouseEnter, StatusActivity.MouseEnter, StatusGlobal.MouseEnter
        StatusDescr.Text = DirectCast(sender, El_ImageStat).getText
    End Sub
    Private Sub Top_Stats_MouseLeave(sender As Object, e As MouseEventArgs) Handles StatusAlert.MouseLeave, StatusNewMsg.MouseLeave, StatusActivity.MouseLeave, StatusGlobal.MouseLeave, StatusRound.MouseLeave
        StatusDescr.Text = ""
    End Sub
    Private Sub StatusAlert_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles StatusAlert.MouseDown
        GlobalMessageEl.ShowMessage("Упс... а такого еще нет в этой версии. Кнопка есть, а остального нет. Подождите новую версию :) А разработчик подождет вместе с вами...", "Информация FS Visio", 2, 0, "", 0)
    End Sub
    Private Sub StatusNewMsg_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles StatusNewMsg.MouseDown
        If UserClient.AutorizationStatus Then
            GlobalMainWindow.BeginLoadOptionPR("Личный кабинет", "Сообщения", "")
        Else
            GlobalMessageEl.ShowMessage("Гости не могут отправлять и получать сообщения :) Авторизуйтесь!" & vbNewLine &
                                        "(Для этого наведите курсор мыши на ""верхний правый кружок с буквой 'U'"")", "Информация FS Visio", 2, 0, "", 0)
        End If

    End Sub
    Private Sub StatusActivity_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles StatusActivity.MouseDown
        GlobalMessageEl.ShowMessage("...", "Информация FS Visio", 2, 0, "", 0)
    End Sub
    Private Sub StatusGlobal_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles StatusGlobal.MouseDown
        GlobalMessageEl.ShowMessage("...О! Еще одна пустышка в программе...", "Информация FS Visio", 2, 0, "", 0)
    End Sub

    '----
    Public Sub Me_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        IsMouseEnter = False
        AutoHideTick = 0
        HidePanel()
    End Sub
    Public Sub UpdateRoundStatus()
        If UserClient.AutorizationStatus Then
            If StatusAlert.IsActive Then
                StatusRound.ColorType = 1
            ElseIf StatusNewMsg.IsActive OrElse StatusActivity.IsActive OrElse StatusGlobal.IsActive Then
                StatusRound.ColorType = 2
            Else
                StatusRound.ColorType = 3
            End If
        Else
            StatusRound.ColorType = 0
            'Скроем значки статуса
            If StatusAlert.IsActive Then StatusAlert.IsActive = False
            If StatusNewMsg.IsActive Then StatusNewMsg.IsActive = False
            If StatusActivity.IsActive Then StatusActivity.IsActive = False
            If StatusGlobal.IsActive Then StatusGlobal.IsActive = False
        End If
    End Sub
    Private Sub OnChangeCount(sender As El_ImageStat, Count As Integer)
        UpdateRoundStatus()

        IsOpenLittle = True
        AutoHideTick = 0
        If IsOpen = True Then Exit Sub
        sender.BeginAnimation(MarginProperty, New ThicknessAnimation(sender.Margin, New Thickness(74, 0, 0, 0), TimeSpan.FromSeconds(1), FillBehavior.Stop) With {.EasingFunction = New ExponentialEase})
        sender.Margin = New Thickness(74, 0, 0, 0)
        A_ShowUI(sender, 1, New ExponentialEase, -1)
    End Sub

    Public Sub ShowPanel()
        IsOpen = True
        For i = 0 To Top_StatGrid.Children.Count - 1
            Top_StatGrid.Children(i).BeginAnimation(MarginProperty, New ThicknessAnimation(DirectCast(Top_StatGrid.Children(i), FrameworkElement).Margin, New Thickness(74 + i * 73, 0, 0, 0), TimeSpan.FromSeconds(1), FillBehavior.Stop) With {.EasingFunction = New ExponentialEase})
            DirectCast(Top_StatGrid.Children(i), FrameworkElement).Margin = New Thickness(74 + i * 73, 0, 0, 0)
            A_ShowUI(Top_StatGrid.Children(i), 1, New ExponentialEase, -1)
        Next
    End Sub
    Public Sub HidePanel()
        IsOpen = False

        For i = 0 To Top_StatGrid.Children.Count - 1
            Top_StatGrid.Children(i).BeginAnimation(MarginProperty, New ThicknessAnimation(DirectCast(Top_StatGrid.Children(i), FrameworkElement).Margin, New Thickness(0, 0, 0, 0), TimeSpan.FromSeconds(1), FillBehavior.Stop) With {.EasingFunction = New ExponentialEase})
            DirectCast(Top_StatGrid.Children(i), FrameworkElement).Margin = New Thickness(0, 0, 0, 0)
            A_HideUI(Top_StatGrid.Children(i), 1, New ExponentialEase, Visibility.Visible, -1)
        Next
    End Sub
    Private Sub AutoClose_Tick(sender As Object, e As EventArgs)
        If IsMouseEnter = False And (IsOpen = True Or IsOpenLittle = True) Then
            AutoHideTick += 1
            If AutoHideTick >= 3 Then
                HidePanel()
                IsOpenLittle = False
                AutoHideTick = 0
            End If
        End If
    End Sub
    ''' <summary> обработка подходящих сообщений из чата </summary>
    Private Sub OnChatMessageReceived(sender As ClientVisio, DataMessage As Concurrent.ConcurrentDictionary(Of String, String))
        'клиенту можно отправлять информацию только о себе. Контроль не нужен. Контроль в программе, при отправке сообщений от имени другого юзера
        If DataMessage("Отправитель") = GlobalIDToChatting Then
            Exit Sub
        End If
        Dispatcher.Invoke(Sub()
                              StatusNewMsg.Count += 1
                          End Sub)
    End Sub

End Class
