' Makes a TextBlock act as a clickable text button. Mouse handlers move a private state value (0
' normal, 1 pointer over, 2 pressed, 3 disabled), and the SetColor setter repaints Foreground and
' Background from the brush pair kept for that state. The brush setters repaint at once only when
' the control is already in their state, so brushes can be set in any order. An optional frame is
' drawn in the adorner layer and redrawn on each state change. Click is raised only for a press
' and release that both happen over an enabled control, and ClickEvent and TExec hold click
' actions declared in markup as plain data.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Button_Text
    Inherits System.Windows.Controls.TextBlock

    ''' <summary>
    ''' Field initialisers run before this body, so the control starts in state 0 with the normal
    ''' brush pair.
    ''' </summary>
    Public Sub New()
        Cursor = System.Windows.Input.Cursors.Hand
        Foreground = _ColorTNormal
        Background = _ColorFNormal
    End Sub

#Region "Свойства"

#Region "Цвет"


    Private _ColorTNormal As Brush = Brushes.Gray
    Public Property ColorTNormal() As Brush
        Get
            Return _ColorTNormal
        End Get
        Set(ByVal value As Brush)
            _ColorTNormal = value
            ' The brush is shown at once only while the control is in state 0; otherwise it is
            ' picked up the next time SetColor returns to 0.
            If SetColor = 0 And Enable = True Then Foreground = _ColorTNormal
        End Set
    End Property

    Private _ColorTEnter As Brush = Brushes.White
    Public Property ColorTEnter() As Brush
        Get
            Return _ColorTEnter
        End Get
        Set(ByVal value As Brush)
            _ColorTEnter = value
            If SetColor = 1 And Enable = True Then Foreground = _ColorTEnter
        End Set
    End Property

    Private _ColorTDown As Brush = Brushes.LightSeaGreen
    Public Property ColorTDown() As Brush
        Get
            Return _ColorTDown
        End Get
        Set(ByVal value As Brush)
            _ColorTDown = value
            If SetColor = 2 And Enable = True Then Foreground = _ColorTDown
        End Set
    End Property

    Private _ColorTDisable As Brush = Brushes.DarkGray
    Public Property ColorTDisable() As Brush
        Get
            Return _ColorTDisable
        End Get
        Set(ByVal value As Brush)
            _ColorTDisable = value
            ' No Enable test is needed here, because state 3 is entered only when Enable becomes
            ' False.
            If SetColor = 3 Then Foreground = _ColorTDisable
        End Set
    End Property


    Private _ColorFNormal As Brush = Brushes.Transparent
    Public Property ColorFNormal() As Brush
        Get
            Return _ColorFNormal
        End Get
        Set(ByVal value As Brush)
            _ColorFNormal = value
            If SetColor = 0 And Enable = True Then Background = _ColorFNormal
        End Set
    End Property

    Private _ColorFEnter As Brush = Brushes.Transparent
    Public Property ColorFEnter() As Brush
        Get
            Return _ColorFEnter
        End Get
        Set(ByVal value As Brush)
            _ColorFEnter = value
            If SetColor = 1 And Enable = True Then Background = _ColorFEnter
        End Set
    End Property

    Private _ColorFDown As Brush = Brushes.Transparent
    Public Property ColorFDown() As Brush
        Get
            Return _ColorFDown
        End Get
        Set(ByVal value As Brush)
            _ColorFDown = value
            If SetColor = 2 And Enable = True Then Background = _ColorFDown
        End Set
    End Property

    Private _ColorFDisable As Brush = Brushes.Transparent
    Public Property ColorFDisable() As Brush
        Get
            Return _ColorFDisable
        End Get
        Set(ByVal value As Brush)
            _ColorFDisable = value
            If SetColor = 3 Then Background = _ColorFDisable
        End Set
    End Property

