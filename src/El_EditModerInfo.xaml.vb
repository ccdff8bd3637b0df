' Displays moderator-facing text in tData and, in edit mode, lets a click on it open an InfoEditWi
' dialog to change it. DefaultText holds the committed text and tData holds the working copy. Init
' sets both; dialog results in edit mode change only tData; SaveChanges copies tData into
' DefaultText; switching Editor off restores tData from DefaultText and drops unsaved edits. Two
' placeholder sentences stand for "no text", and Text reads either one as an empty string.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class El_EditModerInfo
    ''' <summary>
    ''' While True, clicks open the dialog and Text reads and writes tData instead of DefaultText.
    ''' </summary>
    Public statEdit As Boolean = False
    Public DefaultText As String
    ''' <summary>
    ''' Filled only through DefaultColor; Editor = False puts tData's foreground back to it.
    ''' </summary>
    Private myColorDefault As Brush
    Private myVarShow As Boolean
    Sub New()
        InitializeComponent()
        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
        tData.FontSize = ModFS.getVSize(tData.FontSize)
    End Sub
    ''' <summary>
    ''' Empty input shows a placeholder. VarShow = True gives the no-information sentence, and False
    ''' gives the prompt asking for moderator info; myVarShow keeps that choice for later dialog
    ''' results.
    ''' </summary>
    Public Sub Init(Optional DescrString As String = "", Optional VarShow As Boolean = False)
        myVarShow = VarShow
        If String.IsNullOrEmpty(DescrString) Then
            If myVarShow Then
                tData.Text = "Нет информации."
                DefaultText = "Нет информации."
            Else
                tData.Text = "Укажите информацию для модераторов, если это необходимо."
                DefaultText = "Укажите информацию для модераторов, если это необходимо."
            End If
        Else
            tData.Text = DescrString
            DefaultText = DescrString
        End If
    End Sub
    Private Sub tDataClick(sender As Object, e As MouseButtonEventArgs) Handles tData.MouseLeftButtonDown
        If Not statEdit Then Exit Sub
        Dim mInfoEdit = New InfoEditWi With {.Owner = My.Application.MainWindow}
        ' Text turns a placeholder into "", so the dialog opens empty rather than with the prompt.
        mInfoEdit.Init(Text)
        mInfoEdit.ShowDialog()
        ' statEdit is True here, so the Text setter changes only tData, and DefaultText keeps the
        ' old value until SaveChanges.
        If String.IsNullOrEmpty(mInfoEdit.returnInfo) Then
            If myVarShow Then
                Text = "Нет информации."
            Else
                Text = "Укажите информацию для модераторов, если это необходимо."
            End If
        Else
            Text = mInfoEdit.returnInfo
        End If
    End Sub
    Public Property Editor As Boolean
        Get
            Return statEdit
        End Get
        Set(ByVal value As Boolean)
            statEdit = value
            If value = True Then
                tData.Cursor = Cursors.Hand
            Else
                tData.Text = DefaultText
                tData.Foreground = myColorDefault
                tData.Cursor = Cursors.Arrow
            End If
        End Set
    End Property
    Public Sub SaveChanges()
        DefaultText = tData.Text
        ' Switching Editor off first would copy the old DefaultText over tData and lose the edit.
        Editor = False
    End Sub
    Public Property Text As String
        Get
            ' Either placeholder maps to "" in both modes, so after Init("") Text returns "".
            If statEdit Then
                If tData.Text = "Укажите информацию для модераторов, если это необходимо." Or tData.Text = "Нет информации." Then
                    Return ""
                Else
                    Return tData.Text
                End If
            Else
                If DefaultText = "Укажите информацию для модераторов, если это необходимо." Or DefaultText = "Нет информации." Then
                    Return ""
                Else
                    Return DefaultText
                End If
            End If
        End Get
        Set(ByVal value As String)
            If statEdit Then
                tData.Text = value
            Else
                DefaultText = value
                tData.Text = value
            End If
        End Set
    End Property
    Public Property DefaultColor As Brush
        Get
            Return tData.Foreground
        End Get
        Set(ByVal value As Brush)
            myColorDefault = value
            tData.Foreground = value
        End Set
    End Property
    Public Property SizeScale As Double
        Get
            Return tb1.FontSize
        End Get
        Set(ByVal value As Double)
            ' The body text is two points smaller before scaling: 16 gives getVSize(16) for tb1
            ' and getVSize(14) for tData. The getter returns tb1's scaled size, not the value that
            ' was passed in.
            tb1.FontSize = ModFS.getVSize(value)
            tData.FontSize = ModFS.getVSize(value - 2)
        End Set
    End Property
End Class
