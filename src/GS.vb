Imports System.Windows
Imports System.Windows.Markup

''' <summary>
''' Attached flag IsMain that XAML sets on elements (El_LinkClickCounter); nothing reads it yet.
''' </summary>
Public Class GS
    Public Shared ReadOnly IsMainProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsMain", GetType(Boolean), GetType(GS), New PropertyMetadata(False))

    Public Shared Function GetIsMain(Element As DependencyObject) As Boolean
        Return Element.GetValue(IsMainProperty)
    End Function

    Public Shared Sub SetIsMain(Element As DependencyObject, Value As Boolean)
        Element.SetValue(IsMainProperty, Value)
    End Sub
End Class

''' <summary>
''' Gives XAML a size scaled like ModFS.getVSize scales sizes in code; VarName is the size before
''' scaling, e.g. FontSize="{ModFS:ModFS_VISUAL VarName=7}".
''' </summary>
Public Class ModFS_VISUAL
    Inherits MarkupExtension

    Public Property VarName As String

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return getVSize(Val(VarName))
    End Function
End Class
