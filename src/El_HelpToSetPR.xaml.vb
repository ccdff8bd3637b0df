' Plays a short hint with a mouse glyph and an arrow. Show hands the timeline to a thread-pool
' thread, which sleeps between steps and routes every change to TMouse and TArrow onto the UI
' thread through Dispatcher.Invoke. The arrow slides in twice and hides after each slide through
' its Completed handler; the mouse glyph is hidden last.
Imports System.Windows

Public Class El_HelpToSetPR
    Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        TArrow.FontSize = getVSize(TArrow.FontSize)
        TMouse.FontSize = getVSize(TMouse.FontSize)

        ' Both glyphs start invisible, so nothing shows until Show runs.
        TArrow.Opacity = 0
        TMouse.Opacity = 0

    End Sub

    Public Sub Show()

        ' Returns at once, because the sleeps in ShowProc would freeze the window if they ran on
        ' the UI thread.
        System.Threading.ThreadPool.QueueUserWorkItem(Sub() ShowProc())
    End Sub

    Private Sub ShowProc()

        Dim Left_Anim As Animation.ThicknessAnimation

        System.Threading.Thread.Sleep(300)

        Dispatcher.Invoke(Sub() A_ShowUI(TMouse, 0.7, -1))

        System.Threading.Thread.Sleep(250)

        Dispatcher.Invoke(Sub() A_ShowUI(TArrow, 0.35, -1))
        Dispatcher.Invoke(Sub() TArrow.Margin = New Thickness(0, 0, 70, 25))
        Left_Anim = Nothing

        'Инициализация движения стрелки в левом нижнем углу экрана
        Dispatcher.Invoke(Sub()

                              ' The animation is created inside Invoke, so it belongs to the UI
                              ' thread. Invoke is synchronous, so Left_Anim is set before the next
                              ' call uses it. FillBehavior.Stop returns the margin to the local
                              ' (0,0,70,25) after each 0.7 s slide.
                              Left_Anim = New Animation.ThicknessAnimation(New Thickness(0,
                                                                                         0,
                                                                                         15,
                                                                                         15),
                                                                           New Thickness(0,
                                                                                        0,
                                                                                        70,
                                                                                        25),
                                                                           TimeSpan.FromSeconds(0.7),
                                                                           Animation.FillBehavior.Stop) With
                                                                           {.EasingFunction = New Animation.ExponentialEase()}

                              AddHandler Left_Anim.Completed, AddressOf leftanimComplet
                          End Sub)
        '***************************************************
        Dispatcher.Invoke(Sub() TArrow.BeginAnimation(MarginProperty, Left_Anim))

        System.Threading.Thread.Sleep(1500)

        Dispatcher.Invoke(Sub() A_ShowUI(TArrow, 0.35, -1))
        ' The same animation object is replayed, so its Completed handler fires again and hides
        ' the arrow a second time.
        Dispatcher.Invoke(Sub() TArrow.BeginAnimation(MarginProperty, Left_Anim))

        System.Threading.Thread.Sleep(1000)

        Dispatcher.Invoke(Sub() A_HideUI(TMouse, 0.7, Visibility.Collapsed, -1))

    End Sub

    Private Sub leftanimComplet()

        Dispatcher.Invoke(Sub() A_HideUI(TArrow, 0.35, Visibility.Collapsed, -1))
    End Sub

End Class
