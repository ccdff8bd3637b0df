Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

''' <summary>
''' Shows text as a clickable link and switches to EditBox in edit mode; EditBox.Tag holds the
''' placeholder text, which Text reports as "".
''' </summary>
Public Class El_EditStrLink
    Inherits UserControl
    Public statEdit As Boolean = False
    Public staterr As Boolean = False
    ''' <summary>
    ''' True while the length warning is visible, so the warning is set up only once and not on
    ''' every keystroke.
    ''' </summary>
    Public staterrShow As Boolean = False
    Private ColorOnLink As Brush = Brushes.Orange
    ''' <summary>
    ''' The brush used after the mouse leaves; it is set only through ColorDataText.
    ''' </summary>
    Private ColorOnLinkLeave As Brush
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The warning appears when the text reaches MaxLength and goes away once it is shorter again;
    ''' MaxLength 0 means no limit, so no warning. With MaxLength 50, typing the 50th character
    ''' shows it and deleting one hides it.
    ''' </summary>
    Private Sub EditBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles EditBox.TextChanged
        If staterrShow Then
            If EditBox.Text.Length < EditBox.MaxLength Then
                staterrShow = False
                tError.Text = ""
                tError.Visibility = Visibility.Hidden
            End If
        End If
        If EditBox.MaxLength > 0 AndAlso EditBox.Text.Length = EditBox.MaxLength Then
            If Not staterrShow Then
                staterrShow = True
                tError.Text = "Максимальный размер текста в поле - " & EditBox.MaxLength & " символов."
                tError.Visibility = Visibility.Visible
            End If
        End If
    End Sub
    Public Property Editor() As Boolean
        Set(value As Boolean)
            statEdit = value
            If value Then
                ' If the shown text is empty, the box starts with the placeholder.
                If String.IsNullOrEmpty(tData.Text) Then
                    EditBox.Text = EditBox.Tag.ToString
                Else
                    EditBox.Text = tData.Text
                End If
                EditBox.Visibility = Visibility.Visible
                tData.Visibility = Visibility.Hidden
            Else
                EditBox.Visibility = Visibility.Hidden
                tData.Visibility = Visibility.Visible
            End If
        End Set
        Get
            Return statEdit
        End Get
    End Property
    ''' <summary>
    ''' Leaves edit mode without going through Editor; an empty box stores the placeholder in tData,
    ''' which Text then reports as "".
    ''' </summary>
    Public Sub SaveEdit()
        statEdit = False
        If String.IsNullOrEmpty(EditBox.Text) Then
            tData.Text = EditBox.Tag.ToString
        Else
            tData.Text = EditBox.Text
        End If
        EditBox.Visibility = Visibility.Hidden
        tData.Visibility = Visibility.Visible
    End Sub
    Private Sub EditBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles EditBox.GotFocus
        ' The placeholder is cleared when the box gets focus so the user types into an empty
        ' field, and LostFocus puts it back if the box is left empty.
        If EditBox.Text = DefaultText Then EditBox.Text = ""
    End Sub
    Private Sub EditBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles EditBox.LostFocus
        If String.IsNullOrEmpty(EditBox.Text) Then EditBox.Text = DefaultText
    End Sub
    Private Sub tData_MouseEnter(sender As Object, e As MouseEventArgs) Handles tData.MouseEnter
        tData.Foreground = ColorOnLink
    End Sub

    Private Sub tData_MouseLeave(sender As Object, e As MouseEventArgs) Handles tData.MouseLeave
        tData.Foreground = ColorOnLinkLeave
    End Sub
    ''' <summary>
    ''' The $FTPSERVER$ token is replaced with the srv_ftp parameter and the result is opened by the
    ''' shell; a failure is shown and logged as error 19 and is not passed on.
    ''' </summary>
    Private Sub tData_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles tData.MouseLeftButtonDown
        Try
            System.Diagnostics.Process.Start(tData.Text.Replace("$FTPSERVER$", Parameters("srv_ftp").StrValue))
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 19: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
            Console.WriteConsole("Ошибка 19: " & ex.Message, 1, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Works on EditBox while editing and on tData otherwise; a value equal to the placeholder
    ''' reads back as "".
    ''' </summary>
    Public Property Text As String
        Set(value As String)
            If statEdit Then
                EditBox.Text = value
            Else
                tData.Text = value
            End If
        End Set
        Get
            If statEdit Then
                If EditBox.Text = EditBox.Tag.ToString Then Return ""
                Return EditBox.Text
            Else
                If tData.Text = EditBox.Tag.ToString Then Return ""
                Return tData.Text
            End If
        End Get
    End Property
    ''' <summary>
    ''' Set this before using Editor, Text or the DefaultText getter, because they all call
    ''' EditBox.Tag.ToString.
    ''' </summary>
    Public Property DefaultText As String
        Set(value As String)
            EditBox.Tag = value
            tData.Text = value
        End Set
        Get
            Return EditBox.Tag.ToString
        End Get
    End Property
    Public Property SizeScale As Double
        Get
            Return tData.FontSize
        End Get
        Set(value As Double)
            tData.FontSize = ModFS.getVSize(value)
            EditBox.FontSize = ModFS.getVSize(value)
            tError.FontSize = ModFS.getVSize(value)
        End Set
    End Property
    Public Property FontFamilyAll As FontFamily
        Get
            Return tData.FontFamily
        End Get
        Set(value As FontFamily)
            tData.FontFamily = value
            EditBox.FontFamily = value
            tError.FontFamily = value
        End Set
    End Property
    ''' <summary>
    ''' Passed straight to EditBox; 0 means no length limit and also turns off the warning.
    ''' </summary>
    Public Property MaxLenght As Integer
        Get
            Return EditBox.MaxLength
        End Get
        Set(value As Integer)
            EditBox.MaxLength = value
        End Set
    End Property
    ''' <summary>
    ''' Also kept as the brush to return to when the hover ends.
    ''' </summary>
    Public Property ColorDataText As Brush
        Get
            Return tData.Foreground
        End Get
        Set(value As Brush)
            tData.Foreground = value
            ColorOnLinkLeave = value
        End Set
    End Property
    Public Property ColorOnEnter As Brush
        Get
            Return ColorOnLink
        End Get
        Set(value As Brush)
            ColorOnLink = value
        End Set
    End Property
    Public Property AcceptsReturn As Boolean
        Get
            Return EditBox.AcceptsReturn
        End Get
        Set(value As Boolean)
            EditBox.AcceptsReturn = value
        End Set
    End Property
End Class
