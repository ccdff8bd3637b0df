' Shows a counter as a colored type glyph plus a number, optionally with an icon picture. TypeInfo
' picks the glyph letter, its color and the tooltip, and CountData fills the number text. The
' remaining properties are aliases of these two, or size and icon setters that write straight to
' TypeBlock, CountBlock and IconBlock.
Imports System.Windows.Media

Public Class El_SDCInfoMaterial
    Public Property TypeInfo As Byte
        Get
            Return _TypeInfo
        End Get
        Set(value As Byte)
            _TypeInfo = value
            ' Only 0 and 1 have their own look; every other byte, 2 through 255, shows the
            ' comments style.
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
            ' Plain ToString adds no digit grouping, so 1234 is shown as 1234.
            CountBlock.Text = _CountData.ToString
        End Set
    End Property
    Dim _CountData As Integer

    ' Other names the previews use for the same two values.
    Public Property TypeEl As Byte
        Get
            Return TypeInfo
        End Get
        Set(value As Byte)
            TypeInfo = value
        End Set
    End Property
    Public Property TypeContent As Byte
        Get
            Return TypeInfo
        End Get
        Set(value As Byte)
            TypeInfo = value
        End Set
    End Property
    Public Property DataContent As Integer
        Get
            Return CountData
        End Get
        Set(value As Integer)
            CountData = value
        End Set
    End Property
    ''' <summary>
    ''' The type by name: "ViewCount" (0), "LoadCount" (1), anything else comments (2).
    ''' </summary>
    Public Property CountStyle As String
        Get
            ' Setting "Foo" stores 2, which reads back as "ComCount". A stored TypeInfo of 7 also
            ' reads as "ComCount".
            Return If(TypeInfo = 0, "ViewCount", If(TypeInfo = 1, "LoadCount", "ComCount"))
        End Get
        Set(value As String)
            TypeInfo = If(value = "ViewCount", 0, If(value = "LoadCount", 1, 2))
        End Set
    End Property

    ''' <summary>
    ''' Font sizes of the type glyph and of the number.
    ''' </summary>
    Public Property FontSizeLuk As Double
        Get
            Return TypeBlock.FontSize
        End Get
        Set(value As Double)
            TypeBlock.FontSize = value
        End Set
    End Property
    Public Property FontSizeCount As Double
        Get
            Return CountBlock.FontSize
        End Get
        Set(value As Double)
            CountBlock.FontSize = value
        End Set
    End Property

    ''' <summary>
    ''' A picture shown before the number in place of the type glyph.
    ''' </summary>
    Public Property Icon As ImageSource
        Get
            Return IconBlock.Source
        End Get
        Set(value As ImageSource)
            ' Makes IconBlock visible on every assignment, including Nothing. TypeBlock is left as
            ' it is.
            IconBlock.Source = value
            IconBlock.Visibility = Visibility.Visible
        End Set
    End Property
    Public Property IconImage As ImageSource
        Get
            Return Icon
        End Get
        Set(value As ImageSource)
            Icon = value
        End Set
    End Property
    ''' <summary>
    ''' Size of the icon picture; the type glyph takes the height as its font size.
    ''' </summary>
    Public Property IconSize As Size
        Get
            ' Width and Height read NaN (auto) if they were never set.
            Return New Size(IconBlock.Width, IconBlock.Height)
        End Get
        Set(value As Size)
            IconBlock.Width = value.Width
            IconBlock.Height = value.Height
            ' The height doubles as the glyph font size, so IconSize and FontSizeLuk overwrite
            ' each other and the last one set wins. For example, a 24 by 24 icon gives the glyph
            ' font size 24.
            TypeBlock.FontSize = value.Height
        End Set
    End Property
End Class
