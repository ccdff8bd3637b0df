Option Strict On
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Markup


<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
Partial Public Class R6P1_Full
    Inherits Global.System.Windows.Controls.UserControl
    Implements Global.System.Windows.Markup.IComponentConnector
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",10)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents GeneralStack As Global.System.Windows.Controls.StackPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",21)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Title As Global.System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",24)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Logo As Global.TalmeLin.El_EditLogo
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",25)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents RateView As Global.TalmeLin.El_Rating
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",35)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents DescrPanel As Global.System.Windows.Controls.StackPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",38)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tb1 As Global.System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",39)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Descr As Global.TalmeLin.El_EditDescrBox
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",46)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents OtherInfoPanel As Global.System.Windows.Controls.StackPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",47)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents OtherInfo As Global.TalmeLin.El_EditStr
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",52)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScreenShots As Global.TalmeLin.El_ScreenPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",61)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents NamePanel As Global.System.Windows.Controls.WrapPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",63)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tb3 As Global.System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",64)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents MyName As Global.TalmeLin.El_EditStr
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",77)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents NameExistBlock As Global.System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",87)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents GenrePanel As Global.System.Windows.Controls.WrapPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",88)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Genre As Global.TalmeLin.El_EditGenre
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",89)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents AuthorPanel As Global.System.Windows.Controls.WrapPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",90)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Author As Global.TalmeLin.El_EditStr
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",91)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents LicensePanel As Global.System.Windows.Controls.WrapPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",92)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents License As Global.TalmeLin.El_EditStr
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",93)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents OrientationPanel As Global.System.Windows.Controls.WrapPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",94)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Orientation As Global.TalmeLin.El_EditStr
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",95)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents SizePixelPanel As Global.System.Windows.Controls.WrapPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",96)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents SizePixel As Global.TalmeLin.El_EditStr
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",97)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents FonPanel As Global.System.Windows.Controls.WrapPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",98)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Fon As Global.TalmeLin.El_EditStr
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",99)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents LinkSourcePanel As Global.System.Windows.Controls.WrapPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",100)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents LinkSource As Global.TalmeLin.El_EditStrLink
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",101)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents DataSourcePanel As Global.System.Windows.Controls.WrapPanel
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",102)
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents DataSource As Global.TalmeLin.El_EditStr
    
    #End ExternalSource
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/TalmeLin;component/elements/razdels/fullview/r6p1_full.xaml", Global.System.UriKind.Relative)
        
        #ExternalSource("..\..\..\..\Elements\Razdels\FullView\R6P1_Full.xaml",1)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Friend Function _CreateDelegate(ByVal delegateType As Global.System.Type, ByVal handler As String) As Global.System.Delegate Implements Global.System.Windows.Markup.IComponentConnector._CreateDelegate
        Return Global.System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.GeneralStack = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 2) Then
            Me.Title = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 3) Then
            Me.Logo = CType(target,Global.TalmeLin.El_EditLogo)
            Return
        End If
        If (connectionId = 4) Then
            Me.RateView = CType(target,Global.TalmeLin.El_Rating)
            Return
        End If
        If (connectionId = 5) Then
            Me.DescrPanel = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 6) Then
            Me.tb1 = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 7) Then
            Me.Descr = CType(target,Global.TalmeLin.El_EditDescrBox)
            Return
        End If
        If (connectionId = 8) Then
            Me.OtherInfoPanel = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 9) Then
            Me.OtherInfo = CType(target,Global.TalmeLin.El_EditStr)
            Return
        End If
        If (connectionId = 10) Then
            Me.ScreenShots = CType(target,Global.TalmeLin.El_ScreenPanel)
            Return
        End If
        If (connectionId = 11) Then
            Me.NamePanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 12) Then
            Me.tb3 = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 13) Then
            Me.MyName = CType(target,Global.TalmeLin.El_EditStr)
            Return
        End If
        If (connectionId = 14) Then
            Me.NameExistBlock = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 15) Then
            Me.GenrePanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 16) Then
            Me.Genre = CType(target,Global.TalmeLin.El_EditGenre)
            Return
        End If
        If (connectionId = 17) Then
            Me.AuthorPanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 18) Then
            Me.Author = CType(target,Global.TalmeLin.El_EditStr)
            Return
        End If
        If (connectionId = 19) Then
            Me.LicensePanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 20) Then
            Me.License = CType(target,Global.TalmeLin.El_EditStr)
            Return
        End If
        If (connectionId = 21) Then
            Me.OrientationPanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 22) Then
            Me.Orientation = CType(target,Global.TalmeLin.El_EditStr)
            Return
        End If
        If (connectionId = 23) Then
            Me.SizePixelPanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 24) Then
            Me.SizePixel = CType(target,Global.TalmeLin.El_EditStr)
            Return
        End If
        If (connectionId = 25) Then
            Me.FonPanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 26) Then
            Me.Fon = CType(target,Global.TalmeLin.El_EditStr)
            Return
        End If
        If (connectionId = 27) Then
            Me.LinkSourcePanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 28) Then
            Me.LinkSource = CType(target,Global.TalmeLin.El_EditStrLink)
            Return
        End If
        If (connectionId = 29) Then
            Me.DataSourcePanel = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        If (connectionId = 30) Then
            Me.DataSource = CType(target,Global.TalmeLin.El_EditStr)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
