' Shows a date either as a TextBlock or as a DatePicker stacked in the same Grid cell, switching
' between them through Editor. MyDateOA exchanges the date as an OLE Automation double, with 0
' meaning that no date is set. FontSize and FontFamily style both children, while ForegroundData
' styles only the text.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class El_EditDate
    Inherits Grid
    Public WithEvents DatePic As DatePicker
    Public tData As TextBlock
    Private statEdit As Boolean
    Public statEmpty As Boolean, PercentPoint As Integer = 0, IsFilled As Boolean = False
    Public Event OnChangeData(TypeData As String, PercentPoint As Integer)
    Sub New()
        ' The picker starts hidden, and its calendar is limited to the years 1800 through 2500.
        DatePic = New DatePicker() With {.DisplayDateStart = CDate("1/1/1800"), .DisplayDateEnd = CDate("1/1/2500"), .SelectedDateFormat = DatePickerFormat.Long, .Visibility = Visibility.Hidden}
        DatePic.SetValue(DatePicker.BackgroundProperty, DependencyProperty.UnsetValue)
        DatePic.BorderBrush = Brushes.Black
        Children.Add(DatePic)
        tData = New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
        Children.Add(tData)
    End Sub
    Private Sub DatePic_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles DatePic.DataContextChanged
    End Sub
    Public Property Editor As Boolean
        Get
            Return statEdit
        End Get
        Set(value As Boolean)
            statEdit = value
            If value Then
                DatePic.Visibility = Visibility.Visible
                tData.Visibility = Visibility.Hidden
            Else
                DatePic.Visibility = Visibility.Hidden
                tData.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Public Property MyDateOA As Double
        Get
            ' Returns 0 when the picker text does not parse as a date; otherwise it returns
            ' SelectedDate in OA days, so 1 January 1900 gives 2.
            Dim buf As Date = Nothing
            If Date.TryParse(DatePic.Text, buf) Then
                buf = DatePic.SelectedDate.Value
                Return buf.ToOADate
            Else
                Return 0
            End If
        End Get
        Set(value As Double)
            ' Zero clears the picker and shows a fixed "not specified" message in the text block.
            If value = 0 Then
                DatePic.Text = ""
                tData.Text = "Не указано"
            Else
                ' Assigning Text makes the picker parse it, and the text block then copies the
                ' picker's own formatted text.
                DatePic.Text = Date.FromOADate(value).ToString()
                tData.Text = DatePic.Text
            End If
        End Set
    End Property
    Public Property FontSize As Double
        Get
            Return tData.FontSize
        End Get
        Set(value As Double)
            tData.FontSize = value
            DatePic.FontSize = value
        End Set
    End Property
    Public Property FontFamily As FontFamily
        Get
            Return tData.FontFamily
        End Get
        Set(value As FontFamily)
            tData.FontFamily = value
            DatePic.FontFamily = value
        End Set
    End Property
    Public Property ForegroundData As Brush
        Get
            Return tData.Foreground
        End Get
        Set(value As Brush)
            tData.Foreground = value
        End Set
    End Property
End Class
