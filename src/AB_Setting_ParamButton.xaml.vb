' A toggle control tied to one two-valued (0/1) entry of the shared Parameters dictionary. Init
' runs once ParameterName and Privilegies are set. It hides the control for users below
' Privilegies, colours the border by privilege level, checks the entry, shows its value and
' subscribes to outside change notices. A press and release on the control sets the status to 2
' (waiting), then writes the opposite value through SetParameter on a thread-pool thread,
' refreshes the indicators and raises Click. myStatus drives both the indicator colours and
' whether the mouse handlers respond: 0 and 1 respond, 2 and above do not.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class Ab_Setting_ParamButton
    ''' <summary>
    ''' Backing field for StatusCheck: 0 shows the off colour, 1 on, 2 waiting, and any other value
    ''' the disabled colour.
    ''' </summary>
    Private myStatus As Byte

    Dim ColorON As Color = Colors.Green
    Dim ColorOFF As Color = Colors.Red
    Dim ColorWAIT As Color = Colors.RoyalBlue
    Dim ColorDISABLE As Color = Colors.Gray

    ''' <summary>
    ''' Set by a press accepted while the status is 0 or 1, and cleared by release or leave. Only a
    ''' release that finds it set starts a toggle.
    ''' </summary>
    Dim ClickView As Boolean = False
    Public Event Click(sender As Ab_Setting_ParamButton)

    Public Sub New()
        InitializeComponent()

        Descr.FontSize = getVSize(Descr.FontSize)
        Err.FontSize = getVSize(Err.FontSize)
        LIndicator.Width = getVSize(LIndicator.Width)
        LIndicator.Height = getVSize(LIndicator.Height)
        RIndicator.Width = getVSize(RIndicator.Width)
        RIndicator.Height = getVSize(RIndicator.Height)
        Err.Visibility = Visibility.Collapsed

    End Sub

    Public Sub Init()
        Try
            ' Init can be called from any thread, because every UI change goes through
            ' Dispatcher.Invoke. An insufficient level collapses the control and returns before
            ' anything is subscribed.
            If UserClient.myPrivilegies < Privilegies Then
                Dispatcher.Invoke(Sub()
                                      Visibility = Visibility.Collapsed
                                  End Sub)

                Exit Sub
            End If

            Dispatcher.Invoke(Sub()
                                  ' Below 30 the outer border stops turn black, and at 30 or more
                                  ' orange. Stop 1 is left alone because the mouse handlers use it
                                  ' for hover and press feedback.
                                  If Privilegies < 30 Then
                                      CType(myBorder.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.Black
                                      CType(myBorder.Stroke, LinearGradientBrush).GradientStops(2).Color = Colors.Black
                                  Else
                                      CType(myBorder.Stroke, LinearGradientBrush).GradientStops(0).Color = Colors.Orange
                                      CType(myBorder.Stroke, LinearGradientBrush).GradientStops(2).Color = Colors.Orange
                                  End If
                              End Sub)

            ' Any failure here jumps to the Catch. For example, an entry with Min 0 and Max 5
            ' fails the third check and its message appears in brackets.
            If String.IsNullOrEmpty(ParameterName) Then Throw New ArgumentException("Не указана переменная")
            If Parameters.ContainsKey(ParameterName) = False Then Throw New ArgumentException("Переменная не найдена")
            If Parameters.Item(ParameterName).Min <> 0 Or Parameters.Item(ParameterName).Max <> 1 Then Throw New ArgumentException("Переменная может принимать множество значений")

            Dispatcher.Invoke(Sub()
                                  IsEnabled = True
                                  Cursor = Input.Cursors.Hand

                                  Err.Visibility = Visibility.Collapsed
                                  StatusCheck = Parameters.Item(ParameterName).Value
                                  ' These handlers keep the indicators in step with changes made
                                  ' elsewhere. Dispose, the RPMChanged handler, removes both of
                                  ' them.
                                  AddHandler ChangeVariableCompleted, AddressOf OnChangeVariableCompleted
                                  AddHandler GlobalMainWindow.RPMChanged, AddressOf Dispose
                              End Sub)
        Catch ex As Exception
            Dispatcher.Invoke(Sub()
                                  IsEnabled = False
                                  Cursor = Input.Cursors.Arrow
                                  ' Status 2 shows the wait colour and also disables hover and
                                  ' click feedback, because those handlers require myStatus below
                                  ' 2.
                                  StatusCheck = 2
                                  Err.Visibility = Visibility.Visible

                                  Err.Text = "[" & ex.Message & "]"
                              End Sub)
        End Try
    End Sub

    Private Sub OnOffButton1_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' A press is armed only when the status is 0 or 1. The middle border stop shows the wait
        ' colour as press feedback.
        If myStatus < 2 Then
            ClickView = True
            CType(myBorder.Stroke, LinearGradientBrush).GradientStops(1).Color = ColorWAIT
        End If
    End Sub
    Private Sub OnOffButton1_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        If ClickView = True Then
            ClickView = False
            ' Status 2 is set at once, so further presses are ignored until z_ClickCommand writes
            ' the real value back. SetParameter runs off the UI thread.
            StatusCheck = 2
            ThreadPool.QueueUserWorkItem(AddressOf z_ClickCommand)
        End If
    End Sub
    Private Sub Ab_Setting_ParamButton_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
        If myStatus < 2 Then
            CType(myBorder.Stroke, LinearGradientBrush).GradientStops(1).Color = Colors.SeaGreen
            Descr.Foreground = New Media.SolidColorBrush(Color.FromRgb(85, 220, 220))
        End If
    End Sub
    Private Sub Ab_Setting_ParamButton_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
        If myStatus < 2 Then
            CType(myBorder.Stroke, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(50, 50, 50)
            Descr.Foreground = Brushes.Gainsboro
            ' Leaving the control disarms a pending press, so that press produces no toggle.
            ClickView = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. The target is the inverse of the stored value: 1 becomes 0,
    ''' and anything else becomes 1. If SetParameter returns the old value, for example 0 after
    ''' asking for 1, the change was refused and the message including tempMes is shown. The
    ''' indicators are then re-read from the stored value, leaving the waiting state. Click is
    ''' raised on this pool thread, so subscribers must marshal any UI work themselves.
    ''' </summary>
    Private Sub z_ClickCommand()
        Dim CurVal As Integer = Parameters.Item(ParameterName).Value
        Dim tempMes As String = ""
        Dim CheckVal As Integer
        If Parameters.Item(ParameterName).Value = 1 Then
            CheckVal = SetParameter(ParameterName, 0, tempMes)
        Else
            CheckVal = SetParameter(ParameterName, 1, tempMes)
        End If
        If CheckVal = CurVal Then
            Dispatcher.Invoke(CType(Sub()
                                        Err.Text = "Переменная не изменена. " & tempMes
                                        Err.Visibility = Visibility.Visible
                                    End Sub, Action))
        End If
        Dispatcher.Invoke(CType(Sub()
                                    StatusCheck = Parameters.Item(ParameterName).Value
                                End Sub, Action))
        RaiseEvent Click(Me)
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
    ''' The setter touches brushes, so it must run on the UI thread. Every caller here is either a
    ''' UI event or inside Dispatcher.Invoke.
    ''' </summary>
    Public Property StatusCheck As Byte
        Get
            Return myStatus
        End Get
        Set(ByVal value As Byte)
            myStatus = value
            Select Case myStatus
                Case 0
                    CType(RIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = ColorOFF
                    CType(LIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = ColorOFF
                Case 1
                    CType(RIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = ColorON
                    CType(LIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = ColorON
                Case 2
                    CType(RIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = ColorWAIT
                    CType(LIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = ColorWAIT
                Case Else
                    CType(RIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = ColorDISABLE
                    CType(LIndicator.Fill, RadialGradientBrush).GradientStops(1).Color = ColorDISABLE
            End Select
        End Set
    End Property
    Public Property Privilegies As Byte
    ''' <summary>
    ''' The incoming Value is applied only when the name matches, and it is converted to Byte for
    ''' StatusCheck.
    ''' </summary>
    Private Sub OnChangeVariableCompleted(Variable As String, Value As Integer)
        If Variable = ParameterName Then
            Dispatcher.Invoke(CType(Sub()
                                        StatusCheck = Value
                                    End Sub, Action))
        End If
    End Sub

    ''' <summary>
    ''' Removes both handlers added in Init. Because it is itself the RPMChanged handler, the first
    ''' RPMChanged event unsubscribes it.
    ''' </summary>
    Private Sub Dispose(obj As Object)
        RemoveHandler ChangeVariableCompleted, AddressOf OnChangeVariableCompleted
        RemoveHandler GlobalMainWindow.RPMChanged, AddressOf Dispose
    End Sub
End Class
