Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Shows a duration in seconds; AllSeconds is the pending value and AllSecondsOld the committed
''' one, and 0 seconds is shown as the "Не указано" placeholder.
''' </summary>
Public Class El_EditTime
    Inherits TextBlock
    Public statEdit As Boolean = False
    Private myColorDefault As Brush
    ''' <summary>
    ''' The committed seconds, restored when editing is cancelled and updated by SaveChanges.
    ''' </summary>
    Public AllSecondsOld As Integer
    Public AllSeconds As Integer
    Public Sub Init(TimeSeconds As Integer, TypeShow As Byte)
        AllSecondsOld = TimeSeconds
        AllSeconds = TimeSeconds
        ' Zero is shown as the placeholder instead of a formatted time.
        If TimeSeconds = 0 Then
            Text = "Не указано"
        Else
            Text = ModFS.MFS_GetTimeStringFromSec(TimeSeconds, 0)
        End If
    End Sub
    Private Sub OnClick(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If Not Editor Then Exit Sub
        Dim n As New TimeEditWi With {.Owner = Application.Current.MainWindow}
        n.Init(AllSeconds)
        n.ShowDialog()
        ' The dialog result becomes the pending value only; AllSecondsOld keeps the committed one.
        AllSeconds = n.returnTime
        If AllSeconds = 0 Then
            Text = "Не указано"
        Else
            Text = ModFS.MFS_GetTimeStringFromSec(AllSeconds, 0)
        End If
    End Sub
    Public Property Editor() As Boolean
        Set(value As Boolean)
            statEdit = value
            If value Then
                Foreground = Brushes.Gold
                Cursor = Cursors.Hand
            Else
                Foreground = myColorDefault
                Cursor = Cursors.Arrow
                ' Cancelling resets the pending seconds and shows the committed value again.
                AllSeconds = AllSecondsOld
                If AllSecondsOld = 0 Then
                    Text = "Не указано"
                Else
                    Text = ModFS.MFS_GetTimeStringFromSec(AllSecondsOld, 0)
                End If
            End If
        End Set
        Get
            Return statEdit
        End Get
    End Property
    ''' <summary>
    ''' Copy before Editor = False, because Editor resets AllSeconds from AllSecondsOld.
    ''' </summary>
    Public Sub SaveChanges()
        AllSecondsOld = AllSeconds
        Editor = False
    End Sub
    ''' <summary>
    ''' While editing, the setter changes only the pending value; otherwise it sets both values, so
    ''' the value becomes committed at once.
    ''' </summary>
    Public Property TimeData As Integer
        Set(value As Integer)
            If statEdit Then
                AllSeconds = value
                If AllSeconds = 0 Then
                    Text = "Не указано"
                Else
                    Text = ModFS.MFS_GetTimeStringFromSec(AllSeconds, 0)
                End If
            Else
                AllSeconds = value
                AllSecondsOld = value
                If AllSeconds = 0 Then
                    Text = "Не указано"
                Else
                    Text = ModFS.MFS_GetTimeStringFromSec(AllSeconds, 0)
                End If
            End If
        End Set
        Get
            ' While editing this returns the pending seconds, or 0 when the placeholder is shown;
            ' otherwise it returns the committed seconds.
            If statEdit Then
                If Text = "Не указано" Then Return 0
                Return AllSeconds
            Else
                Return AllSecondsOld
            End If
        End Get
    End Property
    Public Property DefaultColor As Brush
        Set(value As Brush)
            myColorDefault = value
            Foreground = value
        End Set
        Get
            Return Foreground
        End Get
    End Property
    ''' <summary>
    ''' Another name for DefaultColor, so setting it also changes the brush that is restored when
    ''' leaving edit mode.
    ''' </summary>
    Public Property ColorScheme As Brush
        Set(value As Brush)
            DefaultColor = value
        End Set
        Get
            Return DefaultColor
        End Get
    End Property
End Class
