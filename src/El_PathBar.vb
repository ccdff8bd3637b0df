Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Path bar: the path text given as content, with a delete item docked at its right. The About
''' layer's bar (MainWindow.OptionCopy_Path) hides the delete item.
''' </summary>
Public Class El_PathBar
    Inherits DockPanel
    Public ReadOnly deleteItem As New Button With {.Content = "✕", .Background = Nothing, .BorderBrush = Nothing, .Foreground = Media.Brushes.Gray}

    Public Sub New()
        DockPanel.SetDock(deleteItem, Dock.Right)
        Children.Add(deleteItem)
    End Sub
End Class
