Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Resources

''' <summary>
''' Startup splash window: it does quick setup on the UI thread, then hands the long startup
''' sequence to a thread-pool worker that reaches the UI only through Dispatcher.Invoke. The worker
''' creates the console, fills the settings and command tables with LoadParameters, restores the
''' FFmpeg binaries, sounds and images, checks for a newer client over HTTP and TCP, and finally
''' builds and shows MainWindow before closing itself. MultiloadUPD is the shared download helper
''' for these steps. Key flags set on the UI thread are read by the worker to add a countdown or
''' skip the update check.
''' </summary>
Public Class STARTUP

    ''' <summary>
    ''' Handles AppDomain.AssemblyResolve. For three dependency names it loads the assembly bytes
    ''' from a manifest resource of this executable. For any other name, a missing resource or an
    ''' exception, it returns Nothing, so normal resolution failure goes on. Console is used with ?.
    ''' because this can fire before the worker assigns Console.
    ''' </summary>
    Private Function AppDomain_AssemblyResolve(sender As Object, e As ResolveEventArgs) As Reflection.Assembly
        Try

            ' The double negation reduces to: the requested name contains WpfAnimatedGif, or
            ' ffme.win, or FFmpeg.AutoGen. Any one of the three is enough.
            If Not (Not e.Name.Contains("WpfAnimatedGif") AndAlso Not e.Name.Contains("ffme.win")) OrElse e.Name.Contains("FFmpeg.AutoGen") Then

                ' Keeps the simple name before the first comma of the full display name. E.g. a
                ' request for "WpfAnimatedGif, Version=…, Culture=neutral, …" looks up resource
                ' "TalmeLin.WpfAnimatedGif.dll". Manifest resource names are case-sensitive, so
                ' renaming the embedded file or the root namespace stops resolution.
                Dim resourceName = $"TalmeLin.{e.Name.Split(",")(0)}.dll"

                ' The manifest resources of the running assembly are the ones searched.
                Dim thisAssembly = Reflection.Assembly.GetExecutingAssembly()

                'Get the Stream of the manifest resource.
                Using stream = thisAssembly.GetManifestResourceStream(resourceName)
                    ' Assembly.Load(Byte()) loads the image from memory, so these libraries need
                    ' no file beside the executable. A missing resource is only logged, and
                    ' control falls through to Return Nothing.
                    If stream IsNot Nothing Then Return Reflection.Assembly.Load(ToBytes(stream)) Else Console?.WriteConsole("Критическая ошибка! Не удалось подключить сборку " & resourceName, 0, 0)
                End Using

            End If
        Catch ex As Exception
            Console?.WriteConsole("Критическая ошибка в подключении сборок - " & ex.Message, 0, 0)
        End Try

        ' Nothing tells the runtime that this handler could not supply the assembly.
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the rest of a stream into a byte array. When the stream can seek, its length presizes
    ''' the MemoryStream, and Convert.ToInt32 throws for streams longer than Int32.MaxValue;
    ''' otherwise the MemoryStream grows as needed. The loop ends on the first zero-byte Read, which
    ''' a stream returns only at its end, and the last zero-length Write adds nothing.
    ''' </summary>
    Private Function ToBytes(instance As IO.Stream) As Byte()
        Dim capacity As Int32 = If(instance.CanSeek, Convert.ToInt32(instance.Length), 0)
        Using target As New IO.MemoryStream(capacity)
            ' In VB the bound 4096 gives 4097 elements; each Read asks for up to buffer.Length
            ' bytes.
            Dim buffer(4096) As Byte, bytesRetreived As Int32
            Do
                bytesRetreived = instance.Read(buffer, 0, buffer.Length)
                target.Write(buffer, 0, bytesRetreived)
            Loop While bytesRetreived > 0
            Return target.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Becomes True through the (debug) command-line switch or Left Shift in FSWindows_KeyDown.
    ''' While True, the worker runs a five-second countdown and Escape is honoured.
    ''' </summary>
    Private statusWaitComands As Boolean = False
    ''' <summary>
    ''' Set once by Escape while waiting for commands. The worker reads it just before the automatic
    ''' update step, and True skips that step entirely.
    ''' </summary>
    Private statusUpdateCancel As Boolean = False
    Private LoadID As String
    Private WaitLoadTrigger As New AutoResetEvent(False)

    ''' <summary>
    ''' Starts fully transparent, so the window only appears through the fade-in in Window_Loaded.
    ''' The resolve handler is attached here, before Loaded runs, because Window_Loaded uses
    ''' Unosquare.FFME types, and the handler is set up to supply ffme.win.
    ''' </summary>
    Public Sub New()

        ' Этот вызов требуется конструктором.
        Me.InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Me.Opacity = 0.0
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AppDomain_AssemblyResolve

    End Sub

    ''' <summary>
    ''' Does the quick UI-thread setup, starts the decorative animations, then queues the whole
    ''' startup sequence on the thread pool and returns, so the window keeps responding. Failures in
    ''' the first Try are only reported; the worker still runs.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim startImage As BitmapImage = Nothing
        Try

            ' Clones the culture so that only the decimal separator changes, to "."; the clone is
            ' assigned to the current UI thread.
            Dim infCulture As Globalization.CultureInfo = CType(Globalization.CultureInfo.CurrentCulture.Clone(), Globalization.CultureInfo)
            infCulture.NumberFormat.NumberDecimalSeparator = "."
            Thread.CurrentThread.CurrentCulture = infCulture
            'Запуск проверок предустановленных программ и настроек ===========================================================
            Dim pName As String = Process.GetCurrentProcess().ProcessName
            ' Counts running processes whose name contains this process's name. The current
            ' process always matches, so a count above 1 means another copy is running. E.g. with
            ' one other copy, the second match makes counter 2 and leads to the message and Close.
            Dim counter As Integer = 0
            For Each p As Process In Process.GetProcesses
                If p.ProcessName.Contains(pName) Then
                    ' Increments counter by one for each matching process.
                    Math.Max(Interlocked.Increment(counter), counter - 1)
                    If counter > 1 Then
                        MessageBox.Show("Уже запущена одна копия программы!" & vbNewLine & "Дальнейшее выполнение будет остановлено.", "FS Visio v" & My.Application.Info.Version.ToString, MessageBoxButton.OK, MessageBoxImage.Error)
                        Me.Close()
                    End If
                End If
            Next
            ' Keyboard focus lets FSWindows_KeyDown receive the Shift and Escape presses.
            Me.Focus()
            ' Seeds Rnd from the system timer, so each start can show a different picture.
            Randomize()

            ' Rnd() is in [0,1), so Rnd()*7+1 is in [1,8), and CInt rounds it to a whole number
            ' from 1 to 8. E.g. 0.05 gives 1.35, which becomes 1; 0.95 gives 7.65, which becomes
            ' 8. The pack URI names the embedded image with that number.
            Dim img As New Uri("/TalmeLin;component/Images/Startup/" & CInt(Rnd() * 7 + 1) & ".jpg", UriKind.RelativeOrAbsolute)
            startImage = New BitmapImage(img)
            ' The same BitmapImage feeds the preview image, the window background brush and,
            ' later, the worker's colour sampling.
            ImageTEST.Source = startImage
            FonImage.Fill = New ImageBrush(startImage)

            ' Minor and Build are joined with no dot between them. E.g. version parts 1, 2, 3, 4
            ' give "1.23а r4".
            Version = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & My.Application.Info.Version.Build & "а r" & My.Application.Info.Version.Revision
            Text_Version.Text = "Версия " & Version

            ' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one. FFME is pointed at the
            ' FFmpeg folder that matches the process bitness, and only the label for the running
            ' platform stays visible. The integrity check in the worker repopulates exactly this
            ' folder.
            If IntPtr.Size = 4 Then
                Unosquare.FFME.Library.FFmpegDirectory = PathOfTempFiles & "System\ffmpeg-32"
                TPlatforn64.Visibility = Visibility.Collapsed
            Else
                Unosquare.FFME.Library.FFmpegDirectory = PathOfTempFiles & "System\ffmpeg-64"
                TPlatforn32.Visibility = Visibility.Collapsed
            End If

            ' Fades from the constructor's opacity of 0 to 1 over 0.3 s.
            Me.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(1.0, TimeSpan.FromSeconds(0.3)))

            ' Status line text shown before the worker starts reporting its steps.
            Text_LoadStatus.Text = "Подождите ;)"

        Catch ex As Exception
            MsgBox("Базовая инициализация не завершена. Причина: " & vbNewLine & ex.Message)
        End Try

        Timer_1s.Start()

        ' These colour animations repeat forever with AutoReverse, 2 s in each direction. They run
        ' outside the Try. The XAML foregrounds must therefore be a RadialGradientBrush for
        ' Text_FS and LinearGradientBrushes for Text_Visio and Text_Version, each with at least
        ' two gradient stops; otherwise the DirectCast or the index throws from the Loaded
        ' handler.
        Dim colorAnim As New ColorAnimation() With {.From = Color.FromRgb(150, 150, 150), .To = Colors.White, .RepeatBehavior = RepeatBehavior.Forever, .AutoReverse = True, .Duration = TimeSpan.FromSeconds(2)}
        DirectCast(Text_FS.Foreground, RadialGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, colorAnim)
        colorAnim = New ColorAnimation() With {.From = Color.FromRgb(100, 100, 100), .To = Color.FromRgb(220, 220, 220), .RepeatBehavior = RepeatBehavior.Forever, .AutoReverse = True, .Duration = TimeSpan.FromSeconds(2)}
        DirectCast(Text_FS.Foreground, RadialGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, colorAnim)

        colorAnim = New ColorAnimation() With {.From = Color.FromRgb(128, 233, 255), .To = Colors.White, .RepeatBehavior = RepeatBehavior.Forever, .AutoReverse = True, .Duration = TimeSpan.FromSeconds(2)}
        DirectCast(Text_Visio.Foreground, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, colorAnim)
        ' One ColorAnimation instance drives the matching stop on both texts, so they change
        ' colour in step.
        DirectCast(Text_Version.Foreground, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, colorAnim)

        colorAnim = New ColorAnimation() With {.From = Color.FromRgb(0, 63, 255), .To = Color.FromRgb(128, 233, 255), .RepeatBehavior = RepeatBehavior.Forever, .AutoReverse = True, .Duration = TimeSpan.FromSeconds(2)}
        DirectCast(Text_Visio.Foreground, LinearGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, colorAnim)
        DirectCast(Text_Version.Foreground, LinearGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, colorAnim)

        ' From here on everything runs on a thread-pool thread. Each UI access goes through
        ' Dispatcher.Invoke, which blocks until the UI thread has run the delegate. The steps
        ' therefore keep their written order, and values assigned inside delegates are visible
        ' afterwards. Failure paths either close the window and Exit Sub, or show a message and
        ' End the process.
        ThreadPool.QueueUserWorkItem(
            Sub()

                Dim getImg As System.Drawing.Bitmap = Nothing
                Using RamImg As New MemoryStream
                    ' The BitmapImage belongs to the UI thread, so it is encoded to BMP inside
                    ' Invoke. A System.Drawing.Bitmap read from a stream needs that stream kept
                    ' alive, so New Bitmap(tmpImg) makes a copy that stays valid after tmpImg and
                    ' RamImg are disposed.
                    Me.Dispatcher.Invoke(
                        Sub()
                            Dim encoder As New BmpBitmapEncoder
                            encoder.Frames.Add(BitmapFrame.Create(startImage))
                            encoder.Save(RamImg)
                            RamImg.Position = 0
                            Using tmpImg As New System.Drawing.Bitmap(RamImg)
                                getImg = New System.Drawing.Bitmap(tmpImg)
                            End Using
                        End Sub)
                End Using

                '=== Цветовая анимация фона ====================================================
                Dim X, R, G, B, counter As Integer
                ' Samples a grid of pixels, every 20th row and every 16th column, summing each
                ' channel and counting the samples. E.g. a 1920×1080 image gives 54 rows × 120
                ' columns = 6480 samples.
                For i = 0 To getImg.Height - 1 Step 20
                    For ii = 0 To getImg.Width - 1 Step 16
                        R = R + getImg.GetPixel(ii, i).R
                        G = G + getImg.GetPixel(ii, i).G
                        B = B + getImg.GetPixel(ii, i).B
                        X = X + (getImg.GetPixel(ii, i).R + getImg.GetPixel(ii, i).G + getImg.GetPixel(ii, i).B)
                        counter = counter + 1
                    Next
                Next
                ' Each sum is divided by the sample count and then by 3, so each channel ends
                ' between 0 and 85. E.g. an R sum of 648000 over 6480 samples gives 100, then 33.
                ' The > 0 guards mean an image with no samples (counter 0) never divides. Values
                ' of 85 or less also keep every 255 − value below at 170 or more, so the result
                ' fits the Byte variables.
                If R > 0 Then R = R \ counter \ 3
                If G > 0 Then G = G \ counter \ 3
                If B > 0 Then B = B \ counter \ 3
                If X > 0 Then X = X \ counter \ 3

                Dim a1, a2, a3, b1, b2, b3 As Byte
                ' Picks the dominant channel. Red wins if it is strictly above both others, then
                ' green the same way; otherwise the blue branch runs, and it also takes ties such
                ' as R = G = B. Colour b sets the dominant channel to 30 and the others to 255
                ' minus their averages; colour a uses 125 for the dominant channel. E.g. R=33,
                ' G=10, B=5 gives b = (30, 245, 250), and because B > G is false, a = (125, 20,
                ' 250).
                If R > B And R > G Then
                    b1 = 30
                    b2 = 255 - G
                    b3 = 255 - B
                    ' In a single-line If, all colon-separated statements before Else belong to
                    ' Then, and all after Else belong to Else, so each branch sets all three of
                    ' a1, a2 and a3.
                    If B > G Then a1 = 125 : a2 = 255 - G : a3 = 20 Else a1 = 125 : a2 = 20 : a3 = 255 - B

                ElseIf G > B And G > R Then
                    b1 = 255 - R
                    b2 = 30
                    b3 = 255 - B
                    If B > R Then a1 = 255 - R : a2 = 125 : a3 = 20 Else a1 = 20 : a2 = 125 : a3 = 255 - B

                Else
                    b1 = 255 - R
                    b2 = 255 - G
                    b3 = 30
                    If G > R Then a1 = 255 - R : a2 = 20 : a3 = 125 Else a1 = 20 : a2 = 255 - G : a3 = 125

                End If

                ' The two gradient stops of Text_Load animate between a and b in opposite
                ' directions over 4 s, so the two ends of the gradient trade colours and back,
                ' forever.
                Me.Dispatcher.Invoke(
                Sub()

                    colorAnim = New ColorAnimation() With {.From = Color.FromRgb(a1, a2, a3), .To = Color.FromRgb(b1, b2, b3), .RepeatBehavior = RepeatBehavior.Forever, .AutoReverse = True, .Duration = TimeSpan.FromSeconds(4)}
                    DirectCast(Text_Load.Foreground, LinearGradientBrush).GradientStops(0).BeginAnimation(GradientStop.ColorProperty, colorAnim)
                    colorAnim = New ColorAnimation() With {.From = Color.FromRgb(b1, b2, b3), .To = Color.FromRgb(a1, a2, a3), .RepeatBehavior = RepeatBehavior.Forever, .AutoReverse = True, .Duration = TimeSpan.FromSeconds(4)}
                    DirectCast(Text_Load.Foreground, LinearGradientBrush).GradientStops(1).BeginAnimation(GradientStop.ColorProperty, colorAnim)

                End Sub)
                '================================================================================================

                Me.Dispatcher.Invoke(Sub() Me.Focus())
                Try
                    ' The System folder under PathOfTempFiles receives the FFmpeg folders, logs,
                    ' update files and the notice file used below. If it cannot be created,
                    ' startup stops: the window closes and the worker exits.
                    If Not FileIO.FileSystem.DirectoryExists(PathOfTempFiles & "System") Then FileIO.FileSystem.CreateDirectory(PathOfTempFiles & "System")
                Catch ex As Exception
                    MsgBox("Инициализация системной директории не завершена. Причина: " & vbNewLine & ex.Message)
                    Me.Dispatcher.Invoke(Sub() Me.Close())
                    Exit Sub
                End Try
                Try
                    ' Console is constructed inside Invoke, so it is created on the UI thread;
                    ' after that the worker calls its methods directly. Console must exist before
                    ' LoadParameters, which fills Console.Actions and logs through it.
                    Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Инициализация консоли...")
                    Me.Dispatcher.Invoke(Sub() Console = New ConsoleControl)
                    Console.WriteConsole("FS soft Project", 0, 24)
                    Console.WriteConsole("Инициализация", 0, 0)
                Catch ex As Exception
                    MsgBox("Инициализация консоли не завершена. Причина: " & vbNewLine & ex.Message)
                    Me.Dispatcher.Invoke(Sub() Me.Close())
                    Exit Sub
                End Try
                Try
                    Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Загрузка данных клиента...")
                    Console.WriteConsole("Загрузка данных клиента", 0, 0)
                    ' LoadParameters must finish before any Parameters(...) lookup below (autolog,
                    ' srv_upd, srv_amethyst, autoupdate). If it throws, startup stops with a
                    ' message.
                    Me.LoadParameters()
                Catch ex As Exception
                    MsgBox("Данные клиента не загружены. Причина: " & vbNewLine & ex.Message)
                    Console.WriteConsole("Ошибка загрузки данных! " & ex.Message, 0, 0)
                    Me.Dispatcher.Invoke(Sub() Me.Close())
                    Exit Sub
                End Try

                ' The check is case-insensitive and matches "(debug)" anywhere in the full command
                ' line, including the executable path. Without it, the worker only pauses 100 ms.
                If Environment.CommandLine.ToLower.Contains("(debug)") Then
                    statusWaitComands = True
                    Me.Dispatcher.Invoke(Sub() Text_WaitComands.Visibility = Visibility.Visible)
                Else
                    Thread.Sleep(100)
                End If

                ' Subscribed before any download, so the transfers started by MultiloadUPD report
                ' progress into Text_LoadPercent. STARTUP_Closed removes the handler.
                AddHandler FSWebPercentDownloadChanged, AddressOf onFSPercentDownloadChanged

                ' Gives five one-second steps in which Escape can set statusUpdateCancel before
                ' the update decision. Left Shift pressed after this point adds no countdown,
                ' though Escape still counts until the update condition is evaluated.
                If statusWaitComands Then

                    Thread.Sleep(1000)
                    Me.Dispatcher.Invoke(Sub() Text_WaitComands.Text = "[ожидание команд...4]")
                    Thread.Sleep(1000)
                    Me.Dispatcher.Invoke(Sub() Text_WaitComands.Text = "[ожидание команд...3]")
                    Thread.Sleep(1000)
                    Me.Dispatcher.Invoke(Sub() Text_WaitComands.Text = "[ожидание команд...2]")
                    Thread.Sleep(1000)
                    Me.Dispatcher.Invoke(Sub() Text_WaitComands.Text = "[ожидание команд...1]")
                    Thread.Sleep(1000)
                    Me.Dispatcher.Invoke(Sub() Text_WaitComands.Text = "[ожидание команд...ок!]")

                End If

                ' From here on the splash no longer stays above other windows, including the
                ' message boxes raised below.
                Me.Dispatcher.Invoke(Sub() Topmost = False)

                ' With autolog on and a previous-session log present, the create.log console
                ' command saves that log.
                If Parameters("autolog").Value Then
                    If FileIO.FileSystem.FileExists(PathOfTempFiles & "System\SessionLog.old") = True Then
                        Dim fn = FileIO.FileSystem.GetFileInfo(PathOfTempFiles & "System\SessionLog.old").LastWriteTime
                        ' The file name comes from the old log's last write time: Year.Month.Day,
                        ' an underscore, then TimeOfDay with its colons replaced by dashes, then
                        ' ".txt". Month and day are not zero-padded. The trailing " true" is the
                        ' command's second parameter, which saves the previous session's log, as
                        ' registered in LoadParameters.
                        Console.create_log(PathOfTempFiles & "System\Logs\" & fn.Year & "." & fn.Month & "." & fn.Day & "_" & fn.TimeOfDay.ToString.Replace(":", "-") & ".txt true", False)
                        Console.WriteConsole("Лог предыдущей сессии сохранен", 0, 0)
                    End If
                End If
                ' The TCP path of MultiloadUPD hands BufferTCPFiles to each transfer, so it must
                ' exist before the first MultiloadUPD call.
                BufferTCPFiles = New FileWorkTCP.BufferLoads

                'Обновление и проверка файлов обновления
                Try

                    ' With no update host chosen yet, web.host.check runs on the configured
                    ' srv_upd list. By its registered description, the trailing true switches the
                    ' current update server to the first reachable one. If ServerFS is still empty
                    ' afterwards, MultiloadUPD skips HTTP and depends on the TCP server.
                    If Len(ServerFS) = 0 Then
                        Console.web_host_check(Parameters("srv_upd").StrValue & " true", False)
                        If Len(ServerFS) = 0 Then Console.WriteConsole("Сервер обновлений не отвечает!", 1, 0)
                    End If

                    Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Проверка целостности клиента...")
                    Console.WriteConsole("Проверка целостности клиента", 0, 0)

                    Try

                        ' All eleven files listed here must exist in the FFmpeg folder for the
                        ' running bitness.
                        Dim ffmpegName$ = ""
                        If IntPtr.Size = 4 Then ffmpegName = "ffmpeg-32" Else ffmpegName = "ffmpeg-64"
                        Dim ListFiles As New List(Of String)
                        ListFiles.Add("avcodec-58.dll")
                        ListFiles.Add("avdevice-58.dll")
                        ListFiles.Add("avfilter-7.dll")
                        ListFiles.Add("avformat-58.dll")
                        ListFiles.Add("avutil-56.dll")
                        ListFiles.Add("ffmpeg.exe")
                        ListFiles.Add("ffplay.exe")
                        ListFiles.Add("ffprobe.exe")
                        ListFiles.Add("postproc-55.dll")
                        ListFiles.Add("swresample-3.dll")
                        ListFiles.Add("swscale-5.dll")

                        Dim ToCheck As Boolean = True
                        Dim FFMPEGLoaded As Boolean = False
                        ' Scans the list. On the first missing file it wipes and recreates the
                        ' FFmpeg folder, downloads the matching zip into System and extracts it
                        ' into that folder, then rescans. FFMPEGLoaded allows only one download:
                        ' if a file is still missing on the rescan, the user is told and the loop
                        ' ends. E.g. with avutil missing, pass 1 downloads and sets ToCheck; pass
                        ' 2 finds all eleven, ToCheck stays False, and "restored" is reported.
                        While ToCheck
                            ToCheck = False
                            For Each s In ListFiles
                                If Not FileIO.FileSystem.FileExists(Unosquare.FFME.Library.FFmpegDirectory & "\" & s) Then

                                    ' Deleting everything first leaves an empty target, so
                                    ' ZipFile.ExtractToDirectory, which throws when a destination
                                    ' file already exists, does not meet leftovers from an earlier
                                    ' extraction.
                                    If FileIO.FileSystem.DirectoryExists(Unosquare.FFME.Library.FFmpegDirectory & "\") Then FileIO.FileSystem.DeleteDirectory(Unosquare.FFME.Library.FFmpegDirectory & "\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                                    FileIO.FileSystem.CreateDirectory(Unosquare.FFME.Library.FFmpegDirectory & "\")
                                    If FFMPEGLoaded Then
                                        MsgBox("Не удалось загрузить файлы 'FFmpeg'. Без него стабильная работа программы не гарантирована." + vbNewLine + "Переустановите клиент, скачав свежую версию с официального сайта - visio-updates.example")
                                        FFMPEGLoaded = False
                                        Exit While
                                    Else

                                        Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Файлы 'System\" & ffmpegName & "' не найдены...")
                                        ' A False return means neither the update host nor the TCP
                                        ' server supplied the archive, and the loop ends after
                                        ' telling the user.
                                        If MultiloadUPD(ffmpegName & ".zip", PathOfTempFiles & "System\", ffmpegName & ".zip") Then
                                            CompositeText("Извлекаем файлы...", 0)
                                            ' The extraction target is the same folder as
                                            ' FFmpegDirectory, which was built from
                                            ' PathOfTempFiles, "System\" and the same folder name.
                                            ZipFile.ExtractToDirectory(PathOfTempFiles & "System\" & ffmpegName & ".zip", PathOfTempFiles & "System\" & ffmpegName & "\")

                                            FFMPEGLoaded = True
                                            ToCheck = True
                                            Exit For
                                        Else
                                            MsgBox("Не удалось загрузить файлы 'FFmpeg'. Без него стабильная работа программы не гарантирована." + vbNewLine + "Переустановите клиент, скачав свежую версию с официального сайта - visio-updates.example")
                                            Exit While
                                        End If
                                    End If
                                End If
                            Next
                            ' Reached after a clean rescan only when a download happened in this
                            ' run.
                            If Not ToCheck AndAlso FFMPEGLoaded Then CompositeText("Файлы восстановлены!", 0)
                        End While

                        ' A missing sound file is recreated from the copy embedded as a WPF
                        ' resource, and the same pattern repeats for all four sounds.
                        ' GetResourceStream returns Nothing for an unknown resource, and then no
                        ' file is written.
                        If Not FileIO.FileSystem.FileExists(PathOfTempFiles & "Sounds\StartTitle.mp3") Then

                            Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Файл 'Sounds\StartTitle.mp3' не найден...")
                            FileIO.FileSystem.CreateDirectory(PathOfTempFiles & "Sounds\")
                            Dim myStream As StreamResourceInfo = System.Windows.Application.GetResourceStream(New Uri("/TalmeLin;component/Files/Sounds/StartTitle.mp3", UriKind.Relative))
                            If myStream IsNot Nothing Then
                                Using fs As IO.Stream = myStream.Stream
                                    ' The file is presized to the resource length, and the
                                    ' resource is read with one Read call into a buffer of that
                                    ' size, then written out.
                                    Using fstr As IO.FileStream = IO.File.Create(PathOfTempFiles & "Sounds\StartTitle.mp3", fs.Length)
                                        Dim fn(fs.Length - 1) As Byte
                                        fs.Read(fn, 0, fn.Length)
                                        fstr.Write(fn, 0, fn.Length)
                                    End Using
                                End Using
                            End If
                            CompositeText("Файл восстановлен!", 0)

                        End If
                        If Not FileIO.FileSystem.FileExists(PathOfTempFiles & "Sounds\CrystalLight.mp3") Then

                            Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Файл 'Sounds\CrystalLight.mp3' не найден...")
                            FileIO.FileSystem.CreateDirectory(PathOfTempFiles & "Sounds\")
                            Dim myStream As StreamResourceInfo = System.Windows.Application.GetResourceStream(New Uri("/TalmeLin;component/Files/Sounds/CrystalLight.mp3", UriKind.Relative))
                            If myStream IsNot Nothing Then
                                Using fs As IO.Stream = myStream.Stream
                                    Using fstr As IO.FileStream = IO.File.Create(PathOfTempFiles & "Sounds\CrystalLight.mp3", fs.Length)
                                        Dim fn(fs.Length - 1) As Byte
                                        fs.Read(fn, 0, fn.Length)
                                        fstr.Write(fn, 0, fn.Length)
                                    End Using
                                End Using
                            End If
                            CompositeText("Файл восстановлен!", 0)

                        End If
                        If Not FileIO.FileSystem.FileExists(PathOfTempFiles & "Sounds\ConsoleOpen.mp3") Then

                            Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Файл 'Sounds\ConsoleOpen.mp3' не найден...")
                            FileIO.FileSystem.CreateDirectory(PathOfTempFiles & "Sounds\")
                            Dim myStream As StreamResourceInfo = System.Windows.Application.GetResourceStream(New Uri("/TalmeLin;component/Files/Sounds/ConsoleOpen.mp3", UriKind.Relative))
                            If myStream IsNot Nothing Then
                                Using fs As IO.Stream = myStream.Stream
                                    Using fstr As IO.FileStream = IO.File.Create(PathOfTempFiles & "Sounds\ConsoleOpen.mp3", fs.Length)
                                        Dim fn(fs.Length - 1) As Byte
                                        fs.Read(fn, 0, fn.Length)
                                        fstr.Write(fn, 0, fn.Length)
                                    End Using
                                End Using
                            End If
                            CompositeText("Файл восстановлен!", 0)

                        End If
                        If Not FileIO.FileSystem.FileExists(PathOfTempFiles & "Sounds\ConsoleSend.mp3") Then

                            Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Файл 'Sounds\ConsoleSend.mp3' не найден...")
                            FileIO.FileSystem.CreateDirectory(PathOfTempFiles & "Sounds\")
                            Dim myStream As StreamResourceInfo = System.Windows.Application.GetResourceStream(New Uri("/TalmeLin;component/Files/Sounds/ConsoleSend.mp3", UriKind.Relative))
                            If myStream IsNot Nothing Then
                                Using fs As IO.Stream = myStream.Stream
                                    Using fstr As IO.FileStream = IO.File.Create(PathOfTempFiles & "Sounds\ConsoleSend.mp3", fs.Length)
                                        Dim fn(fs.Length - 1) As Byte
                                        fs.Read(fn, 0, fn.Length)
                                        fstr.Write(fn, 0, fn.Length)
                                    End Using
                                End Using
                            End If
                            CompositeText("Файл восстановлен!", 0)

                        End If

                    Catch ex As Exception
                        ' Any exception while checking files ends startup: the message is shown on
                        ' the UI thread, then End stops the process.
                        Me.Dispatcher.Invoke(Sub() MessageBox.Show(ex.Message, "FS Visio v" & My.Application.Info.Version.ToString, MessageBoxButton.OK, MessageBoxImage.Error))
                        End
                    End Try

                    ' Becomes True only when the TCP server reports a newer client. It is passed
                    ' to MainWindow as IsNewVersionAvalible.
                    Dim StartupQueryHelp As Boolean = False

                    'Проверка обновлений AMETHYST и загрузка файлов обновления из Интернета =================================================================================
                    CompositeText("Пробуем подключиться к серверу AMETHYST", 0)

                    ' Connects to the configured srv_amethyst server on TCP port 12321 and sends a
                    ' ClientVersion query that carries this build's full version.
                    If UserClient.Connect(Parameters("srv_amethyst").StrValue, 12321) Then

                        Console.WriteConsole("Подключение успешно!", 0, 0)
                        Dim FirstPacket = New LoadUpdTCP

                        FirstPacket.DataQuery.TryAdd("Версия", My.Application.Info.Version.ToString)

                        ' False means the server did not accept the query; startup goes on either
                        ' way.
                        If FirstPacket.SendQuery("ClientVersion") Then

                            Console.WriteConsole("Передача данных доступна!", 0, 0)

                            Try
                                ' getDataVersions turns the "UPD" reply into a map of names to
                                ' versions, stored in VersionsAll. The update step below
                                ' overwrites it when Versions.v is downloaded.
                                VersionsAll = getDataVersions(FirstPacket.InDataHash("UPD"))
                                If CInt(VersionsAll("Visio").Split()(0)) > CInt(My.Application.Info.Version.Major & My.Application.Info.Version.Minor & My.Application.Info.Version.Build) Or
                                                    (CInt(VersionsAll("Visio").Split()(0)) = CInt(My.Application.Info.Version.Major & My.Application.Info.Version.Minor & My.Application.Info.Version.Build) _
                                                        And CInt(VersionsAll("Visio").Split()(1)) > My.Application.Info.Version.Revision) Then

                                    StartupQueryHelp = True
                                    Console.WriteConsole("Сервер сообщает о наличие новой версии!", 0, 0)

                                End If
                            Catch ex As Exception
                                Console.WriteConsole("Ошибка 33: " & ex.Message, 1, 0)
                            End Try

                        Else
                            Console.WriteConsole("Сервер не принял данные. Возможны ошибки в работе программы!", 0, 0)
                        End If
                    Else
                        Console.WriteConsole("Сервер не отвечает.", 0, 0)
                    End If

                    ' Automatic update runs only when Escape has not cancelled it, at least one
                    ' source is available (an update host or a live TCP connection), and
                    ' autoupdate is 1.
                    If Not statusUpdateCancel AndAlso (Len(ServerFS) <> 0 Or UserClient.ConnectStatus) AndAlso Parameters("autoupdate").Value = 1 Then

                        ' autoupdate_fail counts update attempts that have not yet ended in a
                        ' confirmed up-to-date check. At the autoupdate_off limit (3 by default),
                        ' both settings are set to 0 and startup goes on without updating.
                        If Parameters("autoupdate_fail").Value >= Parameters("autoupdate_off").Value Then

                            Me.Dispatcher.Invoke(Sub() MessageBox.Show("Превышен лимит попыток автоматического обновления. Данная функция будет отключена. Попытка запустить клиент без обновления...", "FS Visio v" & My.Application.Info.Version.ToString, MessageBoxButton.OK, MessageBoxImage.Information))
                            SetParameter("autoupdate", 0, "")
                            SetParameter("autoupdate_fail", 0, "")
                            Console.WriteConsole("Превышен лимит попыток автоматического обновления. Попытка запустить клиент без обновления...", 1, 0)

                        Else

                            CompositeText("Проверка обновлений...", 0)

                            'Мульти загрузка
                            If MultiloadUPD("Versions.v", PathOfTempFiles & "System\UPD\", "tmpV") Then

                                Try

                                    VersionsAll = getDataVersions(FileIO.FileSystem.ReadAllText(PathOfTempFiles & "System/UPD/tmpV"))
                                    If CInt(VersionsAll("Visio").Split()(0)) > CInt(My.Application.Info.Version.Major & My.Application.Info.Version.Minor & My.Application.Info.Version.Build) Or
                                                        (CInt(VersionsAll("Visio").Split()(0)) = CInt(My.Application.Info.Version.Major & My.Application.Info.Version.Minor & My.Application.Info.Version.Build) _
                                                            And CInt(VersionsAll("Visio").Split()(1)) > My.Application.Info.Version.Revision) Then

                                        CompositeText("Обновление исполняемого файла...", 0)
                                        ' The failure counter is raised before the hand-over, and
                                        ' only a later start that finds the versions equal resets
                                        ' it. Repeated self-updates that never lead to a current
                                        ' client therefore reach the autoupdate_off limit.
                                        If MultiloadUPD("Visio.data", PathOfTempFiles & "System\UPD\", "FS Visio.exe") Then
                                            Console.WriteConsole("Файл загружен!", 0, 0)
                                            SetParameter("autoupdate_fail", Parameters("autoupdate_fail").Value + 1, "")
                                            ' STARTUP_UpdateAndClose runs on the UI thread, starts
                                            ' the updater and closes this window. Exit Sub stops
                                            ' the worker, so no MainWindow is built.
                                            Me.Dispatcher.Invoke(Sub() STARTUP_UpdateAndClose())
                                            Exit Sub
                                        Else
                                            ' A partial download is removed, and the exception
                                            ' thrown next lands in the catch below, which counts
                                            ' it as a failed attempt.
                                            If FileIO.FileSystem.FileExists(PathOfTempFiles & "System/UPD/FS Visio.exe") Then FileIO.FileSystem.DeleteFile(PathOfTempFiles & "System/UPD/FS Visio.exe")
                                            Throw New ArgumentException("Исполняемый файл не обновлен, ")
                                        End If

                                    Else
                                        Console.WriteConsole("Все файлы успешно проверены!", 0, 0)
                                        ' Resets the failure counter once a check confirms the
                                        ' client is current.
                                        If Parameters("autoupdate_fail").Value <> 0 AndAlso Parameters("autoupdate").Value = 1 Then SetParameter("autoupdate_fail", 0, "")
                                    End If
                                Catch ex As Exception
                                    Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Ошибка в сверке версий!")
                                    Console.WriteConsole("Ошибка в сверке версий! Работа программы не гарантирована. " & ex.Message, 1, 0)
                                    ' A version file that cannot be read or compared counts as a
                                    ' failed attempt, and startup still goes on.
                                    SetParameter("autoupdate_fail", Parameters("autoupdate_fail").Value + 1, "")
                                End Try
                            Else
                                CompositeText("Не удалось сверить версии!", 0)
                                ' Failing to fetch Versions.v from either source also counts as a
                                ' failed attempt.
                                SetParameter("autoupdate_fail", Parameters("autoupdate_fail").Value + 1, "")
                            End If
                        End If
                    Else
                        Console.WriteConsole("Запуск без проверки обновлений.", 0, 0)
                    End If

                    'Загрузка важных уведомлений ==============================================================================================================================
                    Dim NotifyText As String = ""
                    ' Notify.msg is saved as System\tmpMsg. Its text, empty when the download
                    ' fails, goes to MainWindow as IsNotifyExist, so the window receives the text
                    ' itself.
                    If MultiloadUPD("Notify.msg", PathOfTempFiles & "System\", "tmpMsg") Then
                        NotifyText = FileIO.FileSystem.ReadAllText(PathOfTempFiles & "System/tmpMsg")
                        If Not String.IsNullOrEmpty(NotifyText) Then
                            Console.WriteConsole("Имеется важное уведомление!", 0, 0)
                        End If
                    End If

                    '===========================================================================================================================================================
                    Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Подготовка главного окна...")
                    Console.WriteConsole("Подготовка главного окна", 0, 0)

                    ' CenterFS.gif is written out from the embedded resource when it is missing,
                    ' with the same copy pattern as the sounds, before MainWindow is created.
                    If Not FileIO.FileSystem.FileExists(PathOfTempFiles & "System\Img\CenterFS.gif") Then
                        FileIO.FileSystem.CreateDirectory(PathOfTempFiles & "System\Img\")
                        Dim myStream As StreamResourceInfo = System.Windows.Application.GetResourceStream(New Uri("/TalmeLin;component/Images/Index/CenterFS.gif", UriKind.Relative))
                        If myStream IsNot Nothing Then
                            Using fs As IO.Stream = myStream.Stream
                                Using fstr As IO.FileStream = IO.File.Create(PathOfTempFiles & "System\Img\CenterFS.gif", fs.Length)
                                    Dim fn(fs.Length - 1) As Byte
                                    fs.Read(fn, 0, fn.Length)
                                    fstr.Write(fn, 0, fn.Length)
                                End Using
                            End Using
                        End If
                    End If

                    ' MainWindow is created, and each Global* reference assigned, on the UI
                    ' thread. Every Invoke is synchronous, so newMainWindow is set before the next
                    ' delegate reads it, and the globals are in place before Show.
                    Dim newMainWindow As MainWindow = Nothing
                    Me.Dispatcher.Invoke(Sub() newMainWindow = New MainWindow With {.IsNewVersionAvalible = StartupQueryHelp, .IsNotifyExist = NotifyText})
                    Me.Dispatcher.Invoke(Sub() GlobalMainWindow = newMainWindow)
                    Me.Dispatcher.Invoke(Sub() GlobalStatusPanelEl = newMainWindow.StatusPanel)
                    Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl = newMainWindow.DownStatus)
                    Me.Dispatcher.Invoke(Sub() GlobalMenuPanelEl = newMainWindow.Razdel_MenuPanel)
                    Me.Dispatcher.Invoke(Sub() GlobalImageShowerEl = newMainWindow.ImageShower)
                    ' The shared message element is tied to the new window's GeneralGrid through
                    ' UIElFromPoint.
                    Me.Dispatcher.Invoke(Sub() GlobalMessageEl = New MessageVisioEl With {.UIElFromPoint = newMainWindow.GeneralGrid})
                    ' The new window is the application's main window from now on (owner of dialogs).
                    Me.Dispatcher.Invoke(Sub() Application.Current.MainWindow = newMainWindow)
                    Console.WriteConsole("Клиент запущен!", 0, 0)

                    'Новая команда запуска
                    Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = "Ок! ;)")

                    ' Showing the new window before closing this one keeps a window open at every
                    ' moment. Under WPF's default shutdown mode, the application therefore does
                    ' not exit when the splash closes.
                    Me.Dispatcher.Invoke(Sub() newMainWindow.Show())
                    Me.Dispatcher.Invoke(Sub() Me.Close())

                Catch ex As Exception
                    ' Any other failure in the update or window-building steps ends startup. The
                    ' message names the srv_upd address as the download site, then End stops the
                    ' process.
                    Me.Dispatcher.Invoke(Sub() Topmost = False)
                    Me.Dispatcher.Invoke(Sub() MessageBox.Show("Невозможно получить данные клиента. Причина - " & ex.Message & " Повторная установка может исправить эту проблему..." & vbNewLine & vbNewLine & "Сайт для загрузки последней версии - " & Parameters("srv_upd").StrValue, "FS Visio v" & My.Application.Info.Version.ToString, MessageBoxButton.OK, MessageBoxImage.Error))
                    End
                End Try

            End Sub)

    End Sub

    ''' <summary>
    ''' Makes sure the updater executable under PathOfTempFiles has the expected assembly version,
    ''' and replaces it from the embedded VisioUpdater.data resource when it is missing or differs.
    ''' Then it calls SaveUserParameters, starts the updater and closes the window. A failed launch
    ''' is reported, and the window still closes.
    ''' </summary>
    Private Sub STARTUP_UpdateAndClose()

        ' The exact Version string the existing updater file must report to be kept.
        Dim ToCheck As String = "1.0.1.5"
        Dim CheckUpd = True

        If FileIO.FileSystem.FileExists(PathOfTempFiles & "Visio Updater.exe") Then
            ' GetAssemblyName reads only the file's assembly metadata, so the check does not load
            ' the updater into this process. Any other version, higher or lower, leads to
            ' replacement.
            If Reflection.AssemblyName.GetAssemblyName(PathOfTempFiles & "Visio Updater.exe").Version.ToString = ToCheck Then
                CheckUpd = False
            Else
                ' A mismatched updater is deleted, and CheckUpd stays True, so the embedded copy
                ' is written in its place.
                FileIO.FileSystem.DeleteFile(PathOfTempFiles & "Visio Updater.exe")
            End If
        End If

        If CheckUpd Then
            Dim myStream As StreamResourceInfo = System.Windows.Application.GetResourceStream(New Uri("/TalmeLin;component/Files/VisioUpdater.data", UriKind.Relative))
            If myStream IsNot Nothing Then
                Using fs As IO.Stream = myStream.Stream
                    Using fstr As IO.FileStream = IO.File.Create(PathOfTempFiles & "Visio Updater.exe", fs.Length)
                        Dim fn(fs.Length - 1) As Byte
                        fs.Read(fn, 0, fn.Length)
                        fstr.Write(fn, 0, fn.Length)
                    End Using
                End Using
            End If
        End If
        ' Called after the caller has raised autoupdate_fail, and before the updater starts.
        SaveUserParameters()
        Try
            ' The only argument is this executable's own path.
            Process.Start(PathOfTempFiles & "Visio Updater.exe", Reflection.Assembly.GetExecutingAssembly().Location)
        Catch ex As Exception
            MessageBox.Show("Не удалось запустить программу обновления клиента. Причина - " & ex.Message, "FS Visio v" & My.Application.Info.Version.ToString, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Me.Close()

    End Sub

    ''' <summary>
    ''' Fetches one update file and stores it as PathTo &amp; NameAfterLoad. It first tries an HTTP
    ''' download from ServerFS &amp; "Versions/" &amp; NameFile when an update host is set, then the
    ''' TCP server when connected. Returns True on the first success, and False when both sources
    ''' are unavailable or fail; exceptions are logged, not thrown. It blocks while the TCP transfer
    ''' runs, and every caller here runs it on the worker thread.
    ''' </summary>
    Private Function MultiloadUPD(NameFile As String, Optional PathTo As String = "", Optional NameAfterLoad As String = "") As Boolean
        ' NameAfterLoad defaults to NameFile. PathTo is created when non-empty, since a nonzero
        ' Len counts as True. PathTo is concatenated directly, so it must end with a separator.
        If Len(NameAfterLoad) = 0 Then NameAfterLoad = NameFile
        If Len(PathTo) Then If Not FileIO.FileSystem.DirectoryExists(PathTo) Then FileIO.FileSystem.CreateDirectory(PathTo)
        Try

            ' HTTP comes first; TCP is tried only when no host is set or the HTTP download fails.
            If Len(ServerFS) <> 0 Then
                If DownloadData(ServerFS & "Versions/" & NameFile, PathTo & NameAfterLoad, True) Then
                    Console.WriteConsole("Файл '" & NameAfterLoad & "' загружен", 0, 0)
                    Return True
                Else
                    Console.WriteConsole("Файл '" & NameAfterLoad & "' не загружен", 0, 0)
                End If
            End If

            If UserClient.ConnectStatus Then
                'Запрос на загрузку
                Dim WaitLoadTrigger As New AutoResetEvent(False)
                ' A fresh local AutoResetEvent goes to this transfer through ResetEvent, so each
                ' call waits on its own event.
                Dim Load = New FileWorkTCP.TCPFile(Text_LoadStatus) With {.ResetEvent = WaitLoadTrigger}
                ' The TCP request names the file without its extension, e.g. "Versions.v" becomes
                ' "Versions". A NameFile with no dot makes LastIndexOf return -1; Remove then
                ' throws, and the catch returns False.
                Load.Load(BufferTCPFiles, 0, 1, 0, 0, NameFile.Remove(NameFile.LastIndexOf(".")), False)
                ' TCPFile signals this event when the transfer ends; until then this thread waits
                ' with no timeout.
                WaitLoadTrigger.WaitOne()
                ' Any status other than ErrorExec counts as success.
                If Load.NowStatus <> FileWorkTCP.TypeEvent.ErrorExec Then
                    Console.WriteConsole("'" & NameAfterLoad & "' получен с сервера AMETHYST", 0, 0)
                    ' The file is taken from System/UPD/NameFile and moved to the requested place
                    ' unless that is the same file. GetFullPath normalises the mixed / and \
                    ' separators, so the comparison holds. E.g. Versions.v destined for
                    ' System\UPD\tmpV is moved. An existing target is deleted first, because
                    ' MoveFile does not overwrite by default.
                    If IO.Path.GetFullPath(PathOfTempFiles & "System/UPD/" & NameFile) <> IO.Path.GetFullPath(PathTo & NameAfterLoad) Then
                        If FileIO.FileSystem.FileExists(PathTo & NameAfterLoad) Then FileIO.FileSystem.DeleteFile(PathTo & NameAfterLoad)
                        FileIO.FileSystem.MoveFile(PathOfTempFiles & "System/UPD/" & NameFile, PathTo & NameAfterLoad)
                    End If
                    Return True
                Else
                    Console.WriteConsole("Ошибка получения '" & NameAfterLoad & "' с сервера AMETHYST", 0, 0)
                End If
            End If
            Return False
        Catch ex As Exception
            Console.WriteConsole(ex.Message, 1, 0)
            Return False
        End Try

    End Function

    Private Sub CompositeText(Text As String, Optional Type As Byte = 0)
        ' Puts the same text on the splash status line (through the UI thread) and in the console,
        ' with Type passed as WriteConsole's second argument.
        Me.Dispatcher.Invoke(Sub() Text_LoadStatus.Text = Text)
        Console.WriteConsole(Text, Type, 0)
    End Sub

    Private Sub onFSPercentDownloadChanged(int As Integer)
        ' Below 100, shows the label with "Загрузка N%"; at 100 or more, hides it. Each change
        ' goes through Invoke, so the event may be raised from a non-UI thread.
        If int < 100 Then Me.Dispatcher.Invoke(Sub() Text_LoadPercent.Visibility = Visibility.Visible) : Me.Dispatcher.Invoke(Sub() Text_LoadPercent.Text = "Загрузка " & int & "%") Else Me.Dispatcher.Invoke(Sub() Text_LoadPercent.Visibility = Visibility.Hidden)
    End Sub

    Public Sub FSWindows_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Left Shift turns on waiting for commands, once. The worker reads this flag, so it
        ' matters only before the countdown check.
        If e.Key = Key.LeftShift And Not statusWaitComands Then statusWaitComands = True : Text_WaitComands.Visibility = Visibility.Visible
        ' Escape cancels the update check only after waiting is on, and only once. The worker
        ' reads the flag when it decides whether to update.
        If e.Key = Key.Escape And Not statusUpdateCancel And statusWaitComands Then statusUpdateCancel = True : Text_CancelUpd.Visibility = Visibility.Visible
    End Sub

    Private Sub STARTUP_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Removing the handler stops progress events raised after close from reaching this
        ' window's labels.
        RemoveHandler FSWebPercentDownloadChanged, AddressOf onFSPercentDownloadChanged
    End Sub

    Private Sub STARTUP_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Lets the user move the window by dragging anywhere on it with the left button.
        Me.DragMove()
    End Sub


    'Пробный вариант загрузки настроек
    Private Sub LoadParameters()

        'Структура консольных команд ==============================================================================================================================
        Console.Actions = New Concurrent.ConcurrentDictionary(Of String, ConsoleControl.ActionOne)
        ' Fills the console command table. Each entry gives a description and hints for its
        ' parameters. The adm.* commands carry Privilegies 50; the others leave it unset. TryAdd
        ' ignores a repeated name, so only the first entry for a command counts.
        Console.Actions.TryAdd("adm.getch", New ConsoleControl.ActionOne With {.Privilegies = 50, .Descr = "Получает список последних комментариев {+4 возможных параметра}", .Param1 = "Число [100] > Количество последних комментариев", .Param2 = "Число [-1] > Код пользователя", .Param3 = "Число [-1] > Раздел", .Param4 = "Число [-1] > Подраздел"})
        Console.Actions.TryAdd("adm.getfb", New ConsoleControl.ActionOne With {.Privilegies = 50, .Descr = "Получает список последних обратных отзывов {+2 возможных параметра}", .Param1 = "Число [50] > Количество последних обратных отзывов", .Param2 = "Число [-1] > Код пользователя"})
        Console.Actions.TryAdd("adm.getsh", New ConsoleControl.ActionOne With {.Privilegies = 50, .Descr = "Получает список последних запросов истории поиска {+2 возможных параметра}", .Param1 = "Число [100] > Количество последних запросов", .Param2 = "Число [-1] > Код пользователя"})
        Console.Actions.TryAdd("adm.payment", New ConsoleControl.ActionOne With {.Privilegies = 50, .Descr = "Вычитает со счета пользователя FS-Coins. {+2 обязательных, +1 возможный параметр}", .Param1 = "Число > ID пользователя", .Param2 = "Число > Количество монет, которое снимаем", .Param3 = "Строка > Текст для пользователя (уведомление)"})
        Console.Actions.TryAdd("adm.addcoins", New ConsoleControl.ActionOne With {.Privilegies = 50, .Descr = "Добавляет пользователю FS-Coins. {+2 обязательных, +1 возможный параметр}", .Param1 = "Число > ID пользователя", .Param2 = "Число > Количество добавляемых монет", .Param3 = "Строка > Текст для пользователя (уведомление)"})

        Console.Actions.TryAdd("amethyst.host", New ConsoleControl.ActionOne With {.Descr = "Задает или получает адрес сервера AMETHYST {+1 возможный параметр}", .Param1 = "Строка > Новый адрес сервера (предустановки: ""L"" - локальный, ""D"" - по умолчанию)"})
        Console.Actions.TryAdd("create.log", New ConsoleControl.ActionOne With {.Descr = "Копирует весь текст консоли в файл ""Console_LOG.txt"" {+3 возможных параметра}", .Param1 = "Строка > Путь с именем файла для вывода", .Param2 = "True / [False] > Сохранить лог предыдущей сессии?"})
        Console.Actions.TryAdd("create.upd", New ConsoleControl.ActionOne With {.Descr = "Создает файлы обновления клиента с текущими версиями. {+1 возможный параметр}", .Param1 = "Строка > Путь для вывода"})
        Console.Actions.TryAdd("debug", New ConsoleControl.ActionOne With {.Descr = "Показывает отладочную информацию клиента"})
        Console.Actions.TryAdd("get.var", New ConsoleControl.ActionOne With {.Descr = "Информация о переменных (+1 возможный параметр)", .Param1 = "Строка > Частичное или полное название переменной"})
        Console.Actions.TryAdd("open.window", New ConsoleControl.ActionOne With {.Descr = "Открывает окно программы / выводит список доступных окон {+1 возможный параметр}", .Param1 = "Строка > Название окна"})
        Console.Actions.TryAdd("set.var", New ConsoleControl.ActionOne With {.Descr = "Изменяет переменную {+2 обязательных параметра}", .Param1 = "Строка > Название переменной", .Param2 = "Число > Значение переменной"})
        Console.Actions.TryAdd("srv.get.verupd", New ConsoleControl.ActionOne With {.Descr = "Получает версию клиента и файлов обновления, хранящихся на сервере AMETHYST"})
        Console.Actions.TryAdd("system.privileg", New ConsoleControl.ActionOne With {.Descr = "Отображает текущие права клиента"})
        Console.Actions.TryAdd("upload.file", New ConsoleControl.ActionOne With {.Descr = "Выгружает файл на сервер AMETHYST {+2 обязательных параметра}", .Param1 = "Строка > Параметры файла вида ""R.PR.U.M.N""", .Param2 = "Строка > Полный путь к файлу на диске"})
        Console.Actions.TryAdd("upload.upd", New ConsoleControl.ActionOne With {.Descr = "Выгружает файлы обновления клиента на сервер AMETHYST {+1 возможный параметр}", .Param1 = "Строка > Путь с файлами обновления"})
        Console.Actions.TryAdd("upload.log", New ConsoleControl.ActionOne With {.Descr = "Выгружает файлы лога клиента на сервер AMETHYST {+1 возможный параметр}", .Param1 = "True / [False] > Отправить вместе с логом предыдущей сессии?"})
        Console.Actions.TryAdd("web.host", New ConsoleControl.ActionOne With {.Descr = "Задает или получает адреса серверов обновлений {+1 возможный параметр}", .Param1 = "Строка > Новые адреса серверов формата [www.server.host] через разделитель - $"})
        Console.Actions.TryAdd("web.host.check", New ConsoleControl.ActionOne With {.Descr = "Проверяет на работоспособность адреса серверов обновлений {+2 возможных параметра}", .Param1 = "Строка > Адреса серверов обновлений формата [www.server.host] через разделитель - $", .Param2 = "True / [false] > Изменить текущий сервер обновлений на первый доступный?"})
        Console.Actions.TryAdd("web.ping", New ConsoleControl.ActionOne With {.Descr = "Проверяет на доступность веб-адрес {+1 обязательный, +1 возможный параметр}", .Param1 = "Строка > Веб-адрес", .Param2 = "Число [2000] > Время таймаута в миллисикундах"})

        'Структура меню для меню информации ======================================================================================================================
        GlobalAboutMenusData = New List(Of GlobalAboutMenuStructure)
        ' Entries keep their insertion order and are grouped by Podrazdel, whose names match the
        ' Razdel 8 subsections below. Several have an empty NameMenu; the two [М] items require
        ' Privilegies 30, and one entry is marked IsUnique.
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = "Профиль"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = "Друзья"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = "Материалы"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = ""})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = "Сообщения"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = "Уведомления"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = ""})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = "[М] Элементы меню", .Privilegies = 30})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = "[М] Модерация", .Privilegies = 30})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = ""})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Личный кабинет", .NameMenu = "Баланс FS-Coins"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Информация", .NameMenu = "Лицензионное соглашение"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Информация", .NameMenu = ""})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Информация", .NameMenu = "Обратная связь"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Информация", .NameMenu = "О клиенте FS Visio", .IsUnique = True})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Настройки", .NameMenu = "Помощь и подсказки"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Настройки", .NameMenu = "Интерфейс"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Настройки", .NameMenu = ""})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Настройки", .NameMenu = "Синхронизация"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Настройки", .NameMenu = "Параметры загрузки"})
        GlobalAboutMenusData.Add(New GlobalAboutMenuStructure With {.Podrazdel = "Настройки", .NameMenu = "Отладка клиента"})

        'Структура подразделов меню ===============================================================================================================================
        GlobalPodrazdelsData = New List(Of GlobalPodrazdelStructure)
        ' A subsection is identified by Razdel together with Number. The
        ' r{Razdel}p{Number}_prewcount settings below use the same pairs, e.g. Razdel 1, Number 2
        ' (Lossless) matches r1p2_prewcount.
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 1, .NamePR = "Lossless", .Number = 2, .Descr = "Подраздел музыкальных альбомов различных жанров и исполнителей высочайшего качества. Музыка здесь раскрывается на качественной аккустике!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 2, .NamePR = "Юмор", .Number = 3, .Descr = "Прочитать и улыбнуться :) Кроме анекдотов здесть есть стишки, истории и разные шутки, которые помогут поднять настроение!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 4, .NamePR = "Фильмы", .Number = 1, .Descr = "В подразделе собраны лучшие фильмы с картинкой высокого качества!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 4, .NamePR = "Мультфильмы", .Number = 2, .Descr = "Мультфильмы для взрослых и детей! Соберите вашу любимую коллекцию!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 4, .NamePR = "Видеошаблоны", .Number = 4, .Descr = "Видео мастерская для вашего творчества! Раскройте свои таланты и вашу фантазию на 200%!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 4, .NamePR = "Стоковое видео", .Number = 5, .Descr = "Качественные видео для монтажа и ваших проектов! Здесь собрана огромная база для вашего творчества!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 5, .NamePR = "Программы", .Number = 1, .Descr = "Только самые нужные программы собраны в данном подразделе. Различные платформы и системы! Вам остается только выбрать или найти нужную программу в поиске!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 6, .NamePR = "Изображения", .Number = 1, .Descr = "Фотографии, обои для работчего стола и другие изображения в высоком качестве!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 6, .NamePR = "Графика", .Number = 2, .Descr = "Фоны, текстуры, иллюстрации! Здесь можно найти много материалов для вашего творчества!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 6, .NamePR = "3D модели", .Number = 3, .Descr = "Дизайнер? Разработчик? А может вам нужна модель для печати? Заходите, смотрите, скачивайте и реализуйте все свои творческие идеи!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 5, .NamePR = "Образы систем", .Number = 2, .Descr = "Подраздел, в котором можно выбрать и скачать различные образы операционных систем для вашего компьютера и не только!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 7, .NamePR = "Игры на ПК", .Number = 1, .Descr = "Современным компьютерам - современные игрушки! Самые интересные и качественные игры здесь! Смотрим, выбираем, скачиваем!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 7, .NamePR = "Приставки", .Number = 2, .Descr = "Почти каждый играл в игры на консолях и приставках. Старые и новые игры для приставок в этом разделе! Почуствуйте эти ностальгические чувства, или получите новые впечатления от хороших игр!"})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 8, .NamePR = "Личный кабинет", .Number = 1, .Descr = "В этом подразделе находится ваша статистика, материалы, настройки профиля, списки друзей и все остальное, связанное с вашим профилем."})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 8, .NamePR = "Настройки", .Number = 2, .Descr = "Все настройки программы находятся здесь :) Найтройте клиент для более удобной работы с ним."})
        GlobalPodrazdelsData.Add(New GlobalPodrazdelStructure With {.Razdel = 8, .NamePR = "Информация", .Number = 3, .Descr = "Изменение в текущих версиях, справочная информация и объявления :) Заходим, читаем, не стесняемся!"})

        'Структура настроек ======================================================================================================================================


        'Параметры по умолчанию
        ParametersDefault = New Dictionary(Of String, ParametersDataStructure)
        ' Default for every known setting. Value is the number, with its allowed Min and Max;
        ' StrValue holds text values such as server addresses. isLocal marks the update, server
        ' and login entries. Dictionary.Add throws on a repeated key, which would stop startup
        ' with the data-load message, so keys must stay unique.
        ParametersDefault.Add("ab_dlglistcount", New ParametersDataStructure With {.Value = 30, .StrValue = "", .Min = 5, .Max = 100, .Descr = "Количество отображаемых диалогов в списке"})
        ParametersDefault.Add("ab_dlgmsgcount", New ParametersDataStructure With {.Value = 30, .StrValue = "", .Min = 20, .Max = 100, .Descr = "Количество отображаемых сообщений в списке диалога"})
        ParametersDefault.Add("ab_modlistcount", New ParametersDataStructure With {.Value = 50, .StrValue = "", .Min = 20, .Max = 200, .Descr = "Количество отображаемых элементов в списке на модерацию"})
        ParametersDefault.Add("ab_frlistcount", New ParametersDataStructure With {.Value = 20, .StrValue = "", .Min = 1, .Max = 50, .Descr = "Количество отображаемых друзей пользователя в списке"})
        ParametersDefault.Add("ab_notifcount", New ParametersDataStructure With {.Value = 50, .StrValue = "", .Min = 10, .Max = 200, .Descr = "Количество отображаемых уведомлений в списке"})
        ParametersDefault.Add("autojoin", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Автоматическая авторизация при загрузке клиента"})
        ParametersDefault.Add("autolog", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Автоматически создает лог действий при закрытии клиента"})
        ParametersDefault.Add("autoupdate", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .isLocal = True, .Descr = "Автоматическое обновление клиента при загрузке"})
        ' autoupdate_fail and autoupdate_off work together in the update step of Window_Loaded:
        ' once the failure count reaches the limit, autoupdate is set to 0.
        ParametersDefault.Add("autoupdate_fail", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 10, .isLocal = True, .Descr = "Текущее количество неудачных попыток обновления клиента (отключение ""autoupdate"" после ""autoupdate_off"" неудачных попыток)"})
        ParametersDefault.Add("autoupdate_off", New ParametersDataStructure With {.Value = 3, .StrValue = "", .Min = 1, .Max = 10, .isLocal = True, .Descr = "Количество попыток обновления клиента, до отключения автоматического обновления"})
        ParametersDefault.Add("conn_sendstep", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Отправляет информацию статистики переходов на сервер FS"})
        ParametersDefault.Add("deb_sentdouble", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Сообщает в консоль, если отправленный файл является ссылочным дубликатом"})
        ParametersDefault.Add("forum_msgcnt", New ParametersDataStructure With {.Value = 20, .StrValue = "", .Min = 5, .Max = 100, .Descr = "Количетсво сообщений, отображаемых на странице форума"})
        ParametersDefault.Add("in_automarks", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "В некоторых редакторах текстов отображает кнопку автоматической маркировки строк (просталяет символ • при сдвиге каретки)"})
        ParametersDefault.Add("in_comcount", New ParametersDataStructure With {.Value = 20, .StrValue = "", .Min = 5, .Max = 100, .Descr = "Количество комментариев, отображаемых на одной странице"})
        ParametersDefault.Add("in_midprshow", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Отображает код материала при показе превью элементов или полного содержания"})
        ParametersDefault.Add("in_modinfoshow", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Отображает информацию для модераторов при показе материала (требуются права модератора для просмотра)"})
        ParametersDefault.Add("in_modautoset", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Автоматически выставлять проверку материала модератором при сохранении (требуются права модератора для просмотра)"})
        ParametersDefault.Add("in_quality", New ParametersDataStructure With {.Value = 3, .StrValue = "", .Min = 0, .Max = 3, .Descr = "Качество графических эффектов клиента (влияет на производительность)"})
        ParametersDefault.Add("in_size", New ParametersDataStructure With {.Value = 10, .StrValue = "", .Min = 5, .Max = 50, .Descr = "Размер шрифтов и элементов клиента по шкале 1 пункт=10% от исходного размера"})
        ParametersDefault.Add("in_tagshow", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Отображает теги материала при показе без редактирования"})
        ParametersDefault.Add("in_usermenushow", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Отображает пользовательские категории в меню"})
        ParametersDefault.Add("in_usersidshow", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Отображает идентификаторы пользователей в списках"})
        ParametersDefault.Add("load_checkmd5", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Постоянная сверка контрольных сумм файлов при показе"})
        ParametersDefault.Add("load_endmd5", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Сверять контрольную сумму файла по завершению загрузки"})
        ParametersDefault.Add("load_fullcntcat", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Загружает количество материалов сразу у всех категорий одновременно"})
        ParametersDefault.Add("load_inblockok", New ParametersDataStructure With {.Value = 30, .StrValue = "", .Min = 3, .Max = 200, .Descr = "Количество входящих блоков до подтверждения"})
        ParametersDefault.Add("load_modercheck", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Загружать и отображать материалы только проверенные модераторами (0 - загружать в том числе и без проверки)"})
        ParametersDefault.Add("load_openafter", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Открывает папку с файлом после того, как он будет загружен"})
        ParametersDefault.Add("load_outblockok", New ParametersDataStructure With {.Value = 50, .StrValue = "", .Min = 30, .Max = 300, .Descr = "Количество исходящих блоков до подтверждения"})
        ParametersDefault.Add("load_partsize", New ParametersDataStructure With {.Value = 8192, .StrValue = "", .Min = 2048, .Max = 32788, .Descr = "Размер блока обмена данными с сервером AMETHYST"})
        ParametersDefault.Add("load_percentupd", New ParametersDataStructure With {.Value = 3, .StrValue = "", .Min = 1, .Max = 200, .Descr = "Частота обновления процентов загрузки файлов (по количетсву принятых болоков до перерасчета)"})
        ParametersDefault.Add("load_percudata", New ParametersDataStructure With {.Value = 70, .StrValue = "", .Min = 0, .Max = 100, .Descr = "Порог процентого заполнения пользовательских материалов, при котором они будут обновлятся и отображаться в клиенте"})
        ParametersDefault.Add("load_ramfile", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Выгружать данные на диск только после полной загрузки файлов"})
        ParametersDefault.Add("load_threads", New ParametersDataStructure With {.Value = 3, .StrValue = "", .Min = 1, .Max = 10, .Descr = "Количество потоков загрузки (необходима перезагрузка клиента)"})
        ParametersDefault.Add("load_timeout", New ParametersDataStructure With {.Value = 20, .StrValue = "", .Min = 1, .Max = 60, .Descr = "Время ожидания ответа от сервера до отмены запроса"})
        ParametersDefault.Add("manual", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Включает обучение в реальном времени, при работе с клиентом"})
        ParametersDefault.Add("manual_cmdoffed", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Статус показа обучающей подсказки при первом изменении переменной через консоль / панель настроек"})
        ParametersDefault.Add("manual_friend", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Статус показа обучающей подсказки при первом получении списка друзей"})
        ParametersDefault.Add("manual_loadlink", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Статус показа обучающей подсказки при первом переходе по ссылке и загрузке файла"})
        ParametersDefault.Add("manual_razdel", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Статус показа обучающей подсказки при первом запуске раздела"})
        ParametersDefault.Add("manual_rtopanim", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Показывает анимацию-подсказку куда следует навести курсор для выбора подраздела"})
        ParametersDefault.Add("manual_title", New ParametersDataStructure With {.Value = 0, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Статус показа обучающей подсказки при первом запуске клиента"})
        ParametersDefault.Add("r1p2_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 210, .Descr = "Количество альбомов, отображаемых на страницах подраздела ""Lossless"""})
        ParametersDefault.Add("r2p3_prewcount", New ParametersDataStructure With {.Value = 50, .StrValue = "", .Min = 10, .Max = 500, .Descr = "Количество шуток, отображаемых на страницах подраздела ""Юмор"""})
        ParametersDefault.Add("r4p1_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 300, .Descr = "Количество эскизов, отображаемых на страницах подраздела ""Фильмы"""})
        ParametersDefault.Add("r4p2_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 300, .Descr = "Количество эскизов, отображаемых на страницах подраздела ""Мультфильмы"""})
        ParametersDefault.Add("r4p4_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 300, .Descr = "Количество эскизов, отображаемых на страницах подраздела ""Видеошаблоны"""})
        ParametersDefault.Add("r4p5_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 300, .Descr = "Количество эскизов, отображаемых на страницах подраздела ""Стоковое видео"""})
        ParametersDefault.Add("r5p1_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 210, .Descr = "Количество эскизов, отображаемых на страницах подраздела ""Программы"""})
        ParametersDefault.Add("r5p2_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 210, .Descr = "Количество эскизов, отображаемых на страницах подраздела ""Образы систем"""})
        ParametersDefault.Add("r6p3_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 300, .Descr = "Количество превью, отображаемых на страницах подраздела ""3D модели"""})
        ParametersDefault.Add("r6p2_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 300, .Descr = "Количество превью, отображаемых на страницах подраздела ""Графика"""})
        ParametersDefault.Add("r6p1_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 300, .Descr = "Количество превью, отображаемых на страницах подраздела ""Изображения"""})
        ParametersDefault.Add("r7p1_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 300, .Descr = "Количество эскизов, отображаемых на страницах подраздела ""Игры на ПК"""})
        ParametersDefault.Add("r7p2_prewcount", New ParametersDataStructure With {.Value = 21, .StrValue = "", .Min = 3, .Max = 300, .Descr = "Количество эскизов, отображаемых на страницах подраздела ""Приставки"""})
        ParametersDefault.Add("sync_favorite", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Синхронизация избранного при включении и авторизации клиента"})
        ParametersDefault.Add("sync_link", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Синхронизация ссылок при включении и авторизации клиента"})
        ParametersDefault.Add("sync_meta", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Синхронизация метаданных при включении и авторизации клиента"})
        ParametersDefault.Add("sync_settings", New ParametersDataStructure With {.Value = 1, .StrValue = "", .Min = 0, .Max = 1, .Descr = "Синхронизация настроек при включении и авторизации клиента"})
        ParametersDefault.Add("srv_amethyst", New ParametersDataStructure With {.StrValue = "203.0.113.10", .Descr = "Адрес сервера AMETHYST", .isLocal = True})
        ParametersDefault.Add("srv_upd", New ParametersDataStructure With {.StrValue = "www.visio-updates.example", .Descr = "Адрес сервера обновлений", .isLocal = True})
        ParametersDefault.Add("srv_ftp", New ParametersDataStructure With {.StrValue = "ftp://203.0.113.10", .Descr = "Адрес FTP сервера", .isLocal = True})
        ParametersDefault.Add("last_login", New ParametersDataStructure With {.StrValue = "", .Descr = "", .isLocal = True})
        ParametersDefault.Add("last_pass", New ParametersDataStructure With {.StrValue = "", .Descr = "", .isLocal = True})

        'Загрузка пользовательских параметров
        If FileIO.FileSystem.FileExists(PathOfTempFiles & "UserParameters.dat") Then

            Dim paramsLoaded As Boolean
            Try
                ' UserParameters.dat is XML whose item elements carry the attributes id, value,
                ' strvalue, min, max, descr, datechanged and islocal. Any of these throws, and the
                ' catch then falls back to the defaults: a missing attribute (calling .Value on
                ' Nothing), an unparsable datechanged, or a repeated id in ToDictionary.
                ' datechanged is parsed with the ICult format provider instead of the thread
                ' culture.
                Dim userParams As XElement = XElement.Load(PathOfTempFiles & "UserParameters.dat")
                Parameters = (From x In userParams.Descendants("item") Select key = x.Attribute("id").Value, Parameter = New ParametersDataStructure With {
                                                  .Value = x.Attribute("value").Value, .StrValue = x.Attribute("strvalue").Value, .Min = x.Attribute("min").Value,
                                                  .Max = x.Attribute("max").Value, .Descr = x.Attribute("descr").Value, .DateChanged = Double.Parse(x.Attribute("datechanged").Value, ICult),
                                                  .isLocal = x.Attribute("islocal").Value}).ToDictionary(Function(x) x.key, Function(x) x.Parameter)
                paramsLoaded = True
            Catch ex As Exception
                paramsLoaded = False
                Console.WriteConsole("Обнаружена проблема в загрузке UserParameters.dat - " & ex.Message, 0, 0)
            End Try
            ' Settings present in the defaults but absent from the file are added, so settings
            ' introduced later also appear for older files. Stored values, including their stored
            ' Min and Max, are kept.
            If paramsLoaded Then
                For Each nameVariable In ParametersDefault.Keys
                    If Parameters.ContainsKey(nameVariable) = False Then Parameters.Add(nameVariable, ParametersDefault.Item(nameVariable))
                Next
                Console.WriteConsole("Параметры загружены!", 0, 0)
            Else
                ' On any load failure the file's contents are dropped entirely, and a new
                ' dictionary holding the default entries is used.
                Parameters = New Dictionary(Of String, ParametersDataStructure)(ParametersDefault)
                Console.WriteConsole("Параметры созданы повторно в связи с проблемой загрузки UserParameters.dat", 0, 0)
            End If

        Else
            ' With no settings file, the defaults are copied into a new dictionary, so adding or
            ' removing keys in Parameters leaves ParametersDefault unchanged.
            Parameters = New Dictionary(Of String, ParametersDataStructure)(ParametersDefault)
            Console.WriteConsole("Параметры созданы!", 0, 0)
        End If

        Dim cacheLoaded = False
        If FileIO.FileSystem.FileExists(PathOfTempFiles & "Cache.dat") Then
            Try
                ' Cache.dat lists item elements with the attributes id, extention, sizebyte and
                ' MD5. As with the settings, any read or conversion error falls back to an empty
                ' cache rather than failing startup; the exception text is not logged here.
                Dim CacheFilesL As XElement = XElement.Load(PathOfTempFiles & "Cache.dat")
                CacheFiles = (From x In CacheFilesL.Descendants("item") Select key = x.Attribute("id").Value, Cache = New CacheDataStructure With {
                                                  .Extention = x.Attribute("extention").Value, .SizeByte = x.Attribute("sizebyte").Value, .MD5 = x.Attribute("MD5").Value}).ToDictionary(Function(x) x.key, Function(x) x.Cache)
                cacheLoaded = True
            Catch ex As Exception
                cacheLoaded = False
            End Try
            If cacheLoaded Then
                Console.WriteConsole("Кэш файл подключен!", 0, 0)
            Else
                CacheFiles = New Dictionary(Of String, CacheDataStructure)
                Console.WriteConsole("Кэш файл создан повторно в связи с проблемой загрузки Cache.dat", 0, 0)
            End If
        Else
            ' With no cache file yet, startup begins with an empty cache index.
            CacheFiles = New Dictionary(Of String, CacheDataStructure)
            Console.WriteConsole("Кэш файл создан!", 0, 0)
        End If

    End Sub

End Class
