' A WPF dialog for editing a size in bytes: the user types a number and picks one of four units,
' each unit one step of 1024 above the one before. The disabled unit button marks the current
' unit. Every text change re-parses the box into the byte total NowSetSize and shows it formatted
' in mySizeDescr. Init and file drops fill the box from thread-pool work, passing UI updates
' through the Dispatcher. Enter or ExitSelect rounds NowSetSize and closes the window, while
' Escape puts back the value Init loaded.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class SizeEditWi
    ''' <summary>
    ''' Byte value loaded by Init, so Escape can restore it; it stays 0 if Init never ran.
    ''' </summary>
    Private InitSize As Double = 0
    ''' <summary>
    ''' Unit index: 1 bytes, 2 KB, 3 MB, 4 the remaining button. The index minus one is the number
    ''' of ×1024 steps applied to the typed number.
    ''' </summary>
    Private SelectedFact As Byte = 3
    ''' <summary>
    ''' Public result in bytes, recomputed on each text change.
    ''' </summary>
    Public NowSetSize As Double = 0

    Public Sub New()
        InitializeComponent()
        AddHandler mySize.TextChanged, AddressOf mySize_TextChanged
    End Sub

#Region "Окно события"
    Private Sub SizeEditWi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        mySize.Focus()
        mySize.SelectAll()
    End Sub

    Private Sub ExitSelect_Click(sender As Object, e As RoutedEventArgs) Handles ExitSelect.Click
        ' Fractional input can give fractional bytes. For example, 0,001 KB is 1.024 bytes, which
        ' rounds to 1.
        NowSetSize = Math.Round(NowSetSize)
        Me.Close()
    End Sub

    Public Sub Init(nowSize As String)
        ' Runs off the UI thread, so every control access goes through Dispatcher.Invoke.
        System.Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    Dim TempSize As Double = ModFS.getByteFromString(nowSize)
                    NowSetSize = TempSize
                    InitSize = TempSize
                    If Not NowSetSize = 0 Then
                        ' Sizes of 1 MB and up stay in the current unit and are shown divided by
                        ' 1048576, but the unit buttons are not changed. For example, 3145728
                        ' bytes is shown as 3.
                        If TempSize >= 1048576 Then
                            TempSize = TempSize / 1048576
                        ElseIf TempSize < 1024 Then
                            Me.Dispatcher.Invoke(Sub()
                                                     SelectedFact = 1
                                                     Fact1.IsEnabled = False
                                                     Fact2.IsEnabled = True
                                                     Fact3.IsEnabled = True
                                                     Fact4.IsEnabled = True
                                                 End Sub)
                        ElseIf TempSize < 1048576 Then
                            Me.Dispatcher.Invoke(Sub()
                                                     SelectedFact = 2
                                                     Fact1.IsEnabled = True
                                                     Fact2.IsEnabled = False
                                                     Fact3.IsEnabled = True
                                                     Fact4.IsEnabled = True
                                                 End Sub)
                            ' For example, 2048 bytes is shown as 2 in KB.
                            TempSize = TempSize / 1024 'Записываем в Кб
                        End If

                        Me.Dispatcher.Invoke(
                        Sub()
                            ' Setting the text fires mySize_TextChanged, which recomputes
                            ' NowSetSize from this text and SelectedFact.
                            mySize.Text = TempSize.ToString
                        End Sub)
                    End If
                Catch ex As Exception
                    ' The failure is logged and also shown to the user as a message.
                    ModFS.Console.WriteConsole("Ошибка 99: Не удалось установить размер в окне редактора. Причина - " & ex.Message, 1, 0)
                    Me.Dispatcher.Invoke(
                    Sub()
                        ModFS.GlobalMessageEl.ShowMessage("Ошибка 99: Не удалось установить размер в окне редактора.", "Ошибка FS Visio", 1, 0, "", 0)
                    End Sub)
                End Try
            End Sub)
    End Sub

    Private Sub mySize_KeyDown(sender As Object, e As KeyEventArgs) Handles mySize.KeyDown
        ' Q, W, E and R select units 4, 3, 2 and 1. Handled keeps the letter from being typed into
        ' the box.
        If e.Key = Key.Q Then
            Facts_Click(Fact4, Nothing)
            e.Handled = True
        ElseIf e.Key = Key.W Then
            Facts_Click(Fact3, Nothing)
            e.Handled = True
        ElseIf e.Key = Key.E Then
            Facts_Click(Fact2, Nothing)
            e.Handled = True
        ElseIf e.Key = Key.R Then
            Facts_Click(Fact1, Nothing)
            e.Handled = True
        End If
    End Sub

    Private Sub mySize_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim TempSize = mySize.Text
        If Not String.IsNullOrEmpty(TempSize) Then
            ' "." and "/" are accepted as the decimal separator and turned into the comma the rest
            ' of this method expects.
            If TempSize.Contains(".") Then
                TempSize = TempSize.Replace(".", ",")
            End If
            If TempSize.Contains("/") Then
                TempSize = TempSize.Replace("/", ",")
            End If

            'Далее обработка
            If TempSize.Contains(",") And SelectedFact = 1 Then
                ' Bytes cannot be fractional, so the comma is dropped, and "12,5" becomes "125".
                ' Setting the text re-enters this handler.
                mySize.Text = TempSize.Replace(",", "")
                Exit Sub
            End If
            ' A trailing comma cannot be parsed yet. "1," becomes "1,0" with the caret placed
            ' before the 0 so typing can continue.
            If TempSize(TempSize.Length - 1) = "," And IsNumeric(Split(TempSize, ",", 2)(0)) Then
                TempSize += "0"
                mySize.Text = TempSize
                mySize.CaretIndex = TempSize.Length - 1
                Exit Sub
            End If

            ' Invalid or negative input clears the box and resets the size to 0. The re-entry with
            ' empty text then does nothing.
            If Not IsNumeric(TempSize) OrElse CDbl(TempSize) < 0 Then
                mySize.Text = ""
                NowSetSize = 0
                mySizeDescr.Text = ModFS.getStringFromByte(0, 1, 2, 2, 3, 4)
            Else
                NowSetSize = CDbl(TempSize)
                'Расчитываем максимальный размер по указанной единице измерения и проверяем
                For i = 1 To SelectedFact - 1
                    NowSetSize *= 1024
                    ' Totals above this limit are rejected: the box is cleared and the size is
                    ' reset to 0.
                    If NowSetSize > 999999999999999 Then
                        mySize.Text = ""
                        mySizeDescr.Text = ModFS.getStringFromByte(0, 1, 2, 2, 3, 4)
                        NowSetSize = 0
                        Exit For
                    End If
                Next
                mySizeDescr.Text = ModFS.getStringFromByte(NowSetSize, 1, 2, 2, 3, 4)
            End If
        End If
    End Sub

    Private Sub mySize_GotFocus(sender As Object, e As RoutedEventArgs) Handles mySize.GotFocus
        ' An empty box shows "0" while unfocused, and that "0" is removed on focus.
        If mySize.Text = "0" Then mySize.Text = ""
    End Sub

    Private Sub mySize_LostFocus(sender As Object, e As RoutedEventArgs) Handles mySize.LostFocus
        If String.IsNullOrEmpty(mySize.Text) Then mySize.Text = "0"
    End Sub

    Private Sub mySizeDrop_Drop(sender As Object, e As DragEventArgs) Handles mySizeDrop.Drop
        Dim filePaths() As String = e.Data.GetData(DataFormats.FileDrop)
        If filePaths Is Nothing Then Exit Sub
        ' SelectedFact is read here off the UI thread.
        System.Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Dim TotalSize As Double = 0
                ' Switches to bytes first so the summed byte count placed in the box is not scaled
                ' again by a larger unit.
                If Not SelectedFact = 1 Then
                    Me.Dispatcher.Invoke(
                    Sub()
                        'Байт
                        SelectedFact = 1
                        Fact1.IsEnabled = False
                        Fact2.IsEnabled = True
                        Fact3.IsEnabled = True
                        Fact4.IsEnabled = True
                    End Sub)
                End If
                Try
                    For Each Path In filePaths
                        ' Any exception while summing abandons the whole drop, leaving the box
                        ' unchanged.
                        TotalSize += getSizeOfPaths(Path)
                    Next
                Catch ex As Exception
                    ModFS.Console.WriteConsole("Не удалось подсчитать размер перетащенных объектов. Причина - " & ex.Message, 1, 0)
                    Exit Sub
                End Try
                Me.Dispatcher.Invoke(
                Sub()
                    ' Int drops any fraction, and the text change recomputes NowSetSize.
                    mySize.Text = Int(TotalSize)
                End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' Returns the recursive total length of every file under a directory, or the length of a
    ''' single file. A path that is neither gives 0.
    ''' </summary>
    Private Function getSizeOfPaths(PathStr As String) As Double
        Dim TempInt As Double = 0
        If FileIO.FileSystem.DirectoryExists(PathStr) Then
            For Each DirPath In FileIO.FileSystem.GetDirectories(PathStr).ToArray
                TempInt += getSizeOfPaths(DirPath)
            Next
            For Each FilePath In FileIO.FileSystem.GetFiles(PathStr).ToArray
                TempInt += FileIO.FileSystem.GetFileInfo(FilePath).Length
            Next
        End If
        If FileIO.FileSystem.FileExists(PathStr) Then
            TempInt += FileIO.FileSystem.GetFileInfo(PathStr).Length
        End If
        Return TempInt
    End Function

    Private Sub Facts_Click(sender As Object, e As RoutedEventArgs) Handles Fact1.Click, Fact2.Click, Fact3.Click, Fact4.Click
        ' The unit is chosen by the button's Content text, and any text other than the three
        ' listed becomes unit 4. The clicked button is disabled and the others are enabled.
        Dim SelectedButton As Button = CType(sender, Button)
        SelectedButton.IsEnabled = False
        Select Case SelectedButton.Content.ToString
            Case "Байт"
                SelectedFact = 1
                Fact2.IsEnabled = True
                Fact3.IsEnabled = True
                Fact4.IsEnabled = True
            Case "Килобайт"
                SelectedFact = 2
                Fact1.IsEnabled = True
                Fact3.IsEnabled = True
                Fact4.IsEnabled = True
            Case "Мегабайт"
                SelectedFact = 3
                Fact2.IsEnabled = True
                Fact1.IsEnabled = True
                Fact4.IsEnabled = True
            Case Else
                SelectedFact = 4
                Fact2.IsEnabled = True
                Fact3.IsEnabled = True
                Fact1.IsEnabled = True
        End Select
        ' The same typed number is re-read in the new unit. For example, "2" moving from KB to MB
        ' changes NowSetSize from 2048 to 2097152.
        mySize_TextChanged(Nothing, Nothing)
    End Sub

    Private Sub SizeEditWi_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter Then
            ' Enter commits the rounded value, and Escape discards edits by restoring InitSize.
            NowSetSize = Math.Round(NowSetSize)
            Me.Close()
        ElseIf e.Key = Key.Escape Then
            NowSetSize = InitSize
            Me.Close()
        End If
    End Sub
#End Region

End Class
