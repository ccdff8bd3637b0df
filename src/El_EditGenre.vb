' A click-to-edit genre label: a TextBlock that, when Editor is on, opens the GenreEditWi dialog
' on a left click and shows the genres it returns. Text is what is shown now, and DefaultText is
' the last committed value. Leaving edit mode without SaveChanges puts DefaultText back. The
' phrase "Кликните для выбора" stands for no selection, and TextData turns it into an empty
' string.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input

Public Class El_EditGenre
    Inherits TextBlock

    Public statEdit As Boolean = False
    Dim Razdel As Byte
    Dim Podrazdel As Byte
    Dim myColorDefault As Brush
    Public DefaultText As String
    Public Property SingleSelect As Boolean

    Public Sub New()
        AddHandler MouseLeftButtonDown, AddressOf tDataClick
        statEdit = False
    End Sub

    ''' <summary>
    ''' Razdel and Podrazdel are only stored here to be passed on to the dialog; an empty or null
    ''' GenreString shows the placeholder and also commits it as DefaultText.
    ''' </summary>
    Public Sub Init(GenreString As String, LoadRazdel As Byte, LoadPodrazdel As Byte)
        Razdel = LoadRazdel
        Podrazdel = LoadPodrazdel
        If String.IsNullOrEmpty(GenreString) Then
            Text = "Кликните для выбора"
            DefaultText = "Кликните для выбора"
        Else
            Text = GenreString
            DefaultText = GenreString
        End If
    End Sub

    Private Sub tDataClick(sender As Object, e As MouseButtonEventArgs)
        If Editor Then
            ' Picking needs a server connection, so while disconnected a message is shown and the
            ' label stays as it is.
            If UserClient.ConnectStatus = False Then
                Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Невозможно выбрать нужные данные без подключения к серверу. " & vbCrLf & "Попробуйте подключиться повторно, нажав ""U"" в верхнем правом углу.", "Информация FS Visio", 0, 0, "", 0))
                Return
            Else
                Dim GenreWind_ As New GenreEditWi With {
                    .Owner = My.Application.MainWindow
                }
                GenreWind_.Init(TextData, Razdel, Podrazdel, SingleSelect)
                GenreWind_.ShowDialog()
                ' In edit mode the TextData setter changes only Text, so the pick stays
                ' uncommitted until SaveChanges; an empty result shows the placeholder again.
                If String.IsNullOrEmpty(GenreWind_.returnGenres) Then
                    TextData = "Кликните для выбора"
                Else
                    TextData = GenreWind_.returnGenres
                End If
            End If
        End If
    End Sub

    Public Property Editor() As Boolean
        Get
            Return statEdit
        End Get
        Set(value As Boolean)
            statEdit = value
            If value = True Then
                Foreground = Brushes.LimeGreen
                Cursor = Cursors.Hand
            Else
                Foreground = myColorDefault
                Cursor = Cursors.Arrow
                Text = DefaultText
            End If
        End Set
    End Property
    Public Sub SaveChanges()
        DefaultText = Text
        Editor = False
    End Sub
    Public Property TextData As String
        Get
            ' The placeholder reads as an empty string, so a label with no genre gives ""; edit
            ' mode reads the shown text, otherwise the committed DefaultText.
            If statEdit Then
                If Text = "Кликните для выбора" Then Return ""
                Return Text
            Else
                If DefaultText = "Кликните для выбора" Then Return ""
                Return DefaultText
            End If
        End Get
        Set(value As String)
            If statEdit Then
                Text = value
            Else
                Text = value
                DefaultText = value
            End If
        End Set
    End Property
    Public Property DefaultColor() As Brush
        Get
            Return Foreground
        End Get
        Set(value As Brush)
            ' Remembered so that turning Editor off can restore this brush in place of the green
            ' edit colour.
            myColorDefault = value
            Foreground = value
        End Set
    End Property
End Class