#End Region

    Private _Enable As Boolean = True
    Public Property Enable As Boolean
        Get
            Return _Enable
        End Get
        Set(ByVal value As Boolean)
            ' Writing the current value returns early, so the cursor and visual state are not
            ' reset.
            If _Enable = value Then Exit Property
            _Enable = value
            ' Re-enabling goes to state 1 if the pointer is still over the control, so hover
            ' colours show without waiting for a mouse move. A press in progress is not restored.
            If value Then
                If MouseEnterStatus Then
                    SetColor = 1
                Else
                    SetColor = 0
                End If
                Cursor = System.Windows.Input.Cursors.Hand
            Else
                SetColor = 3
                Cursor = System.Windows.Input.Cursors.Arrow
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set by the first MouseMove after entry and cleared on MouseLeave, even while disabled, so
    ''' re-enabling knows where the pointer is.
    ''' </summary>
    Private MouseEnterStatus As Boolean = False

    Private _SetColor As Byte = 0
    Private Property SetColor As Byte
        Get
            Return _SetColor
        End Get
        Set(ByVal value As Byte) '0-незахвачен 1-курсор 2-Зажата 3-Отключена
            ' Repeating the same state exits before invalidating, so mouse moves within the
            ' control do not redraw the frame.
            If _SetColor = value Then Exit Property
            _SetColor = value
            ' The frame brush depends on the state, so the adorner is redrawn on every change. The
            ' null check covers controls that got no frame.
            BorderLine?.InvalidateVisual()
            Select Case value
                Case 0
                    Foreground = _ColorTNormal
                    Background = _ColorFNormal
                Case 1
                    Foreground = _ColorTEnter
                    Background = _ColorFEnter
                Case 2
                    Foreground = _ColorTDown
                    Background = _ColorFDown
                Case 3
                    Foreground = _ColorTDisable
                    Background = _ColorFDisable
            End Select
        End Set
    End Property

#End Region

#Region "Другие имена"

    ' Names the views use for the colours above and for TextBlock's own properties.
    Public Property NormColor As Brush
        Get
            Return ColorTNormal
        End Get
        Set(ByVal value As Brush)
            ColorTNormal = value
        End Set
    End Property
    ''' <summary>
    ''' Fore and NormColor both write ColorTNormal, and BackColor and ColorFon both write
    ''' ColorFNormal, so whichever is set last wins. Each alias goes through the main property and
    ''' keeps its state check.
    ''' </summary>
    Public Property Fore As Brush
        Get
            Return ColorTNormal
        End Get
        Set(ByVal value As Brush)
            ColorTNormal = value
        End Set
    End Property
    Public Property Fore_MouseOver As Brush
        Get
            Return ColorTEnter
        End Get
        Set(ByVal value As Brush)
            ColorTEnter = value
        End Set
    End Property
    Public Property ColorFon As Brush
        Get
            Return ColorFNormal
        End Get
        Set(ByVal value As Brush)
            ColorFNormal = value
        End Set
    End Property
    Public Property BackColor As Brush
        Get
            Return ColorFNormal
        End Get
        Set(ByVal value As Brush)
            ColorFNormal = value
        End Set
    End Property
    Public Property Fon_MouseOver As Brush
        Get
            Return ColorFEnter
        End Get
        Set(ByVal value As Brush)
            ColorFEnter = value
        End Set
    End Property
    Public Property TextLabel As String
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property
    Public Property Button_Text As String
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property
    Public Property Content As String
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property
    Public Property Help As String
        Get
            Return CStr(ToolTip)
        End Get
        Set(ByVal value As String)
            ' Stores the string itself as the ToolTip. Reading converts whatever ToolTip holds
            ' with CStr.
            ToolTip = value
        End Set
    End Property
    Public Property WidthElement As Double
        Get
            Return Width
        End Get
        Set(ByVal value As Double)
            Width = value
        End Set
    End Property
    Public Property HeightElement As Double
        Get
            Return Height
        End Get
        Set(ByVal value As Double)
            Height = value
        End Set
    End Property

#End Region

#Region "Рамка"

    ''' <summary>
    ''' TextBlock draws no border, so a frame is drawn over it in the adorner layer:
    ''' BorderColor, or BorderColorMouseOver while the pointer is over, at BorderOpacity.
    ''' </summary>
    Public Property BorderColor As Brush
    Public Property BorderColorMouseOver As Brush
    ''' <summary>
    ''' Checked when the control loads: 0 at that moment means no frame is ever created. Later
    ''' changes only show through redraws of an existing frame.
    ''' </summary>
    Public Property BorderThickness As Double
    Public Property BorderOpacity As Double = 1

    Private BorderLine As BorderAdorner

    Private Sub Button_Text_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' BorderLine is kept even when no adorner layer is found, so a later Loaded never adds a
        ' second frame.
        If BorderLine IsNot Nothing Or BorderThickness = 0 Then Exit Sub
        BorderLine = New BorderAdorner(Me)
        AdornerLayer.GetAdornerLayer(Me)?.Add(BorderLine)
    End Sub

    Private Class BorderAdorner
        Inherits Adorner
        Public Sub New(Owner As Button_Text)
            MyBase.New(Owner)
            ' The frame takes no mouse input, so hover and clicks reach the text beneath it.
            IsHitTestVisible = False
        End Sub
        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            Dim Owner = CType(AdornedElement, Button_Text)
            ' The pointer-over brush is used only in state 1 and only when set. States 0, 2 and 3
            ' draw BorderColor, and if that is Nothing no frame is drawn.
            Dim B As Brush = If(Owner.SetColor = 1 And Owner.BorderColorMouseOver IsNot Nothing, Owner.BorderColorMouseOver, Owner.BorderColor)
            If B Is Nothing Then Exit Sub
            drawingContext.PushOpacity(Owner.BorderOpacity)
            ' The stroke is centred on the edge of the RenderSize rectangle, so half of
            ' BorderThickness falls outside the text's bounds.
            drawingContext.DrawRectangle(Nothing, New Pen(B, Owner.BorderThickness), New Rect(Owner.RenderSize))
            drawingContext.Pop()
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Click actions declared in XAML. Only kept as the markup declares them; nothing in the
    ''' client runs them.
    ''' </summary>
    Public ReadOnly Property AddEvents As New List(Of ClickEvent)

#Region "Нажатие"

    Public Event Click(ByVal sender As Object)

    ''' <summary>
    ''' Hover is set from MouseMove, and MouseEnterStatus makes only the first move after entering
    ''' count.
    ''' </summary>
    Private Sub Button_Text_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If MouseEnterStatus Then Exit Sub
        MouseEnterStatus = True
        If Enable Then SetColor = 1
    End Sub

    Private Sub Button_Text_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        MouseEnterStatus = False
        ' Leaving also drops a pressed state back to 0, which stops a press that leaves the
        ' control from clicking.
        If Enable Then SetColor = 0

    End Sub

    Private Sub Button_Text_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        If Enable Then SetColor = 2
    End Sub

    Private Sub Button_Text_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
        If Not Enable Or Not MouseEnterStatus Then Exit Sub
        ' Only state 2 clicks. Example: press (2), move out (0), move back in (1), then release:
        ' the state is 1, so no Click is raised.
        If SetColor = 2 Then
            RaiseEvent Click(Me)
            ' A Click handler may disable the control, so Enable is read again. Otherwise state 1
            ' would replace the disabled colours.
            If Enable Then SetColor = 1
        End If
    End Sub

#End Region


End Class

''' <summary>
''' One entry of Button_Text.AddEvents as declared in XAML (data only).
''' </summary>
Public Class ClickEvent
    Public Property RunOpen As Boolean
    Public Property SendValues As String
    Public ReadOnly Property RequestValues As New List(Of TExec)
