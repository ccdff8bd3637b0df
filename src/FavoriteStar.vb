Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Star that shows whether a material is in the user's favourites (filled) or not (outline).
''' A click adds or removes it on the server and the star follows the server's answer.
''' </summary>
Public Class FavoriteStar
    Inherits UserControl

    Private Razdel, Podrazdel As Byte
    Private MaterialID As Integer
    Private IsFavorite As Boolean
    Private Star As New Path With {.Data = Geometry.Parse("M 5,0 L 6.2,3.6 L 10,3.6 L 6.9,5.9 L 8.1,9.5 L 5,7.3 L 1.9,9.5 L 3.1,5.9 L 0,3.6 L 3.8,3.6 Z"),
                                   .Stretch = Stretch.Uniform, .StrokeThickness = 1}

    Public Sub New()
        ' Previews without their own size get 20 x 20; a Width or Height set in XAML wins.
        Width = 20
        Height = 20
        Background = Brushes.Transparent
        Cursor = Cursors.Hand
        Content = Star
        ShowState()
    End Sub

    ''' <summary>
    ''' May be called from a worker thread. IsFavorite comes as the material's "Избранное" value.
    ''' </summary>
    Public Sub Init(Razdel As Byte, Podrazdel As Byte, MaterialID As Integer, IsFavorite As Boolean)
        Me.Razdel = Razdel
        Me.Podrazdel = Podrazdel
        Me.MaterialID = MaterialID
        Me.IsFavorite = IsFavorite
        Dispatcher.Invoke(AddressOf ShowState)
    End Sub

    Private Sub ShowState()
        If IsFavorite Then
            Star.Fill = Brushes.Gold
            Star.Stroke = Brushes.Orange
            ToolTip = "Удалить из избранного"
        Else
            Star.Fill = Brushes.Transparent
            Star.Stroke = Brushes.DarkGray
            ToolTip = "Добавить в избранное"
        End If
    End Sub

    Private Sub FavoriteStar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Handled keeps the click from reaching the preview tile, which would open the full view.
        e.Handled = True
        Dim NewState As Boolean = Not IsFavorite
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          If MBD_SetOrUpdFavorite(Razdel, Podrazdel, MaterialID, NewState, Dispatcher) Then
                                                              IsFavorite = NewState
                                                              Dispatcher.Invoke(AddressOf ShowState)
                                                          End If
                                                      End Sub)
    End Sub
End Class

''' <summary>
''' The favourite star of the full view's action panel, sized like the panel's buttons.
''' </summary>
Public Class Button_Favorite
    Inherits FavoriteStar

    Public Sub New()
        Width = getVSize(26)
        Height = getVSize(26)
        Padding = New Thickness(3)
    End Sub
End Class
