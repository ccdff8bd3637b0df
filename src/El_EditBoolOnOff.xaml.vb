' Code-behind for a control that shows a named on/off flag as a coloured glyph and lets the user
' toggle it by clicking, but only while Editor is true. Leaving editor mode puts the flag back to
' DefaultBoolStatus and restores the tooltip it hid.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Public Class El_EditBoolOnOff

    Public Property ParamName As String
        Set(value As String)
            NameBool.Text = value
        End Set
        Get
            Return NameBool.Text
        End Get
    End Property

    Private _BoolStatus As Boolean
    ''' <summary>
    ''' The setter repaints StatusBool on every assignment, so the glyph and colour always follow
    ''' the stored flag.
    ''' </summary>
    Public Property BoolStatus As Boolean
        Set(value As Boolean)
            _BoolStatus = value
            If (BoolStatus) Then
                StatusBool.Text = "K"
                StatusBool.Foreground = Brushes.Lime
            Else
                StatusBool.Text = "6"
                StatusBool.Foreground = Brushes.Red
            End If

        End Set
        Get
            Return _BoolStatus
        End Get
    End Property

    Private _DefaultBoolStatus As Boolean
    ''' <summary>
    ''' Setting the default also overwrites the current status.
    ''' </summary>
    Public Property DefaultBoolStatus As Boolean
        Set(value As Boolean)
            _DefaultBoolStatus = value
            BoolStatus = _DefaultBoolStatus
        End Set
        Get
            Return _DefaultBoolStatus
        End Get
    End Property


    ''' <summary>
    ''' Keeps the tooltip hidden during editing so it can be put back afterwards.
    ''' </summary>
    Private ToolTipSave As Object
    Private _Editor As Boolean
    Public Property Editor As Boolean
        Set(value As Boolean)
            _Editor = value
            If value Then
                Me.Cursor = System.Windows.Input.Cursors.Hand
                NameBool.Foreground = New SolidColorBrush(Color.FromRgb(&HA1, &HFF, &HC7))
                ToolTipSave = Me.ToolTip
                Me.ToolTip = Nothing
            Else
                Me.Cursor = System.Windows.Input.Cursors.Arrow
                NameBool.Foreground = New SolidColorBrush(Color.FromRgb(&HE6, &HE6, &HE6))
                ' Any toggles made while editing are discarded here.
                BoolStatus = DefaultBoolStatus
                If ToolTipSave IsNot Nothing Then Me.ToolTip = ToolTipSave
            End If
        End Set
        Get
            Return _Editor
        End Get
    End Property

    Private Sub Grid_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' Outside editor mode, clicks leave the flag unchanged.
        If _Editor Then BoolStatus = Not BoolStatus
    End Sub

    Private Sub El_EditBoolOnOff_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
        If _Editor Then NameBool.Foreground = New SolidColorBrush(Color.FromRgb(&H0, &HE8, &HFF))
    End Sub

    Private Sub El_EditBoolOnOff_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
        ' Returns to the same colour that editor mode sets.
        If _Editor Then NameBool.Foreground = New SolidColorBrush(Color.FromRgb(&HA1, &HFF, &HC7))
    End Sub


End Class
