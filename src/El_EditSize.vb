Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Shows a byte count formatted by ModFS.getStringFromByte; NewSize is the pending value, and
''' DefaultSize is the committed value used when editing is cancelled.
''' </summary>
Public Class El_EditSize
    Inherits TextBlock
    Public statEdit As Boolean = False
    Private myColorDefault As Brush

    Private Property DefaultSize As Double
    ''' <summary>
    ''' The pending size, in the same unit that was passed to Init; it is reset to DefaultSize when
    ''' Editor is turned off.
    ''' </summary>
    Property NewSize As Double
    Public Sub Init(SizeByte As Double)
        ' The same formatting arguments are used in every place, so the display looks the same
        ' after init, edit and revert.
        Me.Text = ModFS.getStringFromByte(SizeByte, 1, 2, 2, 3, 4)
        NewSize = SizeByte
        DefaultSize = SizeByte
    End Sub
    Private Sub tDataClick(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If Not Editor Then Exit Sub
        Dim n As New SizeEditWi With {.Owner = Application.Current.MainWindow}
        ' The dialog gets the formatted text, not the raw number, and its NowSetSize becomes the
        ' new byte count.
        n.Init(Me.Text)
        n.ShowDialog()
        Me.Text = ModFS.getStringFromByte(n.NowSetSize, 1, 2, 2, 3, 4)
        NewSize = n.NowSetSize
    End Sub
    Public Property Editor() As Boolean
        Set(value As Boolean)
            statEdit = value
            If value Then
                Foreground = Brushes.Pink
                Cursor = Cursors.Hand
            Else
                Foreground = myColorDefault
                Cursor = Cursors.Arrow
                ' Leaving edit mode without SaveChanges throws away the pending size.
                NewSize = DefaultSize
                Text = ModFS.getStringFromByte(DefaultSize, 1, 2, 2, 3, 4)
            End If
        End Set
        Get
            Return statEdit
        End Get
    End Property
    Public Sub SaveChanges()
        ' The pending size is committed before Editor = False, because Editor resets NewSize from
        ' DefaultSize.
        DefaultSize = NewSize
        Editor = False
    End Sub
    Public Property DefaultColor As Brush
        Set(value As Brush)
            myColorDefault = value
            Foreground = value
        End Set
        Get
            Return Foreground
        End Get
    End Property
End Class