End Class

''' <summary>
''' One step of a ClickEvent as declared in XAML (data only). R, P, xR and xP take bindings, so
''' they are dependency properties.
''' </summary>
Public Class TExec
    Inherits DependencyObject
    Public Property TypeS As String
    Public Property ExecT As String
    Public Property Val As String
    Public Property Src As String

    ''' <summary>
    ''' Each property is registered under the same name as its wrapper below, with default metadata,
    ''' so it defaults to Nothing. Bindings set the value directly and do not pass through the
    ''' wrappers.
    ''' </summary>
    Public Shared ReadOnly RProperty As DependencyProperty = DependencyProperty.Register("R", GetType(Object), GetType(TExec))
    Public Shared ReadOnly PProperty As DependencyProperty = DependencyProperty.Register("P", GetType(Object), GetType(TExec))
    Public Shared ReadOnly xRProperty As DependencyProperty = DependencyProperty.Register("xR", GetType(Object), GetType(TExec))
    Public Shared ReadOnly xPProperty As DependencyProperty = DependencyProperty.Register("xP", GetType(Object), GetType(TExec))
    Public Property R As Object
        Get
            Return GetValue(RProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(RProperty, value)
        End Set
    End Property
    Public Property P As Object
        Get
            Return GetValue(PProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(PProperty, value)
        End Set
    End Property
    Public Property xR As Object
        Get
            Return GetValue(xRProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(xRProperty, value)
        End Set
    End Property
    Public Property xP As Object
        Get
            Return GetValue(xPProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(xPProperty, value)
        End Set
    End Property
End Class
