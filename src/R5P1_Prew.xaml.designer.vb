'''<summary>
'''R5P1_Prew
'''</summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class R5P1_Prew
    Inherits TalmeLin.PrewEl
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''ElBase элемент.
    '''</summary>
    Friend WithEvents ElBase As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''LightBorder элемент.
    '''</summary>
    Friend WithEvents LightBorder As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''NoneBorder элемент.
    '''</summary>
    Friend WithEvents NoneBorder As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''Favorite элемент.
    '''</summary>
    Friend WithEvents Favorite As Global.TalmeLin.FavoriteStar
    
    '''<summary>
    '''InfoPanel элемент.
    '''</summary>
    Friend WithEvents InfoPanel As Global.System.Windows.Controls.WrapPanel
    
    '''<summary>
    '''TopDate элемент.
    '''</summary>
    Friend WithEvents TopDate As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''Title элемент.
    '''</summary>
    Friend WithEvents Title As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''LogoImage элемент.
    '''</summary>
    Friend WithEvents LogoImage As Global.TalmeLin.TCPImage
    
    '''<summary>
    '''Descr элемент.
    '''</summary>
    Friend WithEvents Descr As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''ShowCount элемент.
    '''</summary>
    Friend WithEvents ShowCount As Global.TalmeLin.El_SDCInfoMaterial
    
    '''<summary>
    '''LoadCount элемент.
    '''</summary>
    Friend WithEvents LoadCount As Global.TalmeLin.El_SDCInfoMaterial
    
    '''<summary>
    '''ComCount элемент.
    '''</summary>
    Friend WithEvents ComCount As Global.TalmeLin.El_SDCInfoMaterial
    
    '''<summary>
    '''Ptype элемент.
    '''</summary>
    Friend WithEvents Ptype As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''RateView элемент.
    '''</summary>
    Friend WithEvents RateView As Global.TalmeLin.El_RatingStars
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/TalmeLin;component/elements/razdels/prewview/r5p1_prew.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\..\..\Elements\Razdels\PrewView\R5P1_Prew.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.ElBase = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 2) Then
            Me.LightBorder = CType(target,Global.System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 3) Then
            Me.NoneBorder = CType(target,Global.System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 4) Then
            Me.Favorite = CType(target,Global.TalmeLin.FavoriteStar)
            Return
        End If
        If (connectionId = 5) Then
            Me.InfoPanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 6) Then
            Me.TopDate = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 7) Then
            Me.Title = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 8) Then
            Me.LogoImage = CType(target,Global.TalmeLin.TCPImage)
            Return
        End If
        If (connectionId = 9) Then
            Me.Descr = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 10) Then
            Me.ShowCount = CType(target,Global.TalmeLin.El_SDCInfoMaterial)
            Return
        End If
        If (connectionId = 11) Then
            Me.LoadCount = CType(target,Global.TalmeLin.El_SDCInfoMaterial)
            Return
        End If
        If (connectionId = 12) Then
            Me.ComCount = CType(target,Global.TalmeLin.El_SDCInfoMaterial)
            Return
        End If
        If (connectionId = 13) Then
            Me.Ptype = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 14) Then
            Me.RateView = CType(target,Global.TalmeLin.El_RatingStars)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
