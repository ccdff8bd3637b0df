' Client-side helpers for loading image files into frozen bitmaps, mapping a group name to a
' privilege level and parsing the server's delimited key=value text into dictionaries. The file
' also holds three server queries: checking a material name, checking a material data value and
' setting a rating. The parsers nest: getBlockFromMessages cuts text into blocks on ChrW(2) and
' hands each block to getDataFromMessages with its own separator. Each lock object serializes one
' function, so concurrent calls to that function run one at a time. The queries share one pattern:
' fill DataQuery, call SendQuery with a command name, then read InDataHash or ErrData.
Imports System.Collections.Concurrent
Imports System.Windows.Media.Imaging

Module ModUserClient
    Dim SynclockObj As New Object
    Dim BlockDataFromMessages As New Object
    Dim BlockBFromMessages As New Object

    Public Function MGetBitmap(PathTo As String, Optional Resize As Integer = 0) As BitmapImage
        ' OnLoad makes EndInit read the whole image while the stream is open, so the Using block
        ' can close the file afterwards. Freeze then makes the bitmap read-only and usable from
        ' threads other than the one that created it.
        SyncLock SynclockObj
            Dim b As New BitmapImage
            Using F = New IO.FileStream(PathTo, IO.FileMode.[Open], IO.FileAccess.Read, IO.FileShare.Read)
                b.BeginInit()
                b.CacheOption = BitmapCacheOption.OnLoad
                b.StreamSource = F
                If Resize <> 0 Then b.DecodePixelWidth = Resize ' ограничение использования оперативной памяти 640 - 100 кб. 3000 - 3,5 мб.
                b.EndInit()
            End Using
            b.Freeze()
            Return b
        End SyncLock
    End Function

    ''' <summary>
    ''' Matching is by lower-cased prefix of the name. "Модератор" gives 30, names starting "польз"
    ''' give 10 and "админ" gives 50. Anything else, including an empty string, gives 0.
    ''' </summary>
    Public Function getPrivilegies(Rang As String) As Byte
        If Rang.ToLower.StartsWith("польз") Then
            Return 10
        ElseIf Rang.ToLower.StartsWith("модер") Then
            Return 30
        ElseIf Rang.ToLower.StartsWith("админ") Then
            Return 50
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Applies the same mapping as the overload above to UserClient.myGroup, so the two lists of
    ''' prefixes and levels must be changed together.
    ''' </summary>
    Public Function getPrivilegies() As Byte
        If UserClient.myGroup.ToLower.StartsWith("польз") Then
            Return 10
        ElseIf UserClient.myGroup.ToLower.StartsWith("модер") Then
            Return 30
        ElseIf UserClient.myGroup.ToLower.StartsWith("админ") Then
            Return 50
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Преобразование строки в пары ключ-значение [USERNAME][SOLDIER]
    ''' </summary>
    Public Function getDataFromMessages(Data As String, Optional Separ As Char = ChrW(1)) As ConcurrentDictionary(Of String, String)
        ' Each non-empty segment is split at its first "=" only, so a value may itself contain
        ' "=", and the first occurrence of a key wins. For example, segments a=1, b=x=y and a=2
        ' give a→1 and b→x=y. A segment with no "=" throws when its value part is read, and the
        ' catch then returns an empty dictionary for the whole input.
        Try
            SyncLock BlockDataFromMessages
                Dim tempDict As New ConcurrentDictionary(Of String, String)
                For Each item In Split(Data, Separ)
                    If Not String.IsNullOrEmpty(item) Then
                        If Not tempDict.ContainsKey(Split(item, "=", 2)(0)) Then tempDict.TryAdd(Split(item, "=", 2)(0), Split(item, "=", 2)(1))
                    End If
                Next
                Return tempDict
            End SyncLock
        Catch ex As Exception
            Return New ConcurrentDictionary(Of String, String)
        End Try

    End Function

    ''' <summary>
    ''' Преобразование строк в блоки пары ключ-значение [[USERNAME][SOLDIER][USERRANG][ChrW(2)][bob][Солдат][Рядовой]]
    ''' </summary>
    Public Function getBlockFromMessages(Data As String, Optional Separ As Char = ChrW(3)) As HashSet(Of ConcurrentDictionary(Of String, String))
        ' Blocks are separated by ChrW(2), and pairs inside a block by Separ. Here Separ defaults
        ' to ChrW(3), not the ChrW(1) default of getDataFromMessages. The HashSet compares
        ' dictionaries by reference, so equal blocks are all kept. A block that fails to parse
        ' adds an empty dictionary.
        Try
            SyncLock BlockBFromMessages
                Dim tempHash As New HashSet(Of ConcurrentDictionary(Of String, String))
                For Each item In Split(Data, ChrW(2))
                    If Not String.IsNullOrEmpty(item) Then tempHash.Add(getDataFromMessages(item, Separ))
                Next
                Return tempHash
            End SyncLock
        Catch ex As Exception
            Return New HashSet(Of ConcurrentDictionary(Of String, String))
        End Try
    End Function

    Public Function getStatusExistOfMaterial(Dispatcher As Windows.Threading.Dispatcher, Razdel As Byte, Podrazdel As Byte, Name As String, Optional OrigName As String = "") As Byte
        Try
            Dim checkQuery As LoadUpdTCP = Nothing
            ' The query object is constructed on the dispatcher's thread, then filled and sent on
            ' the calling thread.
            Dispatcher.Invoke(Sub()
                                  checkQuery = New LoadUpdTCP
                              End Sub)
            checkQuery.DataQuery.TryAdd("Раздел", Razdel.ToString)
            checkQuery.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
            checkQuery.DataQuery.TryAdd("N", Name)
            ' The "ON" field is sent only when an original name is given.
            If not String.IsNullOrEmpty( OrigName ) Then checkQuery.DataQuery.TryAdd("ON", OrigName)
            ' The result is 1 when the reply has a "YES" key and 0 when it does not. It is 2 when
            ' the query is refused or anything throws, and only the exception path also shows a
            ' message.
            If checkQuery.SendQuery("CheckNameOfMaterial") Then
                If checkQuery.InDataHash.ContainsKey("YES") Then Return 1
                Return 0
            Else
                Console.WriteConsole("Ошибка сверки имени материала на сервере: " & checkQuery.ErrData, 1)
                Return 2
            End If
        Catch ex As Exception
            Console.WriteConsole("Ошибка 35: Не удалось выполнить сверку имен материалов. Причина - " & ex.Message, 1)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 35: Не удалось выполнить сверку имен материалов.", "Ошибка FS Visio"))
            Return 2
        End Try
    End Function

    Public Function GetStatusExistDataOfMaterial(Dispatcher As Windows.Threading.Dispatcher, Razdel As Byte, Podrazdel As Byte, DataCheck As String, ColownName As String) As Byte
        Try
            Dim checkQuery As LoadUpdTCP = Nothing
            Dispatcher.Invoke(Sub()
                                  checkQuery = New LoadUpdTCP
                              End Sub)
            checkQuery.DataQuery.TryAdd("Раздел", Razdel.ToString)
            checkQuery.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
            checkQuery.DataQuery.TryAdd("D", DataCheck)
            checkQuery.DataQuery.TryAdd("Col", ColownName)
            ' Uses the same result codes as the name check: 1 for "YES", 0 otherwise, 2 on refusal
            ' or exception. DataCheck and the column name are sent as "D" and "Col".
            If checkQuery.SendQuery("CheckDataOfMaterial") Then
                If checkQuery.InDataHash.ContainsKey("YES") Then Return 1
                Return 0
            Else
                Console.WriteConsole("Ошибка сверки данных материала на сервере: " & checkQuery.ErrData, 1)
                Return 2
            End If
        Catch ex As Exception
            Console.WriteConsole("Ошибка 46: Не удалось выполнить сверку данных материала. Причина - " & ex.Message, 1)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 46: Не удалось выполнить сверку данных материала.", "Ошибка FS Visio"))
            Return 2
        End Try
    End Function

    ''' <summary>
    ''' On success the server's reply dictionary is returned. On refusal or exception the error is
    ''' logged and shown, and the empty dictionary created here is returned instead.
    ''' </summary>
    Public Function MUC_SetRating(Dispatcher As Windows.Threading.Dispatcher, Razdel As Byte, Podrazdel As Byte, MaterialID As Integer, LinkID As Integer, Rating As Byte) As ConcurrentDictionary(Of String, String)
        Dim OutArray As New ConcurrentDictionary(Of String, String)
        Try
            Dim sendtcp As New LoadUpdTCP
            Dim NameOfSection As String = getNameRorPR(Razdel, 0) & "-" & getNameRorPR(Razdel, Podrazdel)
            sendtcp.DataQuery.TryAdd("Раздел", Razdel.ToString)
            sendtcp.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
            sendtcp.DataQuery.TryAdd("Код материала", MaterialID.ToString)
            sendtcp.DataQuery.TryAdd("Ссылка", LinkID.ToString)
            sendtcp.DataQuery.TryAdd("Балл", Rating.ToString)
            If sendtcp.SendQuery("SetRating") Then
                OutArray = sendtcp.InDataHash
            Else
                Console.WriteConsole("Ошибка изменения рейтинга: " & sendtcp.ErrData, 1)
                Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("При изменении рейтинга сервер прислал ошибку:" & vbNewLine & sendtcp.ErrData, "Ошибка FS Visio"))
            End If
        Catch ex As Exception
            Console.WriteConsole("Ошибка 42: Не удалось изменить рейтинг. Причина - " & ex.Message, 1)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 42: Не удалось изменить рейтинг. Причина - " & ex.Message, "Ошибка FS Visio"))
        End Try
        Return OutArray
    End Function
End Module
