' A WPF toggle button bound to one two-valued (0/1) entry of the shared Parameters dictionary,
' showing its state with two indicators and a text. Init checks the user's privilege and the
' parameter, then subscribes to ChangeVariableCompleted and GlobalMainWindow.RPMChanged. A press
' followed by a release flips the value on a thread-pool thread through SetParameter, then rereads
' it through the Dispatcher and raises Click. StatusCheck drives all state display; any value of 2
' or more blocks mouse interaction until a real 0 or 1 arrives. When RPMChanged fires, Dispose
' removes both subscriptions.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Ab_Setting_ParamButton2
    Public Event Click(sender As Ab_Setting_ParamButton2)
    ''' <summary>
    ''' 0 is off, 1 is on, 2 is waiting, and any other value is disabled.
    ''' </summary>
    Dim myStatus As Byte
    Dim ColorON As Color = Colors.Green
    Dim ColorOFF As Color = Colors.Red
    Dim ColorWAIT As Color = Colors.RoyalBlue
    Dim ColorDISABLE As Color = Colors.Gray
    ''' <summary>
    ''' Set on press and cleared on release or leave, so a release only writes if the press began on
    ''' this control and the pointer stayed on it.
    ''' </summary>
    Dim ClickView As Boolean = False

    Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        Descr.FontSize = getVSize(Descr.FontSize)
        Err.FontSize = getVSize(Err.FontSize)
        Stat.FontSize = getVSize(Stat.FontSize)
        LIndicator.Width = getVSize(LIndicator.Width)
        LIndicator.Margin = New Thickness(getVSize(-25), 1, 0, 1)
        RIndicator.Width = getVSize(RIndicator.Width)
        RIndicator.Margin = New Thickness(0, 1, getVSize(-25), 1)
        ' Err stays hidden until Init fails or a write reports no change.
        Err.Visibility = Visibility.Hidden
    End Sub

    Sub Init()
        Try
            ' A user below the required level gets a hidden control, and Init returns before any
            ' subscription, so the control never updates.
            If UserClient.myPrivilegies < Privilegies Then
                ' UI changes go through Dispatcher.Invoke so Init can be called off the UI thread.
                Dispatcher.Invoke(Sub()
                     Visibility = Visibility.Hidden
                 End Sub)
                Exit Sub
            End If
            Dispatcher.Invoke(Sub()
                Dim gsc As GradientStopCollection = CType(myBorder.Stroke, LinearGradientBrush).GradientStops

                ' At level 30 or above, the middle border stops 1 and 2 turn orange; otherwise
                ' they are black.
                If Privilegies >= 30 Then
                    gsc(1).Color = System.Windows.Media.Colors.Orange
                    gsc(2).Color = System.Windows.Media.Colors.Orange
                Else
                    gsc(1).Color = System.Windows.Media.Colors.Black
                    gsc(2).Color = System.Windows.Media.Colors.Black
                End If
            End Sub)

            ' Each failed check throws, and the Catch below shows the message in brackets in Err.
            If String.IsNullOrEmpty(ParameterName) Then Throw New ArgumentException("Не указана переменная")
            If Not Parameters.ContainsKey(ParameterName) Then Throw New ArgumentException("Переменная не найдена")
            ' Only a parameter whose range is exactly Min 0 to Max 1 is accepted; a range such as
            ' 0..3 is rejected.
            If Not (Parameters(ParameterName).Min = 0 And Parameters(ParameterName).Max = 1) Then Throw New ArgumentException("Переменная может принимать множество значений")
            Dispatcher.Invoke(Sub()
                 IsEnabled = True
                 Cursor = Cursors.Hand
                 Err.Visibility = Visibility.Hidden
                 StatusCheck = Parameters(ParameterName).Value
                 ' These handlers are removed only by Dispose when RPMChanged fires.
                 AddHandler ChangeVariableCompleted, AddressOf OnChangeVariableCompleted
                 AddHandler GlobalMainWindow.RPMChanged, AddressOf Dispose
             End Sub)
        Catch ex As Exception
            Dispatcher.Invoke(
                 Sub()
                     IsEnabled = False
                     Cursor = Cursors.Arrow
                     StatusCheck = 2
                     Err.Visibility = Visibility.Visible
                     Err.Text = "[" & ex.Message & "]"
                 End Sub)
        End Try
    End Sub

    Private Sub OnOffButton1_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Presses are ignored while waiting (2) or disabled (3 or more).
        If myStatus >= 2 Then Exit Sub
        ClickView = True
        Dim gsc As GradientStopCollection = CType(myBorder.Stroke, LinearGradientBrush).GradientStops
        gsc(0).Color = ColorWAIT
        gsc(3).Color = ColorWAIT
    End Sub

    Private Sub OnOffButton1_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        If ClickView = False Then Exit Sub
        Dim gsc As GradientStopCollection = CType(myBorder.Stroke, LinearGradientBrush).GradientStops
        gsc(0).Color = Colors.SeaGreen
        gsc(3).Color = Colors.SeaGreen
        ClickView = False
        ' Switching to waiting before the work is queued makes further presses, hovers and leaves
        ' no-ops until the worker writes back the real value.
        StatusCheck = 2
        ThreadPool.QueueUserWorkItem(Sub()
             ' The old value is captured so the return code can be compared with it afterwards.
             Dim tempStat As Integer = Parameters(ParameterName).Value
             Dim buf As String = ""
             Dim ReturnCode As Integer
             ' Value 1 is written as 0, and any other value is written as 1.
             If Parameters(ParameterName).Value = 1 Then
                 ReturnCode = SetParameter(ParameterName, 0, buf)
             Else
                 ReturnCode = SetParameter(ParameterName, 1, buf)
             End If
             ' A return code equal to the old value counts as unchanged. For example, old value 1
             ' with SetParameter(..., 0) returning 1 shows the error with buf's text.
             If ReturnCode = tempStat Then Dispatcher.Invoke(
                                      Sub()
                                          Err.Text = "Переменная не изменена. " & buf
                                          Err.Visibility = Visibility.Visible
                                      End Sub)
             ' The status is always reread from Parameters, whatever SetParameter returned.
             Dispatcher.Invoke(
                        Sub()
                            StatusCheck = Parameters(ParameterName).Value
                        End Sub)
             ' Click is raised on the worker thread, so subscribers must marshal UI access
             ' themselves.
             RaiseEvent Click(Me)
         End Sub)
    End Sub

    Private Sub Ab_Setting_Flag_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        If myStatus >= 2 Then Exit Sub
        Dim gsc As GradientStopCollection = CType(myBorder.Stroke, LinearGradientBrush).GradientStops
        gsc(0).Color = Colors.SeaGreen
        gsc(3).Color = Colors.SeaGreen
        Descr.Foreground = New SolidColorBrush(Color.FromRgb(85, 220, 220))
    End Sub

    Private Sub Ab_Setting_Flag_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        If myStatus >= 2 Then Exit Sub
        Dim gsc As GradientStopCollection = CType(myBorder.Stroke, LinearGradientBrush).GradientStops
        gsc(0).Color = Colors.Gainsboro
        gsc(3).Color = Colors.Gainsboro
        Descr.Foreground = Brushes.Gainsboro
        ' Leaving the control cancels a pending click.
        ClickView = False
    End Sub

    Public Property ParameterName As String
    Public Property TextDecsr As String
        Get
            Return Descr.Text
        End Get
        Set(ByVal value As String)
            Descr.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The setter touches UI elements, so it must run on the UI thread. This is why worker code
    ''' calls it through Dispatcher.Invoke.
    ''' </summary>
    Public Property StatusCheck As Byte
        Get
            Return myStatus
        End Get
        Set(ByVal value As Byte)
            myStatus = value
            Select Case myStatus
                Case 0
                    Dim gsc As GradientStopCollection = CType(RIndicator.Fill, RadialGradientBrush).GradientStops
                    gsc(1).Color = ColorOFF
                    gsc = CType(LIndicator.Fill, RadialGradientBrush).GradientStops
                    gsc(1).Color = ColorOFF
                    Stat.Text = "выкл."
                Case 1
                    Dim gsc As GradientStopCollection = CType(RIndicator.Fill, RadialGradientBrush).GradientStops
                    gsc(1).Color = ColorON
                    gsc = CType(LIndicator.Fill, RadialGradientBrush).GradientStops
                    gsc(1).Color = ColorON
                    Stat.Text = "вкл."
                Case 2
                    Dim gsc As GradientStopCollection = CType(RIndicator.Fill, RadialGradientBrush).GradientStops
                    gsc(1).Color = ColorWAIT
                    gsc = CType(LIndicator.Fill, RadialGradientBrush).GradientStops
                    gsc(1).Color = ColorWAIT
                    Stat.Text = ">>>"
                ' Covers values 3 to 255, including the 2 set on a failed Init, which lands in
                ' Case 2 instead.
                Case Else
                    Dim gsc As GradientStopCollection = CType(RIndicator.Fill, RadialGradientBrush).GradientStops
                    gsc(1).Color = ColorDISABLE
                    gsc = CType(LIndicator.Fill, RadialGradientBrush).GradientStops
                    gsc(1).Color = ColorDISABLE
                    Stat.Text = "---"
            End Select
        End Set
    End Property

    Private Sub OnChangeVariableCompleted(Variable As String, Value As Integer)
        ' Completion notices for other variables are ignored.
        If Variable <> ParameterName Then Exit Sub
        Dispatcher.Invoke(Sub()
                              StatusCheck = Value
                          End Sub)
    End Sub

    Public Property Privilegies As Byte

    ''' <summary>
    ''' Undoes both AddHandler calls from Init. Because it is itself the RPMChanged handler, it runs
    ''' when that event fires.
    ''' </summary>
    Private Sub Dispose(obj As Object)
        RemoveHandler ChangeVariableCompleted, AddressOf OnChangeVariableCompleted
        RemoveHandler GlobalMainWindow.RPMChanged, AddressOf Dispose
    End Sub

End Class
