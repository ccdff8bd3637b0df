' Hosts a button with two overlapping paths: a closed one and an open one. Only one of them is
' visible at a time, chosen by IsOpen. Mouse enter and leave handlers recolour whichever path is
' under the pointer by editing its stroke and its radial gradient stops in place. ColorType
' chooses the hover palette for the closed path only.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class El_MenuListButton
    ''' <summary>
    ''' Backing field for IsOpen. It starts False, so the first set to True is a real change.
    ''' </summary>
    Private _IsOpen As Boolean = False
    ''' <summary>
    ''' Read only on hover of the closed path. The values 1 to 5 pick a palette. Any other value,
    ''' including the default 0, leaves the path's colours unchanged on enter.
    ''' </summary>
    Public Property ColorType As Byte
    Public Property IsOpen As Boolean
        Get
            Return _IsOpen
        End Get
        Set(value As Boolean)
            ' Setting the current value again does nothing, so visibility is only touched on a
            ' real change.
            If value = _IsOpen Then Return
            _IsOpen = value
            If _IsOpen Then
                ' Hidden rather than Collapsed keeps each path's layout space, so swapping them
                ' does not move the button.
                myPathClose.Visibility = Visibility.Hidden
                myPathOpen.Visibility = Visibility.Visible
            Else
                myPathClose.Visibility = Visibility.Visible
                myPathOpen.Visibility = Visibility.Hidden
            End If
        End Set
    End Property

    Private Sub myPathClose_MouseEnter(sender As Object, e As MouseEventArgs) Handles myPathClose.MouseEnter
        Select Case ColorType
            Case 1
                myPathClose.Stroke = New SolidColorBrush(Color.FromRgb(240, 138, 116))
                ' Requires Fill to be a RadialGradientBrush with at least two stops that can be
                ' modified. Stop 0 is the inner colour and stop 1 the outer one.
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(0).Color = Color.FromRgb(200, 150, 150)
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromRgb(200, 0, 0)
            Case 2
                ' For example, ColorType 2 gives a yellow stroke and a gradient running from
                ' (200,200,150) to (180,180,0).
                myPathClose.Stroke = New SolidColorBrush(Color.FromRgb(240, 240, 116))
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(0).Color = Color.FromRgb(200, 200, 150)
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromRgb(180, 180, 0)
            Case 3
                myPathClose.Stroke = New SolidColorBrush(Color.FromRgb(138, 240, 116))
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(0).Color = Color.FromRgb(150, 200, 150)
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 200, 0)
            Case 4
                myPathClose.Stroke = New SolidColorBrush(Color.FromRgb(116, 138, 240))
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(0).Color = Color.FromRgb(150, 150, 200)
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromRgb(0, 180, 180)
            Case 5
                myPathClose.Stroke = New SolidColorBrush(Color.FromRgb(240, 116, 240))
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(0).Color = Color.FromRgb(200, 150, 200)
                CType(myPathClose.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromRgb(180, 0, 180)
        End Select
    End Sub

    Private Sub myPathClose_MouseLeave(sender As Object, e As MouseEventArgs) Handles myPathClose.MouseLeave
        ' Restores one neutral grey look whatever ColorType was, so every palette leaves the same
        ' resting state.
        myPathClose.Stroke = New SolidColorBrush(Color.FromRgb(220, 220, 220))
        CType(myPathClose.Fill, RadialGradientBrush).GradientStops(0).Color = Colors.White
        CType(myPathClose.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromRgb(100, 100, 100)
    End Sub

    Private Sub myPathOpen_MouseEnter(sender As Object, e As MouseEventArgs) Handles myPathOpen.MouseEnter

        myPathOpen.Stroke = New SolidColorBrush(Color.FromRgb(220, 190, 100))
        ' Only the outer stop and the stroke change on hover. Stop 0 keeps whatever colour it
        ' already has.
        CType(myPathOpen.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromRgb(180, 120, 70)
    End Sub

    Private Sub myPathOpen_MouseLeave(sender As Object, e As MouseEventArgs) Handles myPathOpen.MouseLeave

        ' Puts back the open path's resting stroke and outer colour.
        myPathOpen.Stroke = New SolidColorBrush(Color.FromRgb(166, 147, 86))
        CType(myPathOpen.Fill, RadialGradientBrush).GradientStops(1).Color = Color.FromRgb(114, 62, 0)
    End Sub
End Class
