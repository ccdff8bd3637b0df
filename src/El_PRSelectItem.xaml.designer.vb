<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class El_PRSelectItem
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents TopLine As System.Windows.Shapes.Line

    Friend WithEvents LineColor As System.Windows.Media.GradientStop

    Friend WithEvents BottomLine As System.Windows.Shapes.Line

    Friend WithEvents DotTop As System.Windows.Shapes.Path

    Friend WithEvents DotTopC1 As System.Windows.Media.GradientStop

    Friend WithEvents DotTopC2 As System.Windows.Media.GradientStop

    Friend WithEvents DotBottom As System.Windows.Shapes.Path

    Friend WithEvents FonDescr As System.Windows.Shapes.Rectangle

    Friend WithEvents gfon As System.Windows.Media.GradientStop

    Friend WithEvents PRNameBlock As System.Windows.Controls.TextBlock

    Friend WithEvents LeftArrow As TalmeLin.D_El_SelectArrow

    Friend WithEvents RightArrow As TalmeLin.D_El_SelectArrow

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/TalmeLin;component/elements/razdels/elements/el_prselectitem.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.TopLine = CType(target,System.Windows.Shapes.Line)
            Return
        End If
        If (connectionId = 2) Then
            Me.LineColor = CType(target,System.Windows.Media.GradientStop)
            Return
        End If
        If (connectionId = 3) Then
            Me.BottomLine = CType(target,System.Windows.Shapes.Line)
            Return
        End If
        If (connectionId = 4) Then
            Me.DotTop = CType(target,System.Windows.Shapes.Path)
            Return
        End If
        If (connectionId = 5) Then
            Me.DotTopC1 = CType(target,System.Windows.Media.GradientStop)
            Return
        End If
        If (connectionId = 6) Then
            Me.DotTopC2 = CType(target,System.Windows.Media.GradientStop)
            Return
        End If
        If (connectionId = 7) Then
            Me.DotBottom = CType(target,System.Windows.Shapes.Path)
            Return
        End If
        If (connectionId = 8) Then
            Me.FonDescr = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 9) Then
            Me.gfon = CType(target,System.Windows.Media.GradientStop)
            Return
        End If
        If (connectionId = 10) Then
            Me.PRNameBlock = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 11) Then
            Me.LeftArrow = CType(target,TalmeLin.D_El_SelectArrow)
            Return
        End If
        If (connectionId = 12) Then
            Me.RightArrow = CType(target,TalmeLin.D_El_SelectArrow)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
