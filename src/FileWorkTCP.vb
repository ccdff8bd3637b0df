' Downloads files from a server into a local cache folder and uploads local files to it, showing
' progress on one of three WPF status elements. BufferLoads queues download requests, limits how
' many run at once by the load_threads parameter, and gives each active TCPFile a byte index.
' Chunks from the server are routed by that index to TCPFile.WriteDataToFile. Each TCPFile does
' its network work on a thread-pool thread and writes chunks to a temp file with the suffix "df",
' or to memory, then renames the result into place once the byte count reaches the announced size.
' Status changes are raised through a buffer's NewClassEvent to every subscribed TCPFile, which
' keeps only those with its own ID, so several instances asking for the same file all see one
' download finish. The shared CacheFiles dictionary, keyed by LFData.ID, holds each file's size,
' extension and MD5, and the path lookups return an empty string until a download has filled it
' in.
Imports System.Threading
Imports System.Windows.Controls

Public Class FileWorkTCP
    ''' <summary>
    ''' Builds the cached file's local path from FData. It returns an empty string when CacheFiles
    ''' has no entry for FData.ID, because the extension is only known from that entry, which
    ''' LoadStartThread stores.
    ''' </summary>
    Public Shared Function GetPath_FromTCPFile(FileClass As TCPFile) As String
        If CacheFiles.ContainsKey(FileClass.FData.ID) = False Then Return ""
        ' Example: Razdel 1 and Podrazdel 2 give PathOfTempFiles & getNameRorPR(1, 0) & "\" &
        ' getNameRorPR(1, 2) & "\", the section folder followed by the subsection folder.
        Dim ReturnString As String = PathOfTempFiles & getNameRorPR(FileClass.FData.Razdel, 0) & "\" & getNameRorPR(FileClass.FData.Razdel, FileClass.FData.Podrazdel) & "\"
        ' Razdel 0 files sit directly in the subsection folder. Other sections add a per-user
        ' folder and, when MaterialID is non-zero, a per-material folder; UserID 15 with
        ' MaterialID 0 adds only "15\".
        If FileClass.FData.Razdel <> 0 Then
            ReturnString += FileClass.FData.UserID & "\"
            If FileClass.FData.MaterialID <> 0 Then
                ReturnString += FileClass.FData.MaterialID & "\"
            End If
        End If
        ' The name gets the cached extension appended, so "plan" with Extention ".pdf" becomes
        ' "plan.pdf". The rename at the end of a download produces exactly this name.
        ReturnString &= FileClass.FData.NameFile & CacheFiles(FileClass.FData.ID).Extention
        Return ReturnString
    End Function

    ''' <summary>
    ''' Gives the same path as GetPath_FromTCPFile but is built from loose values, so callers need
    ''' no TCPFile. The two must build paths identically, or lookups miss the files that downloads
    ''' write.
    ''' </summary>
    Public Shared Function GetPath_FromFileData(Razdel As Byte, Podrazdel As Byte, UserID As Integer, MaterialID As Integer, NameFile As String) As String
        ' The key is LFData.ID, the one the download stored the entry under.
        Dim FileKey As String = New TCPFile.LFData(Razdel, Podrazdel, UserID, MaterialID, NameFile).ID
        If CacheFiles.ContainsKey(FileKey) = False Then Return ""
        Dim ReturnString As String = PathOfTempFiles & getNameRorPR(Razdel, 0) & "\" & getNameRorPR(Razdel, Podrazdel) & "\"
        If Razdel <> 0 Then
            ReturnString += UserID & "\"
            If MaterialID <> 0 Then
                ReturnString += MaterialID & "\"
            End If
        End If
        ReturnString &= NameFile & CacheFiles(FileKey).Extention
        Return ReturnString
    End Function

    ''' <summary>
    ''' Returns True only when the file has a cache entry, exists on disk, and has a length equal to
    ''' the cached SizeByte. A partly written or truncated file therefore counts as missing.
    ''' </summary>
    Public Shared Function FileExist(Razdel As Byte, Podrazdel As Byte, UserID As Integer, MaterialID As Integer, NameFile As String) As Boolean
        Dim FilePath As String = GetPath_FromFileData(Razdel, Podrazdel, UserID, MaterialID, NameFile)
        If String.IsNullOrEmpty(FilePath) = False Then
            If FileIO.FileSystem.FileExists(FilePath) = True Then
                ' The cache key is rebuilt the same way as inside GetPath_FromFileData, which has
                ' already shown that the entry exists.
                If CacheFiles(New TCPFile.LFData(Razdel, Podrazdel, UserID, MaterialID, NameFile).ID).SizeByte <> FileIO.FileSystem.GetFileInfo(FilePath).Length Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Represents one file transfer. FData holds the file's identity, one download or upload runs
    ''' at a time on a thread-pool thread, and progress goes to the status element chosen by the
    ''' constructor.
    ''' </summary>
    Public Class TCPFile : Inherits FileWorkTCP
        Public FData As LFData 'Основные данные о файле
        Private ReadOnly ShowStatusEl As Object 'Вывод состояний
        ''' <summary>
        ''' Selects the cast in ShowNewStatus. The value 0, set by the parameterless constructor,
        ''' matches no case, so nothing is shown.
        ''' </summary>
        Private ReadOnly ShowStatusElType As Byte '1 - textblock 2 - HideMessage 3 - DownEl
        Public NowStatus As TypeEvent 'Получение состояния
        Public StatusDescr As String
        Private StatusLoad As Boolean 'Статус загрузки
        Private StatusSend As Boolean 'Статус отправки
        ''' <summary>
        ''' Comes from Load's LocalResult. When False, a LocalLoadComplete event is still displayed,
        ''' but LoadCompleted is not raised for it.
        ''' </summary>
        Private WaitLocalComplete As Boolean
        ''' <summary>
        ''' Raised for LocalLoadComplete (only when WaitLocalComplete is True) and for
        ''' LoadCompleteEquals, LoadComplete and ErrorExec.
        ''' </summary>
        Public Event LoadCompleted(sender As TCPFile)

        'Получение событий от буфера загрузок
        Public Sub SendStatus(FileClass As TCPFile, FileEvent As TypeEvent, Message As String)
            ' The buffer event reaches every subscribed TCPFile, so events for other files are
            ' dropped here by comparing IDs. A second instance with the same ID passes this check
            ' and follows the first one's progress.
            If FData.ID <> FileClass.FData.ID Then Exit Sub
            StatusDescr = Message
            NowStatus = FileEvent
            ' StatusDescr and NowStatus are set before display, so ShowNewStatus can pick its
            ' timeout from NowStatus.
            Select Case FileEvent
                Case TypeEvent.Message
                    ShowNewStatus(Message)
                Case TypeEvent.Percent
                    ' A Percent event counts as download progress while StatusLoad is True.
                    ' Uploads leave StatusLoad False and get the saving text instead.
                    If StatusLoad = True Then
                        ShowNewStatus("Загрузка " + Message + "%")
                    Else
                        ShowNewStatus("Сохранение файла... " + Message + "%")
                    End If
                Case TypeEvent.LocalLoadComplete
                    ShowNewStatus("...")
                    ' The file was found complete locally, and checks may still follow. Only
                    ' callers that passed LocalResult True are told at this point.
                    If WaitLocalComplete = True Then RaiseEvent LoadCompleted(Me)
                Case TypeEvent.LoadCompleteEquals, TypeEvent.LoadComplete, TypeEvent.ErrorExec
                    ' A second instance of the same file takes the path that the loading one found.
                    FData.LocalPathFile = FileClass.FData.LocalPathFile
                    ShowNewStatus(Message)
                    ' Terminal events end this instance's subscription. ResetEvent releases any
                    ' thread waiting on this transfer before LoadCompleted fires.
                    RemoveHandler BufferTCPFiles.NewClassEvent, AddressOf SendStatus
                    If ResetEvent IsNot Nothing Then ResetEvent.Set()
                    RaiseEvent LoadCompleted(Me)
                Case TypeEvent.SendComplete
                    ShowNewStatus(Message)
                    ' Uploads signal ResetEvent as well but do not raise LoadCompleted.
                    If ResetEvent IsNot Nothing Then ResetEvent.Set()
            End Select
        End Sub

        ''' <summary>
        ''' Writes status text to the element given to the constructor. It goes through that
        ''' element's Dispatcher because events arrive on thread-pool threads.
        ''' </summary>
        Public Sub ShowNewStatus(StatusText As String)
            Select Case ShowStatusElType
                Case 1
                    CType(ShowStatusEl, TextBlock).Dispatcher.Invoke(Sub() CType(ShowStatusEl, TextBlock).Text = StatusText)
                Case 2
                    ' HideMessage gets nothing for empty text, such as the empty Message sent with
                    ' LocalLoadComplete and LoadCompleteEquals.
                    If String.IsNullOrEmpty(StatusText) = False Then CType(ShowStatusEl, HideMessage).Dispatcher.Invoke(Sub() CType(ShowStatusEl, HideMessage).ShowMessage(StatusText, 3, Nothing))
                Case 3
                    Dim TimeOutLine As Integer
                    ' Picks the TimeOutLine passed to SetMessage from the current status. A
                    ' Message status matches no case and passes 0.
                    Select Case NowStatus
                        Case TypeEvent.Percent
                            TimeOutLine = 60
                        Case TypeEvent.LocalLoadComplete, TypeEvent.LoadCompleteEquals, TypeEvent.LoadComplete, TypeEvent.SendComplete
                            TimeOutLine = 3
                        Case TypeEvent.ErrorExec
                            TimeOutLine = 5
                    End Select
                    ' The line is keyed by FData.ID, and empty text removes that file's line.
                    If String.IsNullOrEmpty(StatusText) = False Then
                        CType(ShowStatusEl, DownEl).Dispatcher.Invoke(Sub() CType(ShowStatusEl, DownEl).SetMessage(FData.ID, StatusText, TimeOutLine, 235, 255, 240))
                    Else
                        CType(ShowStatusEl, DownEl).Dispatcher.Invoke(Sub() CType(ShowStatusEl, DownEl).RemoveMessage(FData.ID))
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Optional. When set, terminal download events and SendComplete signal it, so a waiting
        ''' thread can continue.
        ''' </summary>
        Public Property ResetEvent As System.Threading.AutoResetEvent

        Public Sub New(StatusViewer As DownEl)
            ShowStatusEl = StatusViewer
            ShowStatusElType = 3
        End Sub

        Public Sub New(StatusViewer As HideMessage)
            ShowStatusEl = StatusViewer
            ShowStatusElType = 2
        End Sub

        Public Sub New(StatusViewer As TextBlock)
            ShowStatusEl = StatusViewer
            ShowStatusElType = 1
        End Sub

        Public Sub New()
            ShowStatusEl = Nothing
            ShowStatusElType = 0
        End Sub

        'Функция для загрузки файла на клиентскую машину
        Public Sub Load(BufferLoad As BufferLoads, R As Byte, PR As Byte, UID As Integer, MID As Integer, Name As String, Optional LocalResult As Boolean = False)
            ' Per-download state is reset before subscribing, so LoadStartThread sees
            ' LoadDataCount 0 and deletes any old temp file.
            FData = New LFData(R, PR, UID, MID, Name, "")
            WaitLocalComplete = LocalResult
            LoadDataCount = 0
            NowStatus = Nothing
            ' SendStatus removes this subscription again when a terminal event arrives.
            AddHandler BufferLoad.NewClassEvent, AddressOf SendStatus
            ' Stays empty until the file is cached. LoadFile only checks for a local copy when
            ' this path is non-empty.
            FData.LocalPathFile = GetPath_FromTCPFile(Me)
            BufferLoad.LoadFile(Me)
        End Sub

        'Функция отправки файла на сервер
        Public Sub Send(BufferLoad As BufferLoads, R As Byte, PR As Byte, UID As Integer, MID As Integer, Name As String, LocalPath As String)
            ' A second Send on the same instance is ignored while an upload runs. Every exit path
            ' of SendStartThread clears StatusSend again.
            If StatusSend = True Then Exit Sub
            FData = New LFData(R, PR, UID, MID, Name, LocalPath)
            NowStatus = Nothing
            BufferLoad.SendFileClass = Me
            StatusSend = True
            Me.SendStart()
        End Sub

        'Поток загрузки файла
        Public Sub LoadStart()
            ThreadPool.QueueUserWorkItem(AddressOf LoadStartThread)
        End Sub

        'Запись данных в файл на диск по мере их загрузки
        Public Sub WriteDataToFile(byteArray() As Byte)
            Try
                ' Both counters drop by one per chunk, whatever the chunk's length.
                BlockNow -= 1
                PercentUpdNow -= 1
                If TypeLoad = True Then RamStream.Write(byteArray, 0, byteArray.Length) Else fs.Write(byteArray, 0, byteArray.Length)
                LoadDataCount += byteArray.Length
                ' Any received chunk resets the stall counter that TimerUp_tick reads.
                timeTickFree = 0
                If PercentUpdNow <= 0 Then
                    ' Percent is truncated: 524288 of 1048576 bytes gives 50, and 1048575 of
                    ' 1048576 gives 99.
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.Percent, Int(LoadDataCount / FullSize * 100).ToString)
                    PercentUpdNow = HowOftenPercentUpd
                End If
                ' After every BlockOk chunks, the server is told that this index may go on. The
                ' first round starts from load_inblockok instead.
                If BlockNow <= 0 Then
                    UserClient.SendFOk(FData.IndexLoad)
                    BlockNow = BlockOk
                End If
                ' Equality marks completion. Receiving more bytes than the announced size is
                ' handled as an error further down.
                If LoadDataCount = FullSize Then
                    StatusLoad = False
                    If TypeLoad = False Then fs.Close()
                    RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                    If TypeLoad = True Then
                        ' In memory mode the whole download is written to the temp file only at
                        ' this point, so both modes end with the same temp file to rename.
                        fs = New IO.FileStream(FData.LocalPathFile & "df", IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
                        RamStream.WriteTo(fs)
                        If fs IsNot Nothing Then fs.Close()
                        If RamStream IsNot Nothing Then RamStream.Close()
                    End If
                    ' Renames the temp file, inside its own folder, to NameFile plus the cached
                    ' extension. That is exactly the path in FData.LocalPathFile, which was
                    ' computed after the cache entry was filled.
                    FileIO.FileSystem.RenameFile(FData.LocalPathFile & "df", FData.NameFile & CacheFiles(FData.ID).Extention)
                    ' With load_endmd5 set to 1, the finished file is hashed and compared with the
                    ' MD5 the server announced. A mismatch is reported as ErrorExec, and the file
                    ' stays where it is.
                    If Parameters("load_endmd5").Value = 1 Then
                        Dim ComputeMD5 As String = GetMD5File(FData.LocalPathFile)
                        If ComputeMD5 = FData.MD5 Then
                            BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.LoadComplete, "Загружено!")
                        Else
                            BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Неверная контрольная сумма!")
                        End If
                    Else
                        BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.LoadComplete, "Загружено!")
                    End If
                    ' Frees the download slot, or hands it to the next queued file.
                    BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                ElseIf LoadDataCount > FullSize Then
                    StatusLoad = False
                    If TypeLoad = True Then RamStream.Close() Else fs.Close()
                    RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Переполнение! " & vbNewLine & LoadDataCount & "/" & FullSize)
                    BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                End If
            Catch ex As Exception
                StatusLoad = False
                If fs IsNot Nothing Then fs.Close()
                If RamStream IsNot Nothing Then RamStream.Close()
                RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                ' The slot is released only while the index is still registered, so an error after
                ' completion does not release it a second time.
                If BufferTCPFiles.LoadFilesClasses.ContainsKey(FData.IndexLoad) Then BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, ex.Message)
                Console.WriteConsole("Ошибка 23: " & ex.Message, 1, 0)
            End Try
        End Sub

        'Поток отправка файла на сервер
        Public Sub SendStart()
            ThreadPool.QueueUserWorkItem(AddressOf SendStartThread)
        End Sub

        ''' <summary>
        ''' Counts timer ticks since data last moved. Each chunk received or block sent resets it to
        ''' 0.
        ''' </summary>
        Dim timeTickFree As Byte

        'Таймер проверки интернет-соединения
        Private Sub TimerUp_tick(sender As Object, e As EventArgs)
            ' Download stall: after more than 10 ticks without a chunk, the streams are closed,
            ' the timer is detached, an error is raised and the slot is freed.
            If StatusLoad = True Then
                timeTickFree += 1
                If timeTickFree > 10 Then
                    'Обрыв загрузки
                    If StatusLoad = True Then
                        StatusLoad = False
                        If fs IsNot Nothing Then fs.Close()
                        If RamStream IsNot Nothing Then RamStream.Close()
                        RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                    End If
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Загрузка не удалась. Превышено время ожидания.")
                    BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                End If
            ElseIf StatusSend = True Then
                ' Upload stall: StatusExit stops the send loop and its acknowledgment waits, and
                ' SendStartThread then reports its own error.
                timeTickFree += 1
                If timeTickFree > 10 Then
                    'Обрыв отправки (выход после следующей отправки)
                    RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                    StatusSend = False
                    StatusExit = True
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Отправка файла не удалась. Превышено время ожидания.")
                End If
            End If
        End Sub

        'Обработка ошибки уровня UI
        Public Sub [OnError](Message As String)
            ' Lets UI code abort the current transfer. StatusLoad decides whether it is handled as
            ' a download or as an upload.
            If StatusLoad = True Then
                StatusLoad = False
                If fs IsNot Nothing Then fs.Close()
                If RamStream IsNot Nothing Then RamStream.Close()
                RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Загрузка не удалась. " & Message)
                BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
            Else
                StatusSend = False
                StatusExit = True
                ' The timer handler is only attached once an upload reaches the streaming stage,
                ' which StatusTimer records.
                If StatusTimer = True Then RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Отправка файла не удалась. " & Message)
            End If
        End Sub

#Region "Load File"
        ''' <summary>
        ''' Chunks left before the next acknowledgment is sent to the server.
        ''' </summary>
        Dim BlockNow As Byte 'Текущий срок до подтверждения блока
        ''' <summary>
        ''' Chunks received, or blocks sent, left before the next percent update.
        ''' </summary>
        Dim PercentUpdNow As Byte 'Текущий срок до обновления данных
        ''' <summary>
        ''' Both intervals are read from Parameters once, when the instance is created.
        ''' </summary>
        Private ReadOnly BlockOk As Byte = Parameters.Item("load_outblockok").Value 'Подтверждать каждые ... принятых блоков
        Private ReadOnly HowOftenPercentUpd As Byte = Parameters.Item("load_percentupd").Value 'Проверять на обновление каждые ... принятых блоков

        Public myMD5 As String
        ''' <summary>
        ''' Bytes written so far. WriteDataToFile compares this with FullSize to detect completion
        ''' or overflow.
        ''' </summary>
        Private LoadDataCount As Integer 'Количество загруженных байтов
        Private FullSize As Long 'Полный размер
        Private TypeLoad As Boolean 'Тип загрузки (True - в память на основе потока, False - на диск)
        Private fs As IO.FileStream 'Потоковая загрузка на диск
        Private RamStream As IO.MemoryStream 'Потоковая загрузка в озу
        ''' <summary>
        ''' Set by the upload timeout, OnError or the send Catch block. The send loop and its
        ''' acknowledgment waits poll it.
        ''' </summary>
        Private StatusExit As Boolean = False 'В процессе отправки произошло отключение
        Private StatusTimer As Boolean = False 'Контроль таймера
        ''' <summary>
        ''' SendStartThread waits on this after every BlockOk blocks and once after the last block.
        ''' It polls every 1000 ms, so StatusExit can end the wait.
        ''' </summary>
        Public DataSended As New System.Threading.AutoResetEvent(False)

        'Событие для потока загрузки файла
        Private Sub LoadStartThread()
            ' Runs on a thread-pool thread started by LoadStart. It asks the server for the file's
            ' metadata, fills the cache, prepares the target files and asks the server to start
            ' sending; the chunks then arrive through OnFileReceived. Each failure path raises
            ' ErrorExec and frees the slot.
            BlockNow = Parameters.Item("load_inblockok").Value
            PercentUpdNow = HowOftenPercentUpd
            Try
                If UserClient.ConnectStatus = False Then
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Нет соединения с сервером.")
                    BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                    Exit Sub
                End If
                ' The request carries the file's identity, the index that its chunks will be
                ' tagged with, and BlockOk as the acknowledgment interval.
                Dim QueryData As New LoadUpdTCP
                QueryData.DataQuery.TryAdd("Индекс", FData.IndexLoad.ToString)
                QueryData.DataQuery.TryAdd("Код материала", FData.MaterialID.ToString)
                QueryData.DataQuery.TryAdd("Раздел", FData.Razdel.ToString)
                QueryData.DataQuery.TryAdd("Подраздел", FData.Podrazdel.ToString)
                QueryData.DataQuery.TryAdd("Имя", FData.NameFile.ToString)
                QueryData.DataQuery.TryAdd("Пользователь", FData.UserID.ToString)
                QueryData.DataQuery.TryAdd("Подтвердить", BlockOk.ToString)
                If QueryData.SendQuery("dfile") = False Then
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Ошибка получения данных!")
                    BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                    Exit Sub
                End If
                ' Reply keys are checked in this order: payment required, then the
                ' concurrent-download limit, then a missing code key meaning the file was not
                ' found, then a size of "0".
                If QueryData.InDataHash.ContainsKey("Оплата") = True Then
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Оплатите материал перед загрузкой!")
                    BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                    Exit Sub
                End If
                If QueryData.InDataHash.ContainsKey("Лимит") = True Then
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Превышен лимит одновременных загрузок!")
                    BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                    Exit Sub
                End If
                If QueryData.InDataHash.ContainsKey("Код") = False Then
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Загружаемый файл не найден!")
                    BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                    Exit Sub
                End If
                If QueryData.InDataHash.Item("Размер") = "0" Then
                    BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Нулевой файл не может быть принят!")
                    BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
                    Exit Sub
                End If
                ' Size and MD5 come from the same reply. FullSize decides completion in
                ' WriteDataToFile, and the MD5 is used by the optional end check.
                FullSize = QueryData.InDataHash.Item("Размер")
                FData.MD5 = QueryData.InDataHash.Item("MD5")
                ' Every file, Razdel 0 included, gets its cache entry here, because the path
                ' below takes the extension from it.
                If CacheFiles.ContainsKey(FData.ID) = True Then
                    ' The entry is read, changed, and stored back as a whole.
                    Dim cacheEntry As CacheDataStructure = CacheFiles.Item(FData.ID)
                    cacheEntry.SizeByte = QueryData.InDataHash.Item("Размер")
                    cacheEntry.Extention = QueryData.InDataHash.Item("Расширение")
                    cacheEntry.MD5 = FData.MD5
                    CacheFiles.Item(FData.ID) = cacheEntry
                Else
                    CacheFiles.Add(FData.ID, New CacheDataStructure With {.SizeByte = QueryData.InDataHash.Item("Размер"), .Extention = QueryData.InDataHash.Item("Расширение"), .MD5 = FData.MD5})
                End If
                FData.LocalPathFile = GetPath_FromTCPFile(Me)
                ' Creates the folder part of the path, everything before the last backslash.
                FileIO.FileSystem.CreateDirectory(FData.LocalPathFile.Substring(0, FData.LocalPathFile.LastIndexOf("\")))
                ' Load resets LoadDataCount, so a download starts from zero and removes any old
                ' temp file first.
                If LoadDataCount = 0 And FileIO.FileSystem.FileExists(FData.LocalPathFile & "df") = True Then FileIO.FileSystem.DeleteFile(FData.LocalPathFile & "df")
                ' Any earlier copy of the final file is deleted, so the rename at completion does
                ' not hit an existing name.
                If FileIO.FileSystem.FileExists(FData.LocalPathFile) = True Then FileIO.FileSystem.DeleteFile(FData.LocalPathFile)
                timeTickFree = 0
                AddHandler Timer_1s.Tick, AddressOf TimerUp_tick
                ' load_ramfile chooses between buffering in memory (True) and writing directly to
                ' the temp file (False).
                TypeLoad = Parameters("load_ramfile").Value
                If TypeLoad = True Then
                    RamStream = New IO.MemoryStream
                Else
                    fs = New IO.FileStream(FData.LocalPathFile & "df", IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
                    fs.Position = LoadDataCount
                End If
                ' StatusLoad turns on stall counting in TimerUp_tick and marks the transfer as a
                ' download for SendStatus and OnError.
                StatusLoad = True
                UserClient.SendFStart(FData.IndexLoad)
            Catch ex As Exception
                Console.WriteConsole("Ошибка 61: Потоковая загрузка файла не удалась. Причина - " & ex.ToString, 1, 0)
                BufferTCPFiles.RaiseNewEvent(Me, TypeEvent.ErrorExec, "Ошибка инициализации загрузки!")
                ' Cleanup is only needed when the failure happened after StatusLoad was set.
                If StatusLoad = True Then
                    StatusLoad = False
                    If fs IsNot Nothing Then fs.Close()
                    If RamStream IsNot Nothing Then RamStream.Close()
                    RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                End If
                BufferTCPFiles.LoadThreadsContine(FData.IndexLoad)
            End Try
        End Sub

#End Region

#Region "Send File"
        'Событие для потока выгрузки файла
        Private Sub SendStartThread()
            ' Runs on a thread-pool thread started by SendStart. It checks the file, announces it
            ' with its size and MD5, then streams it in 1024-byte blocks, pausing for
            ' acknowledgments. Status goes straight to this instance's SendStatus, not through the
            ' buffer.
            Try
                StatusExit = False
                StatusSend = True
                PercentUpdNow = HowOftenPercentUpd
                If FileIO.FileSystem.FileExists(FData.LocalPathFile) = False Then
                    StatusSend = False
                    SendStatus(Me, TypeEvent.ErrorExec, "Не найден файл для загрузки на сервер.")
                    Exit Sub
                End If
                Dim FileLength As Long = FileIO.FileSystem.GetFileInfo(FData.LocalPathFile).Length
                If FileLength = 0 Then
                    StatusSend = False
                    SendStatus(Me, TypeEvent.ErrorExec, "Файл с размером 0 байт не может быть сохранен!")
                    Exit Sub
                End If
                ' The hash and size travel with the metadata, and the server's reply decides
                ' whether any bytes are streamed.
                myMD5 = GetMD5File(FData.LocalPathFile)
                Dim DataSendingError As String = ""
                Dim QueryData As New LoadUpdTCP
                QueryData.DataQuery.TryAdd("Индекс", FData.IndexLoad.ToString)
                QueryData.DataQuery.TryAdd("Код материала", FData.MaterialID.ToString)
                QueryData.DataQuery.TryAdd("Раздел", FData.Razdel.ToString)
                QueryData.DataQuery.TryAdd("Подраздел", FData.Podrazdel.ToString)
                QueryData.DataQuery.TryAdd("Пользователь", FData.UserID.ToString)
                QueryData.DataQuery.TryAdd("Имя", FData.NameFile.ToString)
                QueryData.DataQuery.TryAdd("MD5", myMD5)
                QueryData.DataQuery.TryAdd("Расширение", FileIO.FileSystem.GetFileInfo(FData.LocalPathFile).Extension)
                QueryData.DataQuery.TryAdd("Размер", FileLength.ToString)
                QueryData.DataQuery.TryAdd("Подтвердить", BlockOk.ToString)
                If QueryData.SendQuery("sfile") = False Then
                    StatusSend = False
                    SendStatus(Me, TypeEvent.ErrorExec, "Ошибка отправки данных!")
                    Exit Sub
                End If

                '--------ОБРАБОТКА ОТВЕТА СЕРВЕРА-------
                If QueryData.InDataHash.ContainsKey("Права") Then
                    StatusSend = False
                    SendStatus(Me, TypeEvent.ErrorExec, "У вас нет прав на отправку этого файла!")
                    Exit Sub
                End If
                If QueryData.InDataHash.ContainsKey("Err") Then
                    StatusSend = False
                    SendStatus(Me, TypeEvent.ErrorExec, QueryData.InDataHash.Item("Err"))
                    Exit Sub
                End If
                If QueryData.InDataHash.ContainsKey("Копия") Then
                    StatusSend = False
                    SendStatus(Me, TypeEvent.SendComplete, "Файл отправлен успешно!")
                    ' The cache entry is dropped after a successful send, here and at the end of
                    ' streaming. Path lookups for this ID then return empty until a download fills
                    ' the entry again.
                    If CacheFiles.ContainsKey(FData.ID) = True Then CacheFiles.Remove(FData.ID)
                    ' When deb_sentdouble is 1, the log records which kind of duplicate the server
                    ' reported. An empty copy value is logged as a reference duplicate, and any
                    ' other value as a full duplicate.
                    If Parameters("deb_sentdouble").Value = 1 Then
                        If String.IsNullOrEmpty(QueryData.InDataHash.Item("Копия")) Then
                            Console.WriteConsole("Файл с кодом [" & FData.Razdel & "." & FData.Podrazdel & "." & FData.MaterialID & "." & FData.UserID & "." & FData.NameFile & "] является ссылочным дубликатом", 3, 0)
                        Else
                            Console.WriteConsole("Файл с кодом [" & FData.Razdel & "." & FData.Podrazdel & "." & FData.MaterialID & "." & FData.UserID & "." & FData.NameFile & "] является полным дубликатом", 3, 0)
                        End If
                    Else
                        If FData.Razdel <> 0 Then
                            Console.WriteConsole("Файл с кодом [" & FData.Razdel & "." & FData.Podrazdel & "." & FData.MaterialID & "." & FData.UserID & "." & FData.NameFile & "] загружен на сервер AMETHYST", 0, 0)
                        End If
                    End If
                    Exit Sub
                End If

                '------ОТПРАВКА ФАЙЛА------
                Dim SendLength As Integer = 0 'Отправлено на данный момент
                ' StatusTimer records that the timeout handler is attached, so OnError and the
                ' Catch block detach it only in that case.
                StatusTimer = True
                AddHandler Timer_1s.Tick, AddressOf TimerUp_tick
                Using fs As IO.FileStream = New IO.FileStream(FData.LocalPathFile, IO.FileMode.Open, IO.FileAccess.Read)
                    Dim FPart As Byte() = New Byte(1023) {}, bytesCount As Integer
                    Dim BlockSend As Integer = BlockOk
                    Dim i As Integer
                    ' Only whole 1024-byte blocks are sent in this loop. For example, a 2500-byte
                    ' file sends 2 blocks here and its last 452 bytes after the loop.
                    For i = 1 To fs.Length \ 1024
                        ' BlockSend counts down from BlockOk. When it reaches 0, the loop blocks
                        ' until DataSended is signalled or StatusExit is set.
                        BlockSend -= 1
                        If StatusExit = True Then
                            StatusSend = False
                            SendStatus(Me, TypeEvent.ErrorExec, "Ошибка отправки файла! Сервер не ответил вовремя.")
                            Exit Sub
                        End If
                        timeTickFree = 0
                        bytesCount = fs.Read(FPart, 0, 1024)
                        If bytesCount = 0 Then Exit For
                        SendLength += bytesCount
                        UserClient.SendFPart(FData.IndexLoad, FPart)
                        If BlockSend = 0 Then
                            Do Until DataSended.WaitOne(1000) OrElse StatusExit
                            Loop
                            BlockSend = BlockOk
                        End If
                        PercentUpdNow -= 1
                        If PercentUpdNow = 0 Then
                            ' Example: 512000 of 1024000 bytes sent gives 50.
                            SendStatus(Me, TypeEvent.Percent, Int(SendLength / FileLength * 100).ToString)
                            PercentUpdNow = HowOftenPercentUpd
                        End If
                    Next i
                    timeTickFree = 0
                    ' The tail goes out in a buffer of its exact size, not in the 1024-byte FPart
                    ' that the loop reuses.
                    Dim remainder As Integer = fs.Length Mod 1024
                    If remainder <> 0 Then
                        Dim tempData(remainder - 1) As Byte
                        fs.Read(tempData, 0, remainder)
                        UserClient.SendFPart(FData.IndexLoad, tempData)
                    End If
                End Using
                ' Waits for the final acknowledgment. Only StatusExit, set by the timer or by
                ' OnError, ends this wait without one.
                Do Until DataSended.WaitOne(1000) OrElse StatusExit
                Loop
                If StatusExit = True Then
                    StatusSend = False
                    SendStatus(Me, TypeEvent.ErrorExec, "Ошибка отправки файла! Сервер не ответил вовремя.")
                    Exit Sub
                End If
                StatusSend = False
                StatusTimer = False
                RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                SendStatus(Me, TypeEvent.SendComplete, "Файл отправлен успешно!")
                If FData.Razdel <> 0 Then
                    Console.WriteConsole("Файл с кодом [" & FData.Razdel & "." & FData.Podrazdel & "." & FData.UserID & "." & FData.MaterialID & "." & FData.NameFile & "] загружен на сервер AMETHYST", 0, 0)
                End If
                If CacheFiles.ContainsKey(FData.ID) = True Then CacheFiles.Remove(FData.ID)
            Catch ex As Exception
                StatusSend = False
                ' StatusExit is set so that any wait still running on this instance stops.
                StatusExit = True
                If StatusTimer = True Then RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
                SendStatus(Me, TypeEvent.ErrorExec, "Ошибка отправки файла.")
                If FData.Razdel <> 0 Then
                    Console.WriteConsole("Ошибка 65: Отправка файла не удалась. Причина - " & ex.Message, 1, 0)
                End If
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Holds the identity and state of one file. ID is the key for CacheFiles and for duplicate
        ''' detection in BufferLoads, IndexLoad is assigned in BufferLoads.LoadFileStart, and MD5 is
        ''' filled from the server's reply.
        ''' </summary>
        Public Structure LFData
            Public ID As String
            ''' <summary>
            ''' Byte index that tags this download's chunks from the server. LoadFileStart hands out
            ''' values from 1 to 251.
            ''' </summary>
            Public IndexLoad As Byte
            Public Razdel As Byte
            Public Podrazdel As Byte
            Public MaterialID As Integer
            Public UserID As Integer
            Public NameFile As String
            Public MD5 As String
            Public LocalPathFile As String

            ''' <summary>
            ''' ID joins the five values with "_". For example, R 1, PR 2, UID 15, MID 0 and Name
            ''' "plan" give "1_2_15_0_plan". GetPath_FromFileData, FileExist and LinkEl look the
            ''' cache up under this same ID.
            ''' </summary>
            Public Sub New(R As Byte, PR As Byte, UID As Integer, MID As Integer, Name As String, Optional LocalPath As String = "")
                Razdel = R
                Podrazdel = PR
                MaterialID = MID
                UserID = UID
                NameFile = Name
                MD5 = ""
                LocalPathFile = LocalPath
                ID = R.ToString & "_" & PR.ToString & "_" & UID.ToString & "_" & MID.ToString & "_" & Name
            End Sub
        End Structure

    End Class

    'Буфер только для загрузки файлов с сервера
    Public Class BufferLoads : Inherits FileWorkTCP
        ''' <summary>
        ''' Coordinates downloads: it queues requests, limits concurrent downloads to load_threads,
        ''' and relays all status events through NewClassEvent to every subscribed TCPFile.
        ''' </summary>
        Public Event NewClassEvent(FileClass As TCPFile, TypeEvent As TypeEvent, Message As String)
        ''' <summary>
        ''' Lets TCPFile code raise the event from outside this class.
        ''' </summary>
        Public Sub RaiseNewEvent(FileClass As TCPFile, TypeEvent As TypeEvent, Message As String)
            RaiseEvent NewClassEvent(FileClass, TypeEvent, Message)
        End Sub 'Обработка Ошибок
        ''' <summary>
        ''' Files waiting for a free slot. LoadThreadsContine starts the one at the head.
        ''' </summary>
        Public LoadFilesStack As List(Of TCPFile) 'Очередь на загрузку
        ''' <summary>
        ''' Active downloads keyed by IndexLoad. OnFileReceived routes chunks through this
        ''' dictionary.
        ''' </summary>
        Public LoadFilesClasses As Concurrent.ConcurrentDictionary(Of Byte, TCPFile) 'Поочередная загрузка
        Public SendFileClass As TCPFile
        ''' <summary>
        ''' IDs currently going through LoadFile's checks. A repeated request for the same ID is
        ''' dropped while one is in progress.
        ''' </summary>
        Private BusyList As New List(Of String)
        ''' <summary>
        ''' Count of active slots. It rises in LoadFileStart, and falls in LoadThreadsContine only
        ''' when the queue is empty, because otherwise the slot passes straight to the next file.
        ''' </summary>
        Public LoadThreadsBusy As Byte = 0 'Количество занятых потоков

        Private ReadOnly ThreadsLockObj As New Object 'Объект блокировки
        Private Indexator As Integer = 0 'Индексатор выделения номеров
        ''' <summary>
        ''' Position in LoadFilesStack where the next queued file is inserted.
        ''' </summary>
        Private ListIndex As Integer = 0

        Public Sub New()
            LoadFilesStack = New List(Of TCPFile)
            LoadFilesClasses = New Concurrent.ConcurrentDictionary(Of Byte, TCPFile)
            AddHandler UserClient.FileReceived, AddressOf OnFileReceived
        End Sub

        'Запуск загрузки или постановка в очередь в зависимости от количества занятых потоков
        Private Sub LoadFileStart(FileClass As TCPFile)
            ' Gives the file its index, then either starts it at once while fewer than
            ' load_threads downloads are active, or queues it. Everything runs under
            ' ThreadsLockObj, so the count and both collections change together.
            Try
                SyncLock ThreadsLockObj
                    FileClass.FData.IndexLoad = Threading.Interlocked.Increment(Indexator)
                    ' Example: the increment returns 251, the file gets index 251, and Indexator
                    ' goes back to 0, so the next file gets 1.
                    If Indexator > 250 Then Indexator = 0
                    If Parameters.Item("load_threads").Value > LoadThreadsBusy Then
                        LoadThreadsBusy += 1
                        LoadFilesClasses.TryAdd(FileClass.FData.IndexLoad, FileClass)
                        FileClass.LoadStart()
                    Else
                        ' Queued files go in at ListIndex, which then moves forward. After
                        ' ResetFilesPriority sets it to 0 with a queue of [A, B], X and then Y
                        ' give [X, Y, A, B]. When the queue has shrunk below ListIndex, the file
                        ' is appended and ListIndex ends at 1.
                        If ListIndex > LoadFilesStack.Count Then
                            LoadFilesStack.Add(FileClass)
                            ListIndex = 0
                        Else
                            LoadFilesStack.Insert(ListIndex, FileClass)
                        End If
                        Threading.Interlocked.Increment(ListIndex)
                    End If
                End SyncLock
            Catch ex As Exception
                Console.WriteConsole("Ошибка 62: Не удалось обработать новый поток загрузки. Причина - " & ex.Message, 1, 0)
            End Try
        End Sub

        'Функция дожидающаяся отправки и запускающая пакет на загрузку
        Public Sub LoadFile(FileClass As TCPFile)
            ' The checks run on a thread-pool thread, so the caller returns at once.
            ThreadPool.QueueUserWorkItem(Sub()
                                             Dim IsCopy As Boolean = False
                                             Dim LFile As TCPFile
                                             Try
                                                 SyncLock ThreadsLockObj
                                                     ' A request whose ID is already in the checks is
                                                     ' dropped. One that is already queued or downloading
                                                     ' only sets IsCopy and skips the start, and its
                                                     ' instance still follows the running download
                                                     ' through the ID filter in SendStatus.
                                                     If BusyList.Contains(FileClass.FData.ID) Then Exit Sub
                                                     BusyList.Add(FileClass.FData.ID)
                                                     For Each LFile In LoadFilesStack
                                                         If LFile.FData.ID = FileClass.FData.ID Then IsCopy = True : Exit For
                                                     Next LFile
                                                     If IsCopy = True Then Exit Try
                                                     For Each kvp As KeyValuePair(Of Byte, TCPFile) In LoadFilesClasses
                                                         If kvp.Value.FData.ID = FileClass.FData.ID Then IsCopy = True : Exit For
                                                     Next kvp
                                                     If IsCopy = True Then Exit Try
                                                 End SyncLock
                                                 ' A local file with the cached size counts as
                                                 ' present. Without a path, and so without a cache
                                                 ' entry, the file goes straight to download.
                                                 If String.IsNullOrEmpty(FileClass.FData.LocalPathFile) = False AndAlso FileIO.FileSystem.FileExists(FileClass.FData.LocalPathFile) = True AndAlso FileIO.FileSystem.GetFileInfo(FileClass.FData.LocalPathFile).Length = CacheFiles(FileClass.FData.ID).SizeByte Then
                                                     RaiseEvent NewClassEvent(FileClass, TypeEvent.LocalLoadComplete, "")
                                                     ' With load_checkmd5 set to 1, the local hash must
                                                     ' match the cached MD5 and then the server's current
                                                     ' MD5 before LoadCompleteEquals is raised. A
                                                     ' mismatch at either step falls through to a fresh
                                                     ' download, and a server reply without an MD5 is
                                                     ' reported as a deleted file.
                                                     If Parameters("load_checkmd5").Value = 1 Then
                                                         Dim NowFileMD5 As String = GetMD5File(FileClass.FData.LocalPathFile)
                                                         If CacheFiles(FileClass.FData.ID).MD5 = NowFileMD5 Then
                                                             Dim QueryData As New LoadUpdTCP
                                                             QueryData.DataQuery.TryAdd("Индекс", FileClass.FData.IndexLoad.ToString)
                                                             QueryData.DataQuery.TryAdd("Код материала", FileClass.FData.MaterialID.ToString)
                                                             QueryData.DataQuery.TryAdd("Раздел", FileClass.FData.Razdel.ToString)
                                                             QueryData.DataQuery.TryAdd("Подраздел", FileClass.FData.Podrazdel.ToString)
                                                             QueryData.DataQuery.TryAdd("Имя", FileClass.FData.NameFile.ToString)
                                                             QueryData.DataQuery.TryAdd("Пользователь", FileClass.FData.UserID.ToString)
                                                             If QueryData.SendQuery("GetMD5File") = True Then
                                                                 If QueryData.InDataHash.ContainsKey("MD5") = False Then
                                                                     RaiseEvent NewClassEvent(FileClass, TypeEvent.ErrorExec, "Файл был удален!")
                                                                     Exit Try
                                                                 Else
                                                                     If NowFileMD5 = QueryData.InDataHash("MD5") Then RaiseEvent NewClassEvent(FileClass, TypeEvent.LoadCompleteEquals, "") : Exit Try
                                                                 End If
                                                             Else
                                                                 RaiseEvent NewClassEvent(FileClass, TypeEvent.ErrorExec, "Ошибка верификации!")
                                                                 Exit Try
                                                             End If
                                                         End If
                                                     Else
                                                         RaiseEvent NewClassEvent(FileClass, TypeEvent.LoadCompleteEquals, "")
                                                         Exit Try
                                                     End If
                                                 End If
                                                 LoadFileStart(FileClass)
                                                 RaiseEvent NewClassEvent(FileClass, TypeEvent.Message, "Загрузка...")
                                             Catch ex As Exception
                                                 Console.WriteConsole("Ошибка 60: Начальная загрузка файла не удалась. Причина - " & ex.Message, 1, 0)
                                                 RaiseEvent NewClassEvent(FileClass, TypeEvent.ErrorExec, "Ошибка в процедуре верификации!")
                                             End Try
                                             ' Runs after every outcome of the checks, including
                                             ' the exception path, so the ID can be requested
                                             ' again.
                                             SyncLock ThreadsLockObj
                                                 BusyList.Remove(FileClass.FData.ID)
                                             End SyncLock
                                         End Sub)
        End Sub

        'Продолжение загрузки после освобождения места
        Public Sub LoadThreadsContine(LoadFileIndex As Byte)
            ' Called whenever an active download ends. It drops the download's index and either
            ' frees the slot or starts the file at the head of the queue in that slot.
            Try
                SyncLock ThreadsLockObj
                    LoadFilesClasses.TryRemove(LoadFileIndex, Nothing)
                    If LoadFilesStack.Count = 0 Then
                        LoadThreadsBusy -= 1
                    Else
                        Dim FileClass As TCPFile = LoadFilesStack(0)
                        LoadFilesStack.RemoveAt(0)
                        ' The queued file keeps the IndexLoad it was given when it was queued.
                        LoadFilesClasses.TryAdd(FileClass.FData.IndexLoad, FileClass)
                        FileClass.LoadStart()
                    End If
                End SyncLock
            Catch ex As Exception
                Console.WriteConsole("Ошибка 63: Не удалось обработать следующий поток загрузки. Причина - " & ex.Message, 1, 0)
            End Try
        End Sub

        'Сброс позиции вставки в очередь на загрузку
        Public Sub ResetFilesPriority()
            ' New queued files go to the front again, ahead of the ones already waiting.
            ListIndex = 0
        End Sub

        'Относится к скачиванию файла. Переменные по приему пакетов сервера
        Private ReadOnly ThreadLock As New Object
        ''' <summary>
        ''' Handles each chunk from the client's FileReceived event. ThreadLock makes writes happen
        ''' one at a time across all files, and chunks for an index that is not active are dropped.
        ''' </summary>
        Private Sub OnFileReceived(sender As ClientVisio, NumberOf As Byte, PartArray() As Byte)
            SyncLock ThreadLock
                If LoadFilesClasses.ContainsKey(NumberOf) = True Then LoadFilesClasses(NumberOf).WriteDataToFile(PartArray)
            End SyncLock
        End Sub
    End Class
    ''' <summary>
    ''' Status kinds passed from transfers to TCPFile.SendStatus. LoadCompleteEquals, LoadComplete
    ''' and ErrorExec end a download's subscription, and SendComplete ends an upload.
    ''' </summary>
    Public Enum TypeEvent
        Message
        Percent
        LocalLoadComplete
        LoadCompleteEquals
        LoadComplete
        SendComplete
        ErrorExec
    End Enum

End Class
