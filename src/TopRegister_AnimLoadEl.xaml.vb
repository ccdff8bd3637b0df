' Sweeps LoadingRect back and forth across the control by animating its left margin from fully off
' the left edge to the control's right edge, two seconds each way, until StopAnimation removes the
' animation.
Imports System.Windows
Imports System.Windows.Media.Animation

Public Class TopRegister_AnimLoadEl
    Dim MyAnimation As ThicknessAnimation

    Public Sub StartAnimation()
        ' Both ends come from ActualWidth at call time, so a call before layout gives zero
        ' distances, and later resizes are not followed.
        MyAnimation = New ThicknessAnimation With {.From = New Thickness(-LoadingRect.ActualWidth, 0, 0, 0),
                                                   .To = New Thickness(Me.ActualWidth, 0, 0, 0),
                                                   .Duration = TimeSpan.FromSeconds(2),
                                                   .RepeatBehavior = RepeatBehavior.Forever,
                                                   .AutoReverse = True}

        LoadingRect.BeginAnimation(MarginProperty, MyAnimation)
    End Sub

    Public Sub StopAnimation()
        LoadingRect.BeginAnimation(MarginProperty, Nothing)
    End Sub
End Class
