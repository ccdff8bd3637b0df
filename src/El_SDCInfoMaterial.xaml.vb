Imports System.Windows.Media

Public Class El_SDCInfoMaterial
    ''' <summary>
    ''' 0 means views, 1 means downloads, and every other value (2 to 255) means comments. Until
    ''' this is first assigned, the block stays empty and has no tooltip, even though the getter
    ''' returns 0.
    ''' </summary>
    Public Property TypeInfo As Byte
        Get
            Return _TypeInfo
        End Get
        Set(value As Byte)
            _TypeInfo = value
            Select Case _TypeInfo
                Case 0
                    TypeBlock.Text = "I"
                    TypeBlock.Foreground = New SolidColorBrush(Color.FromRgb(0, 175, 193))
                    Me.ToolTip = "Количество просмотров"

                Case 1
                    TypeBlock.Text = "H"
                    TypeBlock.Foreground = New SolidColorBrush(Color.FromRgb(35, 193, 0))
                    Me.ToolTip = "Количество загрузок"

                Case Else
                    TypeBlock.Text = "J"
                    TypeBlock.Foreground = New SolidColorBrush(Color.FromRgb(193, 175, 0))
                    Me.ToolTip = "Количество комментариев"

            End Select
        End Set
    End Property
    Dim _TypeInfo As Byte

    Public Property CountData As Integer
        Get
            Return _CountData
        End Get
        Set(value As Integer)
            _CountData = value
            ' Plain ToString in the current culture, with no grouping; negative values are shown
            ' as they are.
            CountBlock.Text = _CountData.ToString
        End Set
    End Property
    Dim _CountData As Integer
End Class
