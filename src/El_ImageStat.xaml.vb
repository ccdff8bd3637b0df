Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Animation

Public Class El_ImageStat
    Public Event ChangeCount(sender As El_ImageStat, Count As Integer)
    '"счетчик" для случаев, когда требуется строго больше 0 событий. (Например, inkbox) 
    '0 - если пропало
    '1-n - событий. При возникновении событий - обновляется счетчик и видимость

    '(если CountActive = True)
    '0- не активен,
    '1 и более- активен.

    Private SCount As Integer

    'получить/установить при переключении образа на источник по цвету
    Private _IsActive As Boolean

    Public Property TextOn As String
    Public Property TextOff As String
    Public Property TextWait As String

    Public ReadOnly Property getText As String
        Get
            If IsActive Then
                Return TextOn
            Else
                Return TextOff
            End If
        End Get
    End Property

    Public Property IsActive As Boolean
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            _IsActive = value
            If IsActive Then
                If ImageUriOn IsNot Nothing Then ImgStatus.Source = New System.Windows.Media.Imaging.BitmapImage(ImageUriOn)
            Else
                If ImageUriOff IsNot Nothing Then ImgStatus.Source = New System.Windows.Media.Imaging.BitmapImage(ImageUriOff)
            End If
        End Set
    End Property
    Public Property ImageUriOn As Uri
    Public Property ImageUriOff As Uri

    Public Property CountActive As Boolean

    Public Property Count As Integer
        Get
            Return SCount
        End Get
        Set(value As Integer)
            If SCount <> value Then
                SCount = value
                If SCount = 0 Then
                    CountGrid.Visibility = Visibility.Hidden
                    If CountActive Then
                        IsActive = False
                    End If
                ElseIf SCount > 0 Then
                    If CountGrid.IsVisible = False Then CountGrid.Visibility = Visibility.Visible
                    TCount.Text = SCount.ToString
                    If CountActive Then
                        IsActive = True
                    End If
                End If
                RaiseEvent ChangeCount(Me, SCount)
            End If
        End Set
    End Property
End Class
