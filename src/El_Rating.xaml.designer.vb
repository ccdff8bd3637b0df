<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class El_Rating
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''Element 'FonBR' name.
    '''</summary>
    Friend WithEvents FonBR As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''Element 'FonR' name.
    '''</summary>
    Friend WithEvents FonR As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''Element 'NameRating' name.
    '''</summary>
    Friend WithEvents NameRating As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''Element 'NumRating' name.
    '''</summary>
    Friend WithEvents NumRating As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''Element 'SeparR' name.
    '''</summary>
    Friend WithEvents SeparR As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''Element 'SetRPanel' name.
    '''</summary>
    Friend WithEvents SetRPanel As System.Windows.Controls.StackPanel
    
    '''<summary>
    '''Element 'SetR1' name.
    '''</summary>
    Friend WithEvents SetR1 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''Element 'SetR2' name.
    '''</summary>
    Friend WithEvents SetR2 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''Element 'SetR3' name.
    '''</summary>
    Friend WithEvents SetR3 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''Element 'SetR4' name.
    '''</summary>
    Friend WithEvents SetR4 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''Element 'SetR5' name.
    '''</summary>
    Friend WithEvents SetR5 As System.Windows.Controls.TextBlock
    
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
        Dim resourceLocater As System.Uri = New System.Uri("/TalmeLin;component/elements/razdels/elements/el_rating.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.FonBR = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 2) Then
            Me.FonR = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 3) Then
            Me.NameRating = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 4) Then
            Me.NumRating = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 5) Then
            Me.SeparR = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 6) Then
            Me.SetRPanel = CType(target,System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 7) Then
            Me.SetR1 = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 8) Then
            Me.SetR2 = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 9) Then
            Me.SetR3 = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 10) Then
            Me.SetR4 = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 11) Then
            Me.SetR5 = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
