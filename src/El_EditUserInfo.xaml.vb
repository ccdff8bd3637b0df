' Shows information meant for a user in tData, keeping the committed text in DefaultText and the
' working copy in tData like the moderator field. In edit mode a click opens InfoEditWi only when
' Init received ModerShow = True; otherwise it shows a notice through ModFS.GlobalMessageEl that
' the text comes from moderators. SaveChanges commits and Editor = False reverts. Two placeholder
' sentences read as "" through Text.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class El_EditUserInfo
    Public statEdit As Boolean = False
    Public DefaultText As String
    Private myColorDefault As Brush
    ''' <summary>
    ''' Set by Init; decides whether a click edits the text or only shows the notice.
    ''' </summary>
    Private isModerShow As Boolean

    Sub New()
        InitializeComponent()
        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
        tData.FontSize = ModFS.getVSize(tData.FontSize)
    End Sub
    Public Sub Init(Optional DescrString As String = "", Optional ModerShow As Boolean = False)
        isModerShow = ModerShow
        ' Empty input always gets the no-information sentence here, whatever ModerShow is; the
        ' prompt sentence appears only after an empty dialog result.
        If String.IsNullOrEmpty(DescrString) Then
            tData.Text = "Нет информации."
            DefaultText = "Нет информации."
        Else
            tData.Text = DescrString
            DefaultText = DescrString
        End If
    End Sub
    Private Sub tDataClick(sender As Object, e As MouseButtonEventArgs) Handles tData.MouseLeftButtonDown
        If Not statEdit Then Exit Sub
        If Not isModerShow Then
            ' The notice appears and no dialog opens, even in edit mode.
            ModFS.GlobalMessageEl.ShowMessage("Это информация от модераторов / администратора системы FS.", "Информация для пользователей", 3, 0, "", 0)
            Exit Sub
        End If
        Dim mInfoEdit = New InfoEditWi With {.Owner = My.Application.MainWindow}
        mInfoEdit.Init(Text)
        mInfoEdit.ShowDialog()
        ' For a moderator an empty result becomes the prompt sentence, which Text still reads as
        ' "". Because statEdit is True, only tData changes until SaveChanges.
        If String.IsNullOrEmpty(mInfoEdit.returnInfo) Then
            If isModerShow Then
                Text = "Укажите информацию для пользователя, если это необходимо."
            Else
                Text = "Нет информации."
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
                ' Leaving edit mode restores the committed text and colour, so edits not passed
                ' through SaveChanges are lost.
                tData.Text = DefaultText
                tData.Foreground = myColorDefault
                tData.Cursor = Cursors.Arrow
            End If
        End Set
    End Property
    ''' <summary>
    ''' The order matters: DefaultText must be updated before Editor = False, because that setter
    ''' copies DefaultText into tData.
    ''' </summary>
    Public Sub SaveChanges()
        DefaultText = tData.Text
        Editor = False
    End Sub
    Public Property Text As String
        Get
            ' Either placeholder maps to "" in both modes; a user text identical to a placeholder
            ' also reads as "".
            If statEdit Then
                If tData.Text = "Укажите информацию для пользователя, если это необходимо." Or tData.Text = "Нет информации." Then
                    Return ""
                Else
                    Return tData.Text
                End If
            Else
                If DefaultText = "Укажите информацию для пользователя, если это необходимо." Or DefaultText = "Нет информации." Then
                    Return ""
                Else
                    Return DefaultText
                End If
            End If
        End Get
        Set(ByVal value As String)
            ' Outside edit mode a new value is committed at once to DefaultText as well as the
            ' display.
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
            ' tb1 uses value and tData uses value - 2 before scaling; 14 gives getVSize(14) and
            ' getVSize(12).
            tb1.FontSize = ModFS.getVSize(value)
            tData.FontSize = ModFS.getVSize(value - 2)
        End Set
    End Property
End Class
