' Gives GlowFrame a CornerRadius dependency property with no registered metadata, so it starts at
' CornerRadius's default value and can be set from styles or bindings.
Imports System.ComponentModel

Public Class GlowFrame
    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty = DependencyProperty.Register(
        "CornerRadius",
        GetType(CornerRadius),
        GetType(GlowFrame))
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Property CornerRadius As CornerRadius
        Get
            Return CType(GetValue(CornerRadiusProperty), CornerRadius)
        End Get
        Set(value As CornerRadius)
            SetValue(CornerRadiusProperty, value)
        End Set
    End Property
End Class
