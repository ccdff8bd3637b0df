' Holds three layout panels in one cell and shows exactly one of them, chosen by Type: 1 shows a
' Grid, 2 a StackPanel, and anything else a WrapPanel. ChildrenMulti and FirstLoadContent give
' callers the panel for the current Type, so children must be added after Type is set. Switching
' Type later hides the old panel together with its children rather than moving them.
Imports System.Windows
Imports System.Windows.Controls

Public Class MultiContentEl
    Inherits Grid
    Private myGrid As New Grid
    Private myStackPanel As New StackPanel
    Private myWrapPanel As New WrapPanel
    ''' <summary>
    ''' Starts at 1, matching the constructor, where only the Grid is left visible.
    ''' </summary>
    Private meType As Byte = 1

    Public Sub New()
        Me.Children.Add(myGrid)
        Me.Children.Add(myStackPanel)
        Me.Children.Add(myWrapPanel)
        myStackPanel.Visibility = Visibility.Collapsed
        myWrapPanel.Visibility = Visibility.Collapsed
    End Sub

    Public Property Type As Byte
        Get
            Return meType
        End Get
        Set(value As Byte)
            ' The Grid's row and column definitions are cleared on every assignment, before the
            ' equality check, so even reassigning the same Type resets the Grid's layout.
            If myGrid.ColumnDefinitions.Count > 0 Then myGrid.ColumnDefinitions.Clear()
            If myGrid.RowDefinitions.Count > 0 Then myGrid.RowDefinitions.Clear()
            If meType = value Then Exit Property
            meType = value

            Select Case meType
                Case 1
                    myGrid.Visibility = Visibility.Visible
                    myStackPanel.Visibility = Visibility.Collapsed
                    myWrapPanel.Visibility = Visibility.Collapsed
                Case 2
                    myGrid.Visibility = Visibility.Collapsed
                    myStackPanel.Visibility = Visibility.Visible
                    myWrapPanel.Visibility = Visibility.Collapsed
                Case Else
                    myGrid.Visibility = Visibility.Collapsed
                    myStackPanel.Visibility = Visibility.Collapsed
                    myWrapPanel.Visibility = Visibility.Visible
            End Select
        End Set
    End Property

    Public ReadOnly Property ChildrenMulti As UIElementCollection
        Get
            ' Uses the same mapping as the setter: any code other than 1 or 2 returns the
            ' WrapPanel's children.
            Select Case meType
                Case 1
                    Return myGrid.Children
                Case 2
                    Return myStackPanel.Children
                Case Else ' 3
                    Return myWrapPanel.Children
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The panel that is visible now (the owner of ChildrenMulti).
    ''' </summary>
    Public ReadOnly Property FirstLoadContent As Panel
        Get
            If meType = 1 Then Return myGrid
            If meType = 2 Then Return myStackPanel
            Return myWrapPanel
        End Get
    End Property
End Class
