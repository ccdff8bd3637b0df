Imports System.Web

Imports System.Xml.Linq
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Holds the application's shared state and helper routines: settings and cache dictionaries,
''' references to main UI elements, timers, and module-level events that other classes raise through
''' the ping_ methods. The helpers translate between byte counts and size strings, between section
''' and subsection numbers and their names, and between second counts and Russian time phrases.
''' DownloadData starts the shared WebClient asynchronously and then blocks on
''' WebClientComplitedAutoReset until the completion handler releases it. The animation routines
''' write the target value to a property before starting a FillBehavior.Stop animation, so that
''' value remains once the animation ends. Settings and cache are saved as XML under
''' PathOfTempFiles, and the hash routines return MD5 hex and salted SHA-256 Base64 strings.
''' </summary>
Module ModFS

    Public Const LIMIT_SEND_DATA_BYTE As Integer = 65536
    Public Const EMERGENCY_SERVER As String = "www.emergency-server.example"
    Public Const TELEGRAM_GROUP_LINK As String = "https://t.me/example_group"
    Public PathOfMPVDll As String
    Public BufferTCPFiles As FileWorkTCP.BufferLoads
    Public Debug_UpdTCPSend, Debug_UpdTCPComplete, Debug_UpdTCPErrors, Debug_UpdTCPOffTime As Long
    Public Key_UpdateSystemBase As Boolean = False
    'Глобальная переменная с путем временных файлов
    Public PathOfTempFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\SelbeRo\"
    'Таймеры
    Public Timer_1s As New Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 1)}
    ''' <summary>
    ''' A DispatcherTimer raises Tick on the dispatcher of the thread that created it. For these
    ''' module fields that is the thread that first touches ModFS, so Tick handlers that update WPF
    ''' elements depend on that being the UI thread.
    ''' </summary>
    Public Timer_10ms As New Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 10)}
    'Глобальная настройка для форматов чисел
    Public ICult As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
    'Структуры параметров и кэш файла
    <Serializable> Public Structure ParametersDataStructure
        ''' <summary>
        ''' Value carries numeric settings read in this module (in_size, conn_sendstep) and StrValue
        ''' carries textual ones (srv_ftp). isLocal marks the entries that ResetParameters keeps
        ''' instead of restoring defaults. SaveUserParameters writes every field as an XML
        ''' attribute, so StrValue and Descr must not be Nothing when it runs.
        ''' </summary>
        Public Value As Integer, StrValue As String, isLocal As Boolean, Min As Integer, Max As Integer, Descr As String, DateChanged As Double
    End Structure
    <Serializable> Public Structure CacheDataStructure
        ''' <summary>
        ''' One entry of the file cache, keyed by id in CacheFiles and written by SaveCacheData as
        ''' the attributes extention, sizebyte and MD5. Extention and MD5 must not be Nothing for
        ''' that save to succeed.
        ''' </summary>
        Public Extention As String, SizeByte As Long, MD5 As String
    End Structure
    ''' <summary>
    ''' Parameters is looked up by setting name, and an unknown name throws KeyNotFoundException.
    ''' ParametersDefault supplies the values that ResetParameters restores, and CacheFiles is what
    ''' SaveCacheData persists.
    ''' </summary>
    Public Parameters As Dictionary(Of String, ParametersDataStructure), ParametersDefault As Dictionary(Of String, ParametersDataStructure), CacheFiles As Dictionary(Of String, CacheDataStructure)

    ''' <summary>
    ''' Released by WebDownloaderClient_DownloadFileCompleted and awaited in DownloadData. Being
    ''' auto-reset, one Set lets one WaitOne through and then closes again, so each download needs
    ''' its own completion.
    ''' </summary>
    Public WebClientComplitedAutoReset As New System.Threading.AutoResetEvent(False)
    ''' <summary>
    ''' Sent as the user-agent header by the WebClient that DownloadData creates.
    ''' </summary>
    Public WebClientHeader As String = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)"
    ''' <summary>
    ''' Событие процента загрузки файла через веб
    ''' </summary>
    ''' <param name="NowPercent">Текущий процент</param>
    Public Event FSWebPercentDownloadChanged(NowPercent As Integer)
    ''' <summary>
    ''' Событие об окончании загрузки
    ''' </summary>
    Public Event FSWebDownloadComplite()
    ''' <summary>
    ''' Вебклиент для скачивания данных с интернета
    ''' </summary>
    Public WithEvents WebDownloaderClient As Net.WebClient
    ''' <summary>
    ''' Forwards WebClient progress, from 0 to 100, to FSWebPercentDownloadChanged subscribers for
    ''' the download that DownloadData has started.
    ''' </summary>
    Private Sub WebDownloaderClient_DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs) Handles WebDownloaderClient.DownloadProgressChanged
        RaiseEvent FSWebPercentDownloadChanged(e.ProgressPercentage)
    End Sub
    ''' <summary>
    ''' Raised on success, failure and cancellation alike, so the wait in DownloadData ends in every
    ''' case. Whether the download worked is decided there by comparing file sizes.
    ''' </summary>
    Private Sub WebDownloaderClient_DownloadFileCompleted(sender As Object, e As ComponentModel.AsyncCompletedEventArgs) Handles WebDownloaderClient.DownloadFileCompleted
        WebClientComplitedAutoReset.Set()
    End Sub


    ''' <summary>
    ''' Событие на изменение раздела
    ''' </summary>
    ''' <param name="Razdel">Номер раздела</param>
    Public Event RazdelChecked(Razdel As Byte)
    ''' <summary>
    ''' A Visual Basic event can be raised only inside the type that declares it, so these ping_
    ''' methods let other classes trigger ModFS events. Each one raises its event with the argument
    ''' unchanged.
    ''' </summary>
    Public Sub ping_RazdelChecked(Razdel As Byte)
        RaiseEvent RazdelChecked(Razdel)
    End Sub
    ''' <summary>
    ''' Событие на изменение подраздела
    ''' </summary>
    ''' <param name="Podrazdel">Номер подраздела</param>
    Public Event PodrazdelChecked(Podrazdel As Byte)
    Public Sub ping_PodrazdelChecked(Podrazdel As Byte)
        RaiseEvent PodrazdelChecked(Podrazdel)
    End Sub
    ''' <summary>
    ''' Событие на инициализацию элементов Страницы RAZDEL_About_General
    ''' </summary>
    Public Event FSRazdelAboutInit()
    Public Sub ping_FSRazdelAboutInit()
        RaiseEvent FSRazdelAboutInit()
    End Sub
    ''' <summary>
    ''' Событие на запуск процесса открытия настроек. (При щелчке по кнопке или звонку при добавлении в друзья)
    ''' </summary>
    Public Event FSBeginLoadOptionPR(Podrazdel As String, Menu As String)
    ''' <summary>
    ''' Both arguments default to empty strings, so callers can ask for the settings view without
    ''' choosing a subsection or a menu.
    ''' </summary>
    Public Sub ping_FSBeginLoadOptionPR(Optional Podrazdel As String = "", Optional Menu As String = "")
        RaiseEvent FSBeginLoadOptionPR(Podrazdel, Menu)
    End Sub
    ''' <summary>
    ''' Событие на добавление в друзья при открытие настроек
    ''' </summary>
    Public Event FSOptionFriendAdd(obj As Object)
    Public Sub ping_FSOptionFriendAdd(obj As Object)
        RaiseEvent FSOptionFriendAdd(obj)
    End Sub
    ''' <summary>
    ''' Событие на удаление из друзей(при открытие настроек)
    ''' </summary>
    Public Event FSOptionFriendDelete(obj As Object)
    Public Sub ping_FSOptionFriendDelete(obj As Object)
        RaiseEvent FSOptionFriendDelete(obj)
    End Sub

    Public Structure GlobalAboutMenuStructure
        Public Podrazdel, NameMenu As String
        Public IsUnique As Boolean
        Public Privilegies As Byte
    End Structure
    Public Structure GlobalPodrazdelStructure
        Public Razdel As Byte
        Public NamePR As String
        Public Number As Byte
        Public Descr As String
        Public IsUnique As Boolean
        Public Privilegies As Byte
    End Structure
    Public GlobalPodrazdelPrewiewCount As Integer, GlobalRazdelAnimsStatus As Boolean = False
    Public GlobalPodrazdelsData As List(Of GlobalPodrazdelStructure)
    Public GlobalAboutMenusData As List(Of GlobalAboutMenuStructure)
    Public GlobalMainWindow As MainWindow
    Public GlobalDownMessageEl As DownEl
    Public GlobalMessageEl As MessageVisioEl
    Public GlobalStatusPanelEl As El_StatusPanel
    Public GlobalMenuPanelEl As MenuPanelEl
    Public GlobalImageShowerEl As El_ImageShower
    Public GlobalAddMaterialMenuEl As A_LC_AddMaterials
    Public GlobalMainGrid As Grid
    'Set by MainWindow: loading indicators of a section and of a material (True shows, False hides),
    'and the refresh of the blocks that depend on the login
    Public gif_RazdelLoading, gif_ElementLoading As Action(Of Boolean)
    Public ChangeAutorisationBlocks As Action
    Public UserClient As New ClientVisio
    Public Console As ConsoleControl
    Public UserAvatar As String, Version As String, ServerFS As String
    Public GlobalColor As Byte = 1
    Public GlobalUpdIDNumber As Integer = 0
    Public Title_WindowSize As Boolean = False
    Public GlobalStatusCenterFS As Boolean = False, GlobalOptionRazdelStatusShow As Boolean = False
    Public GlobalRPM As GlobalRPMStructure
    Public GlobalOptionPodrazdel As String = "", GlobalOptionPodrazdelMenu As String = "", GlobalOptionMenuParameters As String = "", GlobalSortSelected As String = "ДИ+", GlobalIDToChatting As String = ""
    Public GlobalFeedbackLastTime As Double = 0
    Public VersionsAll As Concurrent.ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Accepts a menu name written wholly in Cyrillic or wholly in Latin letters, each allowed with
    ''' digits, underscore, ampersand, apostrophe, pipe, parentheses, hyphen and whitespace. "Rock
    ''' 2000" and "Рок (80-е)" match, while "Rock Рок" mixes scripts and fails. An empty string
    ''' fails because both alternatives need at least one character.
    ''' </summary>
    Public RegexMenuString As String = "(^[а-яА-ЯёЁ_&'0-9\|\(\)\-\s]+$)|(^[a-zA-Z_&'0-9\|\(\)\-\s]+$)"

    ''' <summary>
    ''' Turns a byte count into a string with a Russian unit, choosing the unit from the magnitude
    ''' and rounding to that unit's digit count. The number is concatenated with the current
    ''' culture's formatting, not ICult.
    ''' </summary>
    Public Function getStringFromByte(ByteCount As Double, Optional RDigitKb As Byte = 1, Optional RDigitMb As Byte = 2, Optional RDigitGb As Byte = 2, Optional RDigitTb As Byte = 3, Optional RDigitPb As Byte = 4) As String
        Select Case ByteCount
            Case < 1024
                Return ByteCount & " Байт"
            ' Each boundary is 1023 of the previous unit rather than 1024. For example, 1,048,000
            ' bytes is not below 1023*1024 = 1,047,552, so it is shown as 1048000/1048576 ≈
            ' 0.9994, which rounds to two digits as "1 Мб". Below 1024 the raw count is printed
            ' unrounded.
            Case < 1023 * 1024
                Return Math.Round(ByteCount / 1024, RDigitKb) & " Кб"
            Case < 1023 * 1024 * 1024
                Return Math.Round(ByteCount / 1024 / 1024, RDigitMb) & " Мб"
            ' CDbl moves the product into Double. The Integer product 1023*1024*1024 still fits,
            ' but one more multiplication by 1024 in Integer would overflow.
            Case < 1023 * 1024 * 1024 * CDbl(1024)
                Return Math.Round(ByteCount / 1024 / 1024 / 1024, RDigitGb) & " Гб"
            Case < 1023 * 1024 * 1024 * CDbl(1024) * 1024
                Return Math.Round(ByteCount / 1024 / 1024 / 1024 / 1024, RDigitTb) & " Тб"
            Case Else
                Return Math.Round(ByteCount / 1024 / 1024 / 1024 / 1024 / 1024, RDigitPb) & " Пб"
        End Select
    End Function
    ''' <summary>
    ''' Получить размер в байтах из размера в виде строки
    ''' </summary>
    Public Function getByteFromString(NameSize As String) As Double
        ' Expects a number and a unit separated by whitespace, so "2 Кб" gives 2 * 1024 = 2048.
        ' Fewer than two parts, or a non-numeric first part, gives 0. Number parsing follows the
        ' current culture.
        Dim splt = NameSize.Split()
        If splt.Length < 2 Then Return 0
        If Not IsNumeric(splt(0)) Then Return 0
        ' The unit is matched case-insensitively by the first letter of the Cyrillic unit names
        ' that getStringFromByte writes. A Latin unit such as "KB" matches none of them and
        ' returns 0.
        If splt(1).ToLower.StartsWith("б") Then Return CType(splt(0), Double)
        If splt(1).ToLower.StartsWith("к") Then Return CType(splt(0), Double) * 1024
        If splt(1).ToLower.StartsWith("м") Then Return CType(splt(0), Double) * 1024 * 1024
        If splt(1).ToLower.StartsWith("г") Then Return CType(splt(0), Double) * 1024 * 1024 * 1024
        If splt(1).ToLower.StartsWith("т") Then Return CType(splt(0), Double) * 1024 * 1024 * 1024 * 1024
        If splt(1).ToLower.StartsWith("п") Then Return CType(splt(0), Double) * 1024 * 1024 * 1024 * 1024 * 1024
        Return 0
    End Function
    ''' <summary>
    ''' Задать сообщению по методу FS - пара Аметист.
    ''' </summary>
    ''' <param name="OldMessage">Сообщение по ссылке, куда записываем в конец</param>
    Public Sub setAMETHYSTMessage(Key As String, Data As String, ByRef OldMessage As String, Optional Separ As Char = ChrW(1))
        ' Puts Separ between pairs but not before the first. Calling with ("R","4") and then
        ' ("P","1") on an empty message yields "R=4" and then "R=4" + ChrW(1) + "P=1". Neither key
        ' nor data is escaped.
        Dim SET_MESSAGE As String = Key & "=" & Data
        If String.IsNullOrEmpty(OldMessage) Then
            OldMessage = SET_MESSAGE
        Else
            OldMessage &= Separ & SET_MESSAGE
        End If
    End Sub
    Public Function RemoveSendChars(inStr As String) As String
        ' Strips character codes 0 to 3 from text. Code 1 is setAMETHYSTMessage's default
        ' separator, so cleaning user text this way keeps it from being read as a pair boundary.
        Return inStr.Replace(Chr(0), "").Replace(Chr(1), "").Replace(Chr(2), "").Replace(Chr(3), "")
    End Function
    ''' <summary>
    ''' Scales the size by the in_size setting divided by 10. With in_size 10 the size is unchanged,
    ''' and with 12 a size of 100 becomes 120. Before Parameters is loaded, the size passes through
    ''' as is.
    ''' </summary>
    Public Function getVSize(OriginalSize As Double) As Double
        'Получить виртуальный размер в байтах
        If Not Parameters Is Nothing Then
            Return OriginalSize * (Parameters("in_size").Value / 10)
        Else
            Return OriginalSize
        End If
    End Function
    Public Function getHSize(OriginalSize As Double) As Double
        'Horizontal size: the same in_size scale as getVSize
        Return getVSize(OriginalSize)
    End Function
    ''' <summary>
    ''' Labels a download link by its host. It checks ServerFS first (treated as a direct link),
    ''' then the srv_ftp setting, then a fixed list of host fragments, and otherwise returns "???".
    ''' Contains runs on the URL as given, so matching is case-sensitive, and Parameters must
    ''' already hold srv_ftp or the lookup throws.
    ''' </summary>
    Public Function getNameHTTP(URL As String) As String
        Dim url_lw = URL.ToLower
        If Not ServerFS Is Nothing Then
            If URL.Contains(ServerFS) Then
                Return "Прямая ссылка"
            End If
        End If
        If URL.Contains(Parameters("srv_ftp").StrValue) Then
            Return "FTP cервер"
        ElseIf URL.Contains("letitbit") Then
            Return "Letitbit"
        ElseIf URL.Contains("dfiles") Then
            Return "Deposit"
        ElseIf URL.Contains("unibytes") Then
            Return "Unibytes"
        ElseIf URL.Contains("turbobit") Then
            Return "Turbobit"
        ElseIf URL.Contains("narod") Then
            Return "Народ"
        End If
        Return "???"
    End Function
    ''' <summary>
    ''' Maps a section number, and optionally a subsection within it, to a display name, where
    ''' subsection 0 means the section itself; for example, (4, 1) gives "Фильмы". Unknown pairs,
    ''' section 3 and any non-zero subsection of section 8 return "". Section 9 returns "FS"
    ''' whatever the subsection.
    ''' </summary>
    Public Function getNameRorPR(RazdelNum As Byte, Optional PodrazdelNum As Byte = 0) As String
        Select Case RazdelNum
            Case 0
                If PodrazdelNum = 0 Then Return "System"
                Select Case PodrazdelNum
                    Case 1
                        Return "UPD"
                End Select
            Case 1
                If PodrazdelNum = 0 Then Return "Music"
                Select Case PodrazdelNum
                    Case 2
                        Return "Lossless"
                End Select
            Case 2
                If PodrazdelNum = 0 Then Return "Books"
                Select Case PodrazdelNum
                    Case 3
                        Return "Юмор"
                End Select
            Case 3
            Case 4
                If PodrazdelNum = 0 Then Return "X-Files"
                Select Case PodrazdelNum
                    Case 1
                        Return "Фильмы"
                    Case 2
                        Return "Мультфильмы"
                    Case 4
                        Return "Видеошаблоны"
                    Case 5
                        Return "Стоковое видео"
                End Select
            Case 5
                If PodrazdelNum = 0 Then Return "Soft"
                Select Case PodrazdelNum
                    Case 1
                        Return "Программы"
                    Case 2
                        Return "Образы систем"
                End Select
            Case 6
                If PodrazdelNum = 0 Then Return "Picture"
                Select Case PodrazdelNum
                    Case 1
                        Return "Изображения"
                    Case 2
                        Return "Графика"
                    Case 3
                        Return "3D модели"
                    Case 4
                        Return "Анимации"
                    Case 5
                        Return "Аватарки"
                End Select
            Case 7
                If PodrazdelNum = 0 Then Return "Games"
                Select Case PodrazdelNum
                    Case 1
                        Return "Игры на ПК"
                    Case 2
                        Return "Приставки"
                End Select
            Case 8
                If PodrazdelNum = 0 Then Return "About"
            Case 9
                Return "FS"
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Reverses getNameRorPR for sections 1, 2 and 4 to 8. An empty Podrazdel returns the section
    ''' number; otherwise it returns the subsection number within that section, so ("X-Files","")
    ''' gives 4 and ("X-Files","Фильмы") gives 1. Anything unmatched, including "Design", "System"
    ''' and "FS", returns 255, which callers must treat as not found.
    ''' </summary>
    Public Function getNumRorPR(Razdel As String, Optional Podrazdel As String = "") As Byte
        Select Case Razdel
            Case "Music"
                Select Case Podrazdel
                    Case ""
                        Return 1
                    Case "Lossless"
                        Return 2
                End Select

            Case "Books"
                Select Case Podrazdel
                    Case ""
                        Return 2
                    Case "Юмор"
                        Return 3
                End Select
            Case "Design"
            Case "X-Files"
                Select Case Podrazdel
                    Case ""
                        Return 4
                    Case "Фильмы"
                        Return 1
                    Case "Мультфильмы"
                        Return 2
                    Case "Видеошаблоны"
                        Return 4
                    Case "Стоковое видео"
                        Return 5
                End Select

            Case "Soft"
                Select Case Podrazdel
                    Case ""
                        Return 5
                    Case "Программы"
                        Return 1
                    Case "Образы систем"
                        Return 2
                End Select
            Case "Picture"

                Select Case Podrazdel
                    Case ""
                        Return 6
                    Case "Изображения"
                        Return 1
                    Case "Графика"
                        Return 2
                    Case "3D модели"
                        Return 3
                    Case "Анимации"
                        Return 4
                    Case "Аватарки"
                        Return 5
                End Select
            Case "Games"

                Select Case Podrazdel
                    Case ""
                        Return 7
                    Case "Игры на ПК"
                        Return 1
                    Case "Приставки"
                        Return 2
                End Select
            Case "About"
                If Podrazdel = "" Then Return 8
        End Select
        Return 255
    End Function
    ''' <summary>
    ''' Chooses the rank from the first threshold the points fall below. For example, 450 is not
    ''' below 400 but is below 3000, giving "Разведчик". Negative values get the lowest rank, and
    ''' 5,000,000 or more gets the top one.
    ''' </summary>
    Public Function getRangName(Points As Integer) As String
        Select Case Points
            Case < 50
                Return "Наблюдатель"
            Case < 400
                Return "Новичок"
            Case < 3000
                Return "Разведчик"
            Case < 10000
                Return "Здешний"
            Case < 30000
                Return "Постоялец"
            Case < 100000
                Return "Активист"
            Case < 200000
                Return "Профи"
            Case < 400000
                Return "Эксперт"
            Case < 800000
                Return "Старожил"
            Case < 1750000
                Return "Мудрец"
            Case < 3000000
                Return "Великий"
            Case < 5000000
                Return "Impossible!!!"
            Case Else
                Return ">>>Создатель<<<"
        End Select
    End Function
    Public Function MFS_getMenuGeneralName(Razdel As Byte, Podrazdel As Byte) As String
        ' Keys on the two numbers written one after the other, so section 4 with subsection 1
        ' becomes "41" and returns "Все фильмы". Every other pair gets the generic "Все
        ' материалы".
        Select Case Razdel.ToString & Podrazdel.ToString
            Case "12"
                Return "Все альбомы"
            Case "23"
                Return "Все подряд! :)"
            Case "41"
                Return "Все фильмы"
            Case "42"
                Return "Все мультфильмы"
            Case "51"
                Return "Все программы"
            Case "52"
                Return "Все системы"
            Case "71"
                Return "Все игры на ПК"
        End Select
        Return "Все материалы"
    End Function
    ''' <summary>
    ''' Downloads Url to a fixed temp file, waits for it to finish, and checks its size against the
    ''' HEAD response. Only then does it copy the file to Folder, which CopyFile treats as the
    ''' destination file path. It returns False on a size mismatch or any exception. Calls share the
    ''' temp file, WebDownloaderClient and the AutoResetEvent, so only one download may run at a
    ''' time.
    ''' </summary>
    Public Function DownloadData(ByVal Url As String, ByVal Folder As String, Optional Rewrite As Boolean = True) As Boolean
        'Скачивание файла из веба
        Try
            ' Removing the previous temp file first keeps a stale copy from passing the later
            ' length check if this download writes nothing.
            If FileIO.FileSystem.FileExists(PathOfTempFiles & "System/WebData") Then FileIO.FileSystem.DeleteFile(PathOfTempFiles & "System/WebData")
            ' A HEAD request fetches only the headers, giving the expected size without
            ' downloading the body.
            Dim WebRequestForFileSize = Net.WebRequest.Create(Url)
            WebRequestForFileSize.Method = "HEAD"
            Dim FileSize As Long
            Using webResponse = WebRequestForFileSize.GetResponse
                ' ContentLength is -1 when the server sends no length, and the check below accepts
                ' any size in that case.
                FileSize = webResponse.ContentLength
            End Using
            WebDownloaderClient = New Net.WebClient
            WebDownloaderClient.Headers.Add("user-agent", WebClientHeader)
            WebDownloaderClient.DownloadFileAsync(New Uri(Url), PathOfTempFiles & "System/WebData")
            ' Call this method from a worker thread. WebClient delivers the completion through the
            ' synchronization context captured by DownloadFileAsync, which on the UI thread would
            ' need the very thread that is blocked here.
            WebClientComplitedAutoReset.WaitOne()
            WebDownloaderClient.Dispose()
            ' A failed or partial download leaves a shorter file or none at all. For example, if
            ' HEAD reports 5000 bytes and 4096 arrived, nothing is copied. Reading Length for a
            ' missing file throws and lands in the Catch.
            If FileSize < 0 OrElse FileIO.FileSystem.GetFileInfo(PathOfTempFiles & "System/WebData").Length = FileSize Then
                ' With Rewrite False, an existing destination makes CopyFile throw, so the method
                ' returns False.
                FileIO.FileSystem.CopyFile(PathOfTempFiles & "System/WebData", Folder, Rewrite)
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses CRLF-separated lines of the form "name = value" into a thread-safe dictionary,
    ''' trimming both sides. For example, "Client = 1.2" gives key "Client" and value "1.2". Blank
    ''' lines are skipped, and the first occurrence of a key wins.
    ''' </summary>
    Public Function getDataVersions(Data As String) As Concurrent.ConcurrentDictionary(Of String, String)
        Try
            Dim NewVersions As New Concurrent.ConcurrentDictionary(Of String, String)
            For Each sp In Split(Data, vbCrLf)
                If Not String.IsNullOrEmpty(sp.Trim) Then
                    ' A non-blank line without " = " has no second part, so the index throws. The
                    ' Catch then returns an empty dictionary for the whole input, not just that
                    ' line.
                    If Not NewVersions.ContainsKey(Split(sp, " = ")(0)) Then NewVersions.TryAdd(Split(sp, " = ")(0).Trim, Split(sp, " = ")(1).Trim)
                End If
            Next
            Return NewVersions
        Catch ex As Exception
            Return New Concurrent.ConcurrentDictionary(Of String, String)
        End Try
    End Function
    ''' <summary>
    ''' Tracks where the user is: section, subsection, menu, the About subsection and menu, and the
    ''' open material. UpdatePath does not read AbPodrazdel or AbMenu.
    ''' </summary>
    Public Structure GlobalRPMStructure
        Dim Razdel, Podrazdel As Byte, Menu As String, AbPodrazdel As String, AbMenu As String, MaterialID As Integer, MaterialName As String
        ''' <summary>
        ''' Builds the breadcrumb in the main window's Top_Path step by step and stops early:
        ''' section 0 clears it, and subsection 0 shows only the section. For example, Razdel 4,
        ''' Podrazdel 1, Menu "Все фильмы", MaterialID 0 and page 3 give "Раздел X-FILES &gt;&gt;
        ''' подраздел [Фильмы] &gt;&gt; Все фильмы - Страница 3". It touches WPF elements, so it
        ''' must run on the UI thread.
        ''' </summary>
        Public Sub UpdatePath()
            Dim p_path As String = ""
            If Razdel = 0 Then
                CType(My.Application.MainWindow, MainWindow).Top_Path.Text = p_path : Exit Sub
            End If
            p_path = "Раздел " & getNameRorPR(Razdel, 0).ToUpper
            If Podrazdel = 0 Then CType(My.Application.MainWindow, MainWindow).Top_Path.Text = p_path : Exit Sub
            ' Section 9 has no named subsections, since getNameRorPR returns "FS" for all of them,
            ' so the subsection part is left out.
            If Not Razdel = 9 Then p_path &= " >> подраздел [" & getNameRorPR(Razdel, Podrazdel) & "]"
            ' The menu and page appear only while no material is open. General lists, favourites,
            ' own materials and search results are named as they are; the Программы subsection
            ' calls its menu a category, and all other subsections call it a genre.
            If Not String.IsNullOrEmpty(Menu) And MaterialID = 0 Then
                If Menu.Contains("Все ") OrElse Menu = "Избранное" OrElse Menu = "Мои материалы" OrElse Menu = "Результаты поиска" Then
                    p_path &= " >> " & Menu & " - Страница " & CType(My.Application.MainWindow, MainWindow).Razdel_StackTopPagesEl.Page
                ElseIf getNameRorPR(Razdel, Podrazdel) = "Программы" Then
                    p_path &= " >> Категория [" & Menu & "] - Страница " & CType(My.Application.MainWindow, MainWindow).Razdel_StackTopPagesEl.Page
                Else
                    p_path &= " >> Жанр [" & Menu & "] - Страница " & CType(My.Application.MainWindow, MainWindow).Razdel_StackTopPagesEl.Page
                End If
            End If
            ' An open material adds its name in place of the menu and page part.
            If Not MaterialID = 0 Then p_path &= " >> " & MaterialName
            CType(My.Application.MainWindow, MainWindow).Top_Path.Text = p_path
        End Sub
    End Structure
    ''' <summary>
    ''' Sends the current section, subsection, menu and page to the server as R, P, M and S pairs,
    ''' but only when the conn_sendstep setting is 1. It returns True once the message is handed to
    ''' UserClient. It returns False when sending is disabled or on any exception, including a
    ''' missing setting.
    ''' </summary>
    Public Function statiscticSend_Go(sendRazdel As String, sendPodrazdel As String, sendMenu As String, sendPage As String) As Boolean
        'Отправка статистики на сервер
        Try
            If Parameters("conn_sendstep").Value = 1 Then
                Dim SENDSTATS As String = ""
                setAMETHYSTMessage("R", sendRazdel, SENDSTATS)
                setAMETHYSTMessage("P", sendPodrazdel, SENDSTATS)
                setAMETHYSTMessage("M", sendMenu, SENDSTATS)
                setAMETHYSTMessage("S", sendPage, SENDSTATS)

                UserClient.SendData("go", SENDSTATS)
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
#Region "Animation Visio Interface"
    ''' <summary>
    ''' Fades an element to transparent over HTime seconds and then applies VisibilityAfter. A
    ''' StartOpacity of -1 means start from the current opacity, and any other value restarts the
    ''' fade from that value. An element already at 0 with no start value just gets the visibility,
    ''' with no animation.
    ''' </summary>
    Public Sub A_HideUI(HidingUI As UIElement, HTime As Double, Optional VisibilityAfter As Visibility = Visibility.Collapsed, Optional StartOpacity As Double = -1d)
        'Анимированное скрытие элемента
        If HidingUI.Opacity = 0 And StartOpacity = -1d Then HidingUI.Visibility = VisibilityAfter : Exit Sub
        Dim STab As DoubleAnimation
        If StartOpacity <> -1d Then
            STab = New DoubleAnimation(StartOpacity, 0d, TimeSpan.FromSeconds(HTime), FillBehavior.Stop)
        Else
            ' Reading Opacity returns the animated value while another opacity animation runs, so
            ' an interrupted fade continues from where it visibly is.
            STab = New DoubleAnimation(HidingUI.Opacity, 0d, TimeSpan.FromSeconds(HTime), FillBehavior.Stop)
        End If

        ' The visibility change waits for the fade to end. With FillBehavior.Stop the animation
        ' then releases the property, and the base value set below shows.
        AddHandler STab.Completed, Sub() HidingUI.Visibility = VisibilityAfter
        ' Setting the base value to 0 before BeginAnimation keeps the element transparent after
        ' the animation stops; the animation masks that value while it runs.
        HidingUI.Opacity = 0
        HidingUI.BeginAnimation(UIElement.OpacityProperty, STab)
    End Sub
    ''' <summary>
    ''' Same fade as the overload above, shaped by EasingFunc.
    ''' </summary>
    Public Sub A_HideUI(HidingUI As UIElement, HTime As Double, EasingFunc As IEasingFunction, Optional VisibilityAfter As Visibility = Visibility.Collapsed, Optional StartOpacity As Double = -1d)
        'Анимированное скрытие элемента
        If HidingUI.Opacity = 0 And StartOpacity = -1d Then HidingUI.Visibility = VisibilityAfter : Exit Sub
        Dim STab As DoubleAnimation
        If StartOpacity <> -1d Then
            STab = New DoubleAnimation(StartOpacity, 0d, TimeSpan.FromSeconds(HTime), FillBehavior.Stop) With {.EasingFunction = EasingFunc}
        Else
            STab = New DoubleAnimation(HidingUI.Opacity, 0d, TimeSpan.FromSeconds(HTime), FillBehavior.Stop) With {.EasingFunction = EasingFunc}
        End If

        AddHandler STab.Completed, Sub() HidingUI.Visibility = VisibilityAfter
        HidingUI.Opacity = 0
        HidingUI.BeginAnimation(UIElement.OpacityProperty, STab)
    End Sub
    ''' <summary>
    ''' Collapses a ScaleTransform vertically to 0 over HTime seconds, in the same
    ''' set-base-value-then-animate order. With StartCompress -1 it starts from the current ScaleY
    ''' and does nothing if that is already 0. Visibility is left unchanged.
    ''' </summary>
    Public Sub A_HideWithCompressYUI(SC As ScaleTransform, HTime As Double, Optional StartCompress As Double = -1d)
        'Анимированное сворачивание и сокрытие элемента по вертикали
        If SC.ScaleY = 0 And StartCompress = -1d Then Exit Sub
        Dim STab As DoubleAnimation
        If StartCompress <> -1d Then
            STab = New DoubleAnimation(StartCompress, 0d, TimeSpan.FromSeconds(HTime), FillBehavior.Stop)
        Else
            STab = New DoubleAnimation(SC.ScaleY, 0d, TimeSpan.FromSeconds(HTime), FillBehavior.Stop)
        End If
        SC.ScaleY = 0
        SC.BeginAnimation(ScaleTransform.ScaleYProperty, STab)
    End Sub
    ''' <summary>
    ''' Makes the element visible first so the fade-in can be seen, then animates opacity to 1. An
    ''' element that is already opaque, with no StartOpacity given, needs no animation.
    ''' </summary>
    Public Sub A_ShowUI(ShowingUI As UIElement, STime As Double, Optional StartOpacity As Double = -1d)
        'Анимированное отображение элемента
        ShowingUI.Visibility = Visibility.Visible
        If ShowingUI.Opacity = 1 And StartOpacity = -1 Then Exit Sub
        If StartOpacity <> -1 Then
            ShowingUI.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(StartOpacity, 1d, TimeSpan.FromSeconds(STime), FillBehavior.Stop))
        Else
            ShowingUI.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(ShowingUI.Opacity, 1d, TimeSpan.FromSeconds(STime), FillBehavior.Stop))
        End If
        ' Setting the base value after BeginAnimation works the same as setting it before: the
        ' running animation masks 1 until it stops, and 1 remains afterwards.
        ShowingUI.Opacity = 1d
    End Sub
    ''' <summary>
    ''' Easing variant of A_ShowUI, with the same visibility and base-value order.
    ''' </summary>
    Public Sub A_ShowUI(ShowingUI As UIElement, STime As Double, EasingFunc As IEasingFunction, Optional StartOpacity As Double = -1d)
        'Анимированное отображение элемента
        ShowingUI.Visibility = Visibility.Visible
        If ShowingUI.Opacity = 1 And StartOpacity = -1 Then Exit Sub
        If StartOpacity <> -1 Then
            ShowingUI.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(StartOpacity, 1d, TimeSpan.FromSeconds(STime), FillBehavior.Stop) With {.EasingFunction = EasingFunc})
        Else
            ShowingUI.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(ShowingUI.Opacity, 1d, TimeSpan.FromSeconds(STime), FillBehavior.Stop) With {.EasingFunction = EasingFunc})
        End If
        ShowingUI.Opacity = 1d
    End Sub
    ''' <summary>
    ''' Expands a ScaleTransform vertically to 1, mirroring A_HideWithCompressYUI. If ScaleY is
    ''' already 1 and no StartCompress is given, it returns at once.
    ''' </summary>
    Public Sub A_ShowWithCompressYUI(SC As ScaleTransform, HTime As Double, Optional StartCompress As Double = -1d)
        'Анимированное разворачивание и отображение элемента по вертикали
        If SC.ScaleY = 1 And StartCompress = -1d Then Exit Sub
        Dim STab As DoubleAnimation
        If StartCompress <> -1d Then
            STab = New DoubleAnimation(StartCompress, 1d, TimeSpan.FromSeconds(HTime), FillBehavior.Stop)
        Else
            STab = New DoubleAnimation(SC.ScaleY, 1d, TimeSpan.FromSeconds(HTime), FillBehavior.Stop)
        End If
        SC.ScaleY = 1
        SC.BeginAnimation(ScaleTransform.ScaleYProperty, STab)
    End Sub
    ''' <summary>
    ''' Fades HidingUI out and only then fades ShowingUI in from 0, so the two never show at the
    ''' same time. If HidingUI is already transparent, the fade-in starts immediately.
    ''' </summary>
    Public Sub A_ShowAfterHideUI(HidingUI As UIElement, ShowingUI As UIElement, HTime As Double, STime As Double)
        'Анимированное отображение элемента после скрытия другого
        If HidingUI.Opacity = 0 Then
            ' Hidden, unlike Collapsed, keeps the element's layout space, so surrounding content
            ' does not shift during the swap.
            HidingUI.Visibility = Visibility.Hidden
            ShowingUI.Opacity = 1
            ShowingUI.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(0d, 1d, TimeSpan.FromSeconds(STime), FillBehavior.Stop))
            ShowingUI.Visibility = Visibility.Visible
        Else
            Dim HTab As DoubleAnimation = New DoubleAnimation(HidingUI.Opacity, 0d, TimeSpan.FromSeconds(HTime), FillBehavior.Stop)
            AddHandler HTab.Completed, Sub()
                                           HidingUI.Visibility = Visibility.Hidden
                                           ShowingUI.Opacity = 1
                                           ShowingUI.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(0d, 1d, TimeSpan.FromSeconds(STime), FillBehavior.Stop))
                                           ShowingUI.Visibility = Visibility.Visible
                                       End Sub
            HidingUI.Opacity = 0
            HidingUI.BeginAnimation(UIElement.OpacityProperty, HTab)
        End If
    End Sub
    ''' <summary>
    ''' Animates to any opacity. A value of 0 fades out and then applies VisibilityIfHide, and a
    ''' positive value makes the element visible and fades to that value. A negative NewOpacity
    ''' matches neither branch and does nothing.
    ''' </summary>
    Public Sub A_OpacityUI(AnimUI As UIElement, AnimTime As Double, NewOpacity As Double, Optional VisibilityIfHide As Visibility = Visibility.Collapsed)
        'Анимированное изменение окрасности для Visio Interface
        If NewOpacity = 0 Then
            If AnimUI.Opacity = 0 Then AnimUI.Visibility = VisibilityIfHide : Exit Sub
            Dim Anim As New DoubleAnimation(AnimUI.Opacity, 0d, TimeSpan.FromSeconds(AnimTime), FillBehavior.Stop)
            AddHandler Anim.Completed, Sub()
                                           ' The opacity is checked again when the fade ends
                                           ' because a later call may have raised it in the
                                           ' meantime. Hiding only if it is still 0 keeps the
                                           ' element from that newer call visible.
                                           If AnimUI.Opacity = 0 Then AnimUI.Visibility = VisibilityIfHide
                                       End Sub
            AnimUI.Opacity = 0
            AnimUI.BeginAnimation(UIElement.OpacityProperty, Anim)
        End If
        If NewOpacity > 0 Then
            If Not AnimUI.Visibility = Visibility.Visible Then AnimUI.Visibility = Visibility.Visible
            AnimUI.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(AnimUI.Opacity, NewOpacity, TimeSpan.FromSeconds(AnimTime), FillBehavior.Stop))
            AnimUI.Opacity = NewOpacity
        End If
    End Sub
    ''' <summary>
    ''' Returns a new brush whose color runs from StartColor to EndColor over AnimTime seconds and
    ''' then rests on EndColor, its base value. The caller assigns the brush, for instance to a
    ''' Foreground, to get the flash.
    ''' </summary>
    Public Function A_FlashSolidColorBrushUI(StartColor As Color, EndColor As Color, AnimTime As Double) As SolidColorBrush
        'Мигание в определенном цвете у SolidColorBrush. Обновляет цвет в StartColor на EndColor
        Dim FlashBrush As New SolidColorBrush With {.Color = EndColor}
        Dim ColorAnimation As New ColorAnimation(StartColor, FlashBrush.Color, TimeSpan.FromSeconds(AnimTime), FillBehavior.Stop)
        FlashBrush.BeginAnimation(SolidColorBrush.ColorProperty, ColorAnimation)
        Return FlashBrush
    End Function
    ''' <summary>
    ''' Parses Foreground with BrushConverter, for instance a color string such as "#FF0000", and
    ''' returns its color. A parsed brush that is not a solid color gives black.
    ''' </summary>
    Public Function ConvertForegroundToColor(Foreground As Object) As Color
        Dim converter As New BrushConverter
        Dim foregroundBrush = CType(converter.ConvertFrom(Foreground), Brush)
        If TypeOf foregroundBrush Is SolidColorBrush Then
            Dim FlashBrush As SolidColorBrush = foregroundBrush
            Return FlashBrush.Color
        Else
            Return Colors.Black
        End If
    End Function
#End Region
    ''' <summary>
    ''' Decompresses a GZip file to the same path with ".uf" appended, overwriting any existing
    ''' output. The streams are opened before the Try, so a missing input throws to the caller.
    ''' Corrupt data also propagates, after Finally closes both files, and leaves a partial output.
    ''' </summary>
    Public Sub UncompressFile(ByVal path As String)
        Dim fs As FileStream = File.OpenRead(path)
        Dim outFile As FileStream = File.Create(path & ".uf")
        ' New Byte(4096) declares an upper bound, so the buffer holds 4097 bytes. Each Read
        ' reports how many bytes it filled, only those are written, and the loop ends when Read
        ' returns 0.
        Dim buffer As Byte() = New Byte(4096) {}
        Try
        Using filestream As GZipStream = New GZipStream(fs, CompressionMode.Decompress)
            Dim i = filestream.Read(buffer, 0, buffer.Length)
            Do While i > 0
                outFile.Write(buffer, 0, i)
                i = filestream.Read(buffer, 0, buffer.Length)
            Loop
        End Using
        Finally
        ' The Using block already disposed fs along with the GZipStream, and closing it again is
        ' harmless. Finally still ensures both handles close when decompression throws.
        fs.Close()
        outFile.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Local parameters are kept and the rest go back to ParametersDefault; each non-local key
    ''' must exist in ParametersDefault.
    ''' </summary>
    Public Sub ResetParameters()
        ' Builds a fresh dictionary because changing Parameters while enumerating it would throw.
        ' The reference is swapped only after every key is handled, so a missing default throws
        ' and leaves Parameters untouched.
        Dim newPar As New Dictionary(Of String, ParametersDataStructure)
        For Each pr In Parameters
            If pr.Value.isLocal Then
                newPar.Add(pr.Key, pr.Value)
            Else
                newPar.Add(pr.Key, ParametersDefault.Item(pr.Key))
            End If
        Next
        Parameters = newPar
    End Sub
    Public Sub SaveUserParameters()
        Try
            ' Each parameter becomes an item element whose attributes mirror the structure's
            ' fields, with Boolean values written as true or false. A failure while building the
            ' XML, such as a Nothing string field, is reported as error 10 and leaves the previous
            ' file in place. Console here is the module's ConsoleControl field, not
            ' System.Console, so it must be assigned before a failure can be reported.
            Dim savePD As New XElement("UserParameters", From p In Parameters
                                       Select New XElement("item",
                                            New XAttribute("id", p.Key),
                                            New XAttribute("value", p.Value.Value),
                                            New XAttribute("strvalue", p.Value.StrValue),
                                            New XAttribute("islocal", p.Value.isLocal),
                                            New XAttribute("min", p.Value.Min),
                                            New XAttribute("max", p.Value.Max),
                                            New XAttribute("descr", p.Value.Descr),
                                            New XAttribute("datechanged", p.Value.DateChanged)))
            savePD.Save(PathOfTempFiles & "UserParameters.dat")
        Catch ex As Exception
            Console.WriteConsole("Ошибка 10: Параметры клиента не сохранены! Причина - " & ex.Message, 1, 0)
        End Try
    End Sub
    Public Sub SaveCacheData()
        Try
            ' Same pattern for CacheFiles: written to Cache.dat, with failures reported as error
            ' 11.
            Dim SaveCache As New XElement("Cache", From p In CacheFiles
                                          Select New XElement("item",
                                            New XAttribute("id", p.Key),
                                            New XAttribute("extention", p.Value.Extention),
                                            New XAttribute("sizebyte", p.Value.SizeByte),
                                            New XAttribute("MD5", p.Value.MD5)))
            SaveCache.Save(PathOfTempFiles & "Cache.dat")
        Catch ex As Exception
            Console.WriteConsole("Ошибка 11: Кэш файл не сохранен! Причина - " & ex.Message, 1, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Formats a second count in one of two ways. TypeView 1 gives a clock form, with days in front
    ''' when there are any: 183845 seconds is 2 days, 3 hours, 4 minutes and 5 seconds, shown as
    ''' "2д. 03:04:05". Any other TypeView spells each non-zero part with its Russian word: "2 дня 3
    ''' часа 4 минуты 5 секунд".
    ''' </summary>
    Public Function MFS_GetTimeStringFromSec(SecondsCount As Integer, Optional TypeView As Byte = 0) As String
        'Перевести количество секунд в время
        Dim span As New System.TimeSpan(0, 0, 0, SecondsCount)
        Select Case TypeView
            Case 1
                'Сокращение до дней
                If span.Days > 0 Then
                    Return span.ToString("%d") & "д. " & span.ToString("hh\:mm\:ss")
                Else
                    Return span.ToString("hh\:mm\:ss")
                End If
            Case Else
                Dim outstr As String = ""
                If span.Days > 0 Then outstr &= " " & span.Days & " " & MFS_GetDescrTimeFromNumber(span.Days, 1)
                If span.Hours > 0 Then outstr &= " " & span.Hours & " " & MFS_GetDescrTimeFromNumber(span.Hours, 2)
                If span.Minutes > 0 Then outstr &= " " & span.Minutes & " " & MFS_GetDescrTimeFromNumber(span.Minutes, 3)
                If span.Seconds > 0 Then outstr &= " " & span.Seconds & " " & MFS_GetDescrTimeFromNumber(span.Seconds, 4)
                ' Each part was added with a leading space, so the first character is removed. An
                ' input of 0 seconds yields an empty string.
                If Not String.IsNullOrEmpty(outstr) Then outstr = outstr.Remove(0, 1)
                Return outstr
        End Select
    End Function
    ''' <summary>
    ''' Chooses the Russian word form for days (Type 1), hours (2), minutes (3) or seconds (any
    ''' other Type). A Number of 1 takes the singular, 2 to 4 take the second form, and 0 and 5 to
    ''' 20 take the plural.
    ''' </summary>
    Public Function MFS_GetDescrTimeFromNumber(Number As Integer, Type As Integer) As String
        'Получить тип времени
        Dim result As String = ""
        Select Case Number
            Case 0
                Select Case Type
                    Case 1
                        result = "дней"
                    Case 2
                        result = "часов"
                    Case 3
                        result = "минут"
                    Case Else
                        result = "секунд"
                End Select
            Case 1
                Select Case Type
                    Case 1
                        result = "день"
                    Case 2
                        result = "час"
                    Case 3
                        result = "минута"
                    Case Else
                        result = "секунда"
                End Select
            Case Is <= 4
                Select Case Type
                    Case 1
                        result = "дня"
                    Case 2
                        result = "часа"
                    Case 3
                        result = "минуты"
                    Case Else
                        result = "секунды"
                End Select
            Case Is <= 20
                result = MFS_GetDescrTimeFromNumber(0, Type)
            Case Else
                ' Above 20, only the last digit counts, through a recursive call: 21 → 1 → "день",
                ' 23 → 3 → "дня", and 25 → 5 → plural. 111 and 112 likewise follow their last
                ' digit.
                result = MFS_GetDescrTimeFromNumber(CType((Number Mod 10), Byte), Type)
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Hashes a file in 5 MiB chunks so a large file is never held whole in memory. It returns the
    ''' MD5 as 32 uppercase hexadecimal characters, and an empty file gives the hash of empty input.
    ''' </summary>
    Public Function GetMD5File(filePath As String) As String
        'Получить MD5 файла
        Dim IOBufferSize As Integer = 5242880
        Dim cryptoProvider As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read)
            Dim block As Integer
            Dim IOBuffer(IOBufferSize - 1) As Byte

            Do
                'Read file in IOBuffer-sized chunks.
                block = stream.Read(IOBuffer, 0, IOBufferSize)

                If (block > 0) Then
                    'TransformBlock used for all but the final chunk.
                    cryptoProvider.TransformBlock(IOBuffer, 0, block, IOBuffer, 0)
                End If

            Loop While (block > 0)

            'TransformFinalBlock is used for the final chunk of data.
            'offset is 0, and count is zero, because the final chunk
            'has already been transformed in IOBuffer by TransformBlock above.
            cryptoProvider.TransformFinalBlock(IOBuffer, 0, 0)
        End Using

        Dim hashBytes As Byte() = cryptoProvider.Hash
        ' BitConverter.ToString writes uppercase hex pairs joined by dashes, and removing the
        ' dashes gives the 32-character form.
        Return BitConverter.ToString(hashBytes).Replace("-", [String].Empty)
    End Function
    ''' <summary>
    ''' Получить SHA 256 в виде строки со солью
    ''' </summary>
    Public Function GetSHA256(TextData As String, Optional Salt As String = "") As String
        ' Prepends Salt to the text before UTF-8 encoding, so GetSHA256("b", "a") equals
        ' GetSHA256("ab"). The 32-byte hash is returned as a 44-character Base64 string.
        Dim bytes As Byte() = If(String.IsNullOrEmpty(Salt), Text.Encoding.UTF8.GetBytes(TextData), Text.Encoding.UTF8.GetBytes(Salt & TextData))
        Dim sha As New System.Security.Cryptography.SHA256CryptoServiceProvider()
        Dim hash As Byte() = sha.ComputeHash(bytes)
        Return Convert.ToBase64String(hash)
    End Function
    ''' <summary>
    ''' Hashes the password twice: first plainly, then with a salt built from eight characters taken
    ''' at fixed positions of that first Base64 hash. Every position lies within its 44 characters.
    ''' Because the salt comes from the password alone, equal passwords always give equal results.
    ''' </summary>
    Public Function GetSHA256Password(Password As String) As String
        'Получить SHA256 пароля.
        Dim PasswordSHA256 As String = GetSHA256(Password, "")
        'Получаем соль SHA256:
        Dim Salt As String = PasswordSHA256(3) & PasswordSHA256(6) & PasswordSHA256(19) & PasswordSHA256(33) & PasswordSHA256(40) & PasswordSHA256(15) & PasswordSHA256(2) & PasswordSHA256(41)
        Return GetSHA256(PasswordSHA256, Salt)
    End Function
End Module
