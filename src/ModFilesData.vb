' Opens the WPF open-file dialog filtered to image types and applies one size rule: files larger
' than 5 MB or smaller than 10 bytes are rejected. The single-file helper returns a path, or ""
' when cancelled or rejected. The multi-file helper returns a queue of paths. A failure to show
' the dialog is logged and shown, and ends with an empty result.
Imports Microsoft.Win32
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Runtime.InteropServices

Module ModFilesData
    Public Function MFD_SelectLogoDialog() As String
        Try
            Dim ofile As New Microsoft.Win32.OpenFileDialog() With {.Filter = "Изображения (до 5 МБ.)|*.gif;*.png;*.jpg;*.jpeg;*.webp"}
            Select Case ofile.ShowDialog
                Case True
                    ' 5 * 1024 * 1024 is 5,242,880 bytes. A rejected file shows a message and
                    ' returns "", the same result as cancelling the dialog.
                    If FileIO.FileSystem.GetFileInfo(ofile.FileName).Length > 5 * 1024 * 1024 OrElse FileIO.FileSystem.GetFileInfo(ofile.FileName).Length < 10 Then GlobalMessageEl.ShowMessage("Размер изображения не должер превышать 5 Мб. Выберите другое изображение и попробуйте еще раз.", "Ошибка FS Visio") : Return "" Else Return ofile.FileName
            End Select
            Return ""
        Catch ex As Exception
            Console.WriteConsole("Ошибка 36: Не удалось отобразить диалог выбора файлов, попробуйте еще раз. Причина - " & ex.Message, 1)
            GlobalMessageEl.ShowMessage("Ошибка 36: Не удалось отобразить диалог выбора файлов, попробуйте еще раз.", "Ошибка FS Visio")
            Return ""
        End Try
    End Function

    Public Function MFD_SelectImagesDialog(Optional Limit As Byte = 0) As Queue(Of String)
        Dim Filenq As New Queue(Of String)
        Try
            Dim ofile As New Microsoft.Win32.OpenFileDialog() With {.Filter = "Изображения (до 5 МБ.)|*.gif;*.png;*.jpg;*.jpeg;*.webp", .Multiselect = True}
            Select Case ofile.ShowDialog
                Case True
                    Dim counter As Integer = 0
                    For Each item In ofile.FileNames
                        ' A rejected file is queued as "" rather than skipped. The queue therefore
                        ' keeps one entry per selected file, in dialog order, and callers must
                        ' skip empty entries.
                        If FileIO.FileSystem.GetFileInfo(item).Length > 5 * 1024 * 1024 OrElse FileIO.FileSystem.GetFileInfo(item).Length < 10 Then Filenq.Enqueue("") Else Filenq.Enqueue(item)
                        counter += 1
                        ' Limit 0 means no cap. Otherwise rejected files count too, so with Limit
                        ' 3 and five files chosen, only the first three entries are queued.
                        If Limit <> 0 AndAlso counter >= Limit Then Exit For
                    Next
            End Select
            Return Filenq
        Catch ex As Exception
            Console.WriteConsole("Ошибка 37: Не удалось отобразить диалог выбора файлов, попробуйте еще раз. Причина - " & ex.Message, 1)
            GlobalMessageEl.ShowMessage("Ошибка 37: Не удалось отобразить диалог выбора файлов, попробуйте еще раз.", "Ошибка FS Visio")
            Return Filenq
        End Try
    End Function

End Module
