Option Strict On
Option Explicit On


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Ab_Setting_ParamButton
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents myBorder As System.Windows.Shapes.Rectangle

    Friend WithEvents LIndicator As System.Windows.Shapes.Rectangle

    Friend WithEvents RIndicator As System.Windows.Shapes.Rectangle

    Friend WithEvents Descr As System.Windows.Controls.TextBlock

    Friend WithEvents Err As System.Windows.Controls.TextBlock

    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/TalmeLin;component/elements/razdels/aboutpages/aboutel/ab_setting_parambutto" & _
                "n.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.myBorder = CType(target, System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 2) Then
            Me.LIndicator = CType(target, System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 3) Then
            Me.RIndicator = CType(target, System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 4) Then
            Me.Descr = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 5) Then
            Me.Err = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        Me._contentLoaded = True
    End Sub
End Class
