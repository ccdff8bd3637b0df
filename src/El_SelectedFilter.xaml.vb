' Shows one active filter as a removable chip whose reset button raises ResetFilter, fades the
' chip out and then takes it out of its WrapPanel; isDefault switches between a grey look with the
' button hidden and an orange one with it shown.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Public Class El_SelectedFilter
    Public Event ResetFilter(sender As El_SelectedFilter)

    Public Property isDefault As Boolean
        Get
            Return Me._Default
        End Get
        Set(value As Boolean)
            Me._Default = value
            If value Then
                ' Hidden rather than Collapsed keeps the button's space, so the chip keeps its
                ' size when toggled.
                ResetButton.Visibility = Visibility.Hidden
                Me.Border.BorderBrush = New SolidColorBrush(Color.FromRgb(150, 150, 150))
            Else
                ResetButton.Visibility = Visibility.Visible
                Me.Border.BorderBrush = New SolidColorBrush(Color.FromRgb(233, 152, 0))
            End If
        End Set
    End Property
    Private _Default As Boolean
    Public Property Title As String
        Get
            Return Me.Descr.Text
        End Get
        Set(value As String)
            Me.Descr.Text = value
        End Set
    End Property

    Public Property Category As String
    Public Property ParamMin As Integer
    Public Property ParamMax As Integer
    Public Property ParamStr As Integer
    Private Sub ResetButton_Click(sender As Object) Handles ResetButton.Click
        ' The event is raised before the fade starts, so handlers still see the chip in its panel.
        RaiseEvent ResetFilter(Me)
        Dim fade As New DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
        AddHandler fade.Completed, AddressOf fade_Completed
        Me.BeginAnimation(UIElement.OpacityProperty, fade)
    End Sub
    Private Sub fade_Completed(sender As Object, e As EventArgs)
        ' Removal waits for the 0.2 second fade; the parent must be a WrapPanel, otherwise the
        ' cast fails.
        CType(Me.Parent, WrapPanel).Children.Remove(Me)
    End Sub
End Class
