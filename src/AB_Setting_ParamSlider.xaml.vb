' A WPF slider control that shows one named entry of Parameters and writes a new value back
' through SetParameter when the cursor leaves the slider after a drag. Init checks privilege and
' configuration, loads Min, Max and Value into the slider, and subscribes to
' ChangeVariableCompleted and GlobalMainWindow.RPMChanged; Dispose removes both subscriptions. The
' mouse handlers share NowChange, FinallyValue, MouseStat and MouseChargerStat: ValueChanged marks
' a pending change while the cursor is on the slider, and leaving the slider commits it on a
' thread-pool thread. Border gradient stops 0 and 3 show hover or pending state, and stops 1 and 2
' show privilege level.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Ab_Setting_ParamSlider

    ''' <summary>
    ''' Raised from the thread-pool worker after every commit attempt, whether SetParameter accepted
    ''' the value or not, so handlers run off the UI thread.
    ''' </summary>
    Public Event ChangeComplete(sender As Ab_Setting_ParamSlider)
    ''' <summary>
    ''' Raised only when ManualValueChangedText is True, in place of writing the value into TValue.
    ''' </summary>
    Public Event ChangedValue(value As Double)

    Private ColorWAIT As Color = Colors.RoyalBlue 'цвет ожидания применения значения переменной
    ''' <summary>
    ''' While True, the control-level mouse handlers leave stops 0 and 3 in the waiting colour
    ''' instead of the hover colours.
    ''' </summary>
    Private NowChange As Boolean = False 'сейчас выполняется изменение переменной
    ''' <summary>
    ''' Baseline for detecting a pending edit: a change is pending only while Changer.Value differs
    ''' from it.
    ''' </summary>
    Private FinallyValue As Double 'значение переменной до применения значения
    Private MouseStat As Boolean = False 'курсор стоит на компоненте
    Private MouseChargerStat As Boolean = False 'курсор стоит на ползунке

    Public Sub New()
        ' Этот вызов требуется конструктором.
        InitializeComponent()
        ' Designer sizes are passed through getVSize before the control is shown.
        Descr.FontSize = getVSize(Descr.FontSize)
        Err.FontSize = getVSize(Err.FontSize)
        TValue.FontSize = getVSize(TValue.FontSize)

        Changer.MinWidth = getVSize(Changer.MinWidth)
        ' With the default of 1, Init's step check passes unless a caller sets zero or a negative
        ' step.
        ChangeStep = 1
        ' The control stays disabled until Init succeeds.
        Me.IsEnabled = False
        Err.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Подключение переменной и чтение настроек
    ''' </summary>
    Public Sub Init()
        Try
            ' A user below the required Privilegies gets a collapsed control with no
            ' subscriptions, so the value can never be changed from it.
            If UserClient.myPrivilegies < Me.Privilegies Then
                ' Dispatcher.Invoke runs the block synchronously on the UI thread, so Init works
                ' whether it is called from the UI thread or a worker.
                Me.Dispatcher.Invoke(Sub()
                                         Me.Visibility = Visibility.Collapsed
                                     End Sub)
                Exit Sub
            End If
            Me.Dispatcher.Invoke(Sub()
                                     ' Privilegies of 30 or more colour the middle stops orange,
                                     ' lower values black; this assumes Border.Stroke is a
                                     ' LinearGradientBrush with at least four stops.
                                     If Privilegies >= 30 Then
                                         CType(Border.Stroke, LinearGradientBrush).GradientStops(1).Color = Colors.Orange
                                         CType(Border.Stroke, LinearGradientBrush).GradientStops(2).Color = Colors.Orange
                                     Else
                                         CType(Border.Stroke, LinearGradientBrush).GradientStops(1).Color = Colors.Black
                                         CType(Border.Stroke, LinearGradientBrush).GradientStops(2).Color = Colors.Black
                                     End If
                                 End Sub)
            ' Each failed check throws into the Catch, which keeps the control disabled and shows
            ' the message in brackets, for example "[Не указана переменная]" when no name is set.
            If String.IsNullOrEmpty(ParameterName) Then Throw New ArgumentException("Не указана переменная")
            If ChangeStep <= 0 Then Throw New ArgumentException("Не задан шаг изменения")
            If Not (Parameters.ContainsKey(ParameterName)) Then Throw New ArgumentException("Переменная не найдена")
            Me.Dispatcher.Invoke(Sub()
                                     ' Range is set before Value so the value is coerced against
                                     ' the parameter's own limits rather than the slider's
                                     ' previous range.
                                     Changer.Minimum = Parameters(ParameterName).Min
                                     Changer.Maximum = Parameters(ParameterName).Max

                                     ' FinallyValue is set before Changer.Value so the
                                     ' ValueChanged this assignment raises finds no difference and
                                     ' never marks a pending change.
                                     FinallyValue = Parameters(ParameterName).Value
                                     Changer.Value = FinallyValue
                                     ' The step drives keyboard and page moves as well as tick
                                     ' spacing.
                                     Changer.LargeChange = ChangeStep
                                     Changer.SmallChange = ChangeStep
                                     Changer.TickFrequency = ChangeStep

                                     Me.IsEnabled = True
                                     Changer.IsEnabled = True
                                     Err.Visibility = Visibility.Collapsed
                                     ' Subscriptions are made only after validation succeeds;
                                     ' Dispose detaches them when RPMChanged fires.
                                     AddHandler ChangeVariableCompleted, AddressOf OnChangeVariableCompleted
                                     AddHandler GlobalMainWindow.RPMChanged, AddressOf Dispose
                                 End Sub)

        Catch ex As Exception
            Me.Dispatcher.Invoke(Sub()
                                     Me.IsEnabled = False
                                     Err.Visibility = Visibility.Visible
                                     Err.Text = "[" & ex.Message & "]"
                                 End Sub)
        End Try
    End Sub

    Public Property ParameterName As String
    ''' <summary>
    '''  шаг изменений
    ''' </summary>
    Public Property ChangeStep As Integer

    Public Property ManualValueChangedText As Boolean
    ''' <summary>
    '''  текст описания
    ''' </summary>
    Public Property TextDecsr As String
        Get
            Return Descr.Text
        End Get
        Set(value As String)
            Descr.Text = value
        End Set
    End Property

    Public Property TextValue As String
        Get
            Return TValue.Text
        End Get
        Set(value As String)
            TValue.Text = value
        End Set
    End Property

    Public Property Privilegies As Byte

    ''' <summary>
    ''' External updates arrive as Integer and are applied only for this control's ParameterName;
    ''' FinallyValue is updated first so the move is not flagged as a user edit.
    ''' </summary>
    Private Sub OnChangeVariableCompleted(ByVal Variable As String, ByVal Value As Integer)
        If Variable = ParameterName Then
            Me.Dispatcher.Invoke(Sub()
                                     FinallyValue = Value
                                     Changer.Value = FinallyValue
                                 End Sub)

        End If
    End Sub
    ''' <summary>
    ''' Detaches both handlers, itself included, so after RPMChanged the control stops following
    ''' external updates until Init runs again.
    ''' </summary>
    Private Sub Dispose(obj)
        RemoveHandler ChangeVariableCompleted, AddressOf OnChangeVariableCompleted
        RemoveHandler GlobalMainWindow.RPMChanged, AddressOf Dispose
    End Sub

    ''' <summary>
    ''' курсор выном ползунка-мышью 
    ''' </summary>
    Private Sub Changer_MouseEnter(sender As Object, e As MouseEventArgs) Handles Changer.MouseEnter
        ' Entering the slider takes the current value as the baseline that a drag is compared
        ' against.
        MouseChargerStat = True
        FinallyValue = Changer.Value
    End Sub

    ''' <summary>
    ''' курсор внном ползунка-мышью, если значение изменилось, то запускаем отработку
    ''' </summary>
    Private Sub Changer_MouseLeave(sender As Object, e As MouseEventArgs) Handles Changer.MouseLeave
        MouseChargerStat = False
        ' A commit needs both a flagged change and a value still different from the baseline;
        ' dragging from 5 to 8 and back to 5 commits nothing.
        If NowChange = True And FinallyValue <> Changer.Value Then
            ' The slider stays disabled until the worker finishes, so no further edit can start
            ' mid-commit.
            Changer.IsEnabled = False
            ThreadPool.QueueUserWorkItem(Sub()
                                             ' OldValue is read before the call so a rejected
                                             ' write can be detected by comparing it with the
                                             ' returned value.
                                             Dim OldValue As Integer = Parameters(ParameterName).Value
                                             Dim Value As Integer
                                             Dim ErrorText As String = ""
                                             Me.Dispatcher.Invoke(Sub()
                                                                      ' Assigning the Double to an Integer rounds it, with
                                                                      ' halves going to the even number, so 7.5 becomes 8
                                                                      ' and 6.5 becomes 6.
                                                                      Value = Changer.Value
                                                                  End Sub)
                                             ' SetParameter's return value is taken as the value
                                             ' now in effect; if it equals OldValue, the write
                                             ' counts as refused and the slider is reset.
                                             Value = SetParameter(ParameterName, Value, ErrorText)
                                             If Value = OldValue Then
                                                 Me.Dispatcher.Invoke(Sub()
                                                                          Err.Text = "Переменная не изменена. " & ErrorText
                                                                          Err.Visibility = Visibility.Visible
                                                                          FinallyValue = OldValue
                                                                          Changer.Value = FinallyValue
                                                                      End Sub)
                                             End If
                                             RaiseEvent ChangeComplete(Me)
                                             ' The pending flag is cleared only after SetParameter
                                             ' returns, so the waiting colour stays for the whole
                                             ' write.
                                             Me.Dispatcher.Invoke(Sub()
                                                                      NowChange = False
                                                                      Changer.IsEnabled = True
                                                                  End Sub)

                                             ' Control-level enter and leave skipped colour
                                             ' changes while the change was pending, so the colour
                                             ' matching the current cursor position is applied
                                             ' here.
                                             Me.Dispatcher.Invoke(Sub()
                                                                      If MouseStat Then
                                                                          CType(Border.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.SeaGreen
                                                                          CType(Border.Stroke, LinearGradientBrush).GradientStops(3).Color = Colors.SeaGreen
                                                                          Descr.Foreground = New SolidColorBrush((Color.FromRgb(85, 220, 220)))
                                                                      Else
                                                                          CType(Border.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.Gainsboro
                                                                          CType(Border.Stroke, LinearGradientBrush).GradientStops(3).Color = Colors.Gainsboro
                                                                          Descr.Foreground = Brushes.Gainsboro
                                                                      End If
                                                                  End Sub)
                                         End Sub)

        Else
            ' Without a commit the pending flag is dropped, so an edit that returned to its
            ' baseline leaves no waiting colour behind.
            NowChange = False
            Me.Dispatcher.Invoke(Sub()
                                     If MouseStat Then
                                         CType(Border.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.SeaGreen
                                         CType(Border.Stroke, LinearGradientBrush).GradientStops(3).Color = Colors.SeaGreen
                                         Descr.Foreground = New SolidColorBrush((Color.FromRgb(85, 220, 220)))
                                     Else
                                         CType(Border.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.Gainsboro
                                         CType(Border.Stroke, LinearGradientBrush).GradientStops(3).Color = Colors.Gainsboro
                                         Descr.Foreground = Brushes.Gainsboro
                                     End If
                                 End Sub)
        End If
    End Sub
    ''' <summary>
    ''' выподняется изменение значения
    ''' </summary>
    Private Sub Changer_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles Changer.ValueChanged
        ' Only moves made while the cursor is over the slider are flagged; keyboard moves with the
        ' cursor elsewhere update the text but are never committed.
        If MouseChargerStat = True And FinallyValue <> Changer.Value Then
            If NowChange = False Then
                NowChange = True
                ' The waiting colour is applied once, on the first differing move, not on every
                ' step of a drag.
                CType(Border.Stroke, LinearGradientBrush).GradientStops(0).Color = ColorWAIT
                CType(Border.Stroke, LinearGradientBrush).GradientStops(3).Color = ColorWAIT
            End If
        End If
        ' This runs for every value change, including those from Init and external updates, so the
        ' displayed text always follows the slider.
        If ManualValueChangedText Then
            RaiseEvent ChangedValue(Changer.Value)
        Else
            TValue.Text = Changer.Value.ToString
        End If
    End Sub
    ''' <summary>
    ''' курсор над компонентом
    ''' </summary>
    Private Sub Me_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        MouseStat = True
        ' Hover colours are skipped while a change is pending so the waiting colour stays visible.
        If NowChange = False Then
            CType(Border.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.SeaGreen
            CType(Border.Stroke, LinearGradientBrush).GradientStops(3).Color = Colors.SeaGreen
            Descr.Foreground = New SolidColorBrush((Color.FromRgb(85, 220, 220)))
        End If
    End Sub
    ''' <summary>
    ''' курсор вне компонента
    ''' </summary>
    Private Sub Me_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        MouseStat = False
        ' Idle colours are skipped while a change is pending; the commit path restores them once
        ' it completes.
        If NowChange = False Then
            CType(Border.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.Gainsboro
            CType(Border.Stroke, LinearGradientBrush).GradientStops(3).Color = Colors.Gainsboro
            Descr.Foreground = Brushes.Gainsboro
        End If
    End Sub
End Class
