' A WPF test window whose handlers each try out one control or API. The constructor hooks
' AssemblyResolve so that a few named dependencies are loaded from resources embedded in the
' running assembly, and the Closed handler unhooks it again. The handlers mostly stand alone, but
' a few fields carry state between them: the two stack panels that tw_b1 swaps, the XAML text
' passed from RTFTEST_SAVE to RTFTEST_LOAD, and the counters read by the key handler and
' button_Click.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Shapes
Imports TalmeLin.ModFS
Imports Unosquare.FFME

Public Class TestWin
    ''' <summary>
    ''' The two panels tw_b1 swaps into tw_scroll1, so anything tw_b2 or tw_b4 adds to one panel
    ''' stays there while the other is shown.
    ''' </summary>
    Private Tw_sSave As New StackPanel
    Private Tw_sSave2 As New StackPanel

    Public Sub New()
        InitializeComponent()
        ' Registered here and removed in TestWin_Closed, so the handler only lives as long as the
        ' window; Library.FFmpegDirectory names the folder where the media library looks for its
        ' FFmpeg binaries before TestPlayer opens a file.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AppDomain_AssemblyResolve
        Library.FFmpegDirectory = "E:\FF"
    End Sub
    Private Sub TestWin_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AppDomain_AssemblyResolve
    End Sub
    Private Function AppDomain_AssemblyResolve(sender As Object, e As System.ResolveEventArgs) As System.Reflection.Assembly
        Try
            ' Only these three names are served from resources; any other request falls through
            ' and returns Nothing, so the runtime goes on with its normal lookup failure.
            If e.Name.Contains("WpfAnimatedGif") OrElse e.Name.Contains("ffme.win") OrElse e.Name.Contains("FFmpeg.AutoGen") Then
                ' e.Name is the full display name, so only the part before the first comma is
                ' kept. For example, "ffme.win, Version=…" resolves to the resource
                ' "TalmeLin.ffme.win.dll".
                Dim AssemblyResName = String.Format("TalmeLin.{0}.dll", e.Name.Split(","c)(0))
                Dim myAssembly As Assembly = Assembly.GetExecutingAssembly()
                ' GetManifestResourceStream returns Nothing when no resource has that exact name,
                ' which leads to the logged message instead of a load.
                Using str = myAssembly.GetManifestResourceStream(AssemblyResName)
                    If str IsNot Nothing Then
                        Return Assembly.Load(ToBytes(str))
                    Else
                        Console.WriteConsole("Критическая ошибка! Не удалось подключить сборку " & AssemblyResName, 0, 0)
                    End If
                End Using
            End If
        Catch ex As Exception
            Console.WriteConsole("Критическая ошибка в подключении сборок - " & ex.Message, 0, 0)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Copies the rest of a stream into a byte array; a seekable stream presizes the buffer to its
    ''' full length to avoid regrowing.
    ''' </summary>
    Private Function ToBytes(instance As IO.Stream) As Byte()
        Dim capacity As Integer = If(instance.CanSeek, Convert.ToInt32(instance.Length), 0)
        Using buffer As New IO.MemoryStream(capacity)
            Dim count As Integer
            ' New Byte(4096) gives 4097 elements, because VB takes the upper bound, not the
            ' length.
            Dim array = New Byte(4096) {}
            Do
                ' Read returns 0 only at end of stream, so the last pass writes zero bytes and
                ' ends the loop.
                count = instance.Read(array, 0, array.Length)
                buffer.Write(array, 0, count)
            Loop While count > 0
            Return buffer.ToArray()
        End Using
    End Function
    Private Sub B1_Click(sender As Object, e As RoutedEventArgs) Handles B1.Click
        ' TryParse uses the current culture, so whether the text is accepted depends on the
        ' machine's date format.
        Dim tmpString As String = dateB.Text
        Dim tmpDate As Date
        If Date.TryParse(tmpString, tmpDate) Then
            T1.Text = "Return - " + dateB.Text
        Else
            T1.Text = "Return - false"
        End If

        ' Adds two ParamButton2 instances to S1 on every click, one with a fixed height and one
        ' with a long description and no height set.
        Dim Ce As New Ab_Setting_ParamButton2
        With Ce
            .Width = 200
            .Height = 100
            .TextDecsr = "Проверка"
            .StatusCheck = 1
        End With
        S1.Children.Add(Ce)
        Ce = New Ab_Setting_ParamButton2
        With Ce
            .Width = 200
            .TextDecsr = "Торали ыва  fsf ыва fsd s df ыва sd fsf а ыва "
            .StatusCheck = 0
        End With
        S1.Children.Add(Ce)
    End Sub

    Private Sub B2_Click(sender As Object, e As RoutedEventArgs) Handles B2.Click
        Try
            ' GetFiles gathers the full list before the loop, so renaming inside it doesn't
            ' disturb the walk.
            For Each foundFile As String In FileIO.FileSystem.GetFiles(textBox.Text, FileIO.SearchOption.SearchAllSubDirectories)
                Dim fMFF As String = FileIO.FileSystem.GetFileInfo(foundFile).Name
                ' Cuts the name, extension included, at its last hyphen and then adds the
                ' extension back: "clip-01.mp4" gives "clip" plus ".mp4", that is "clip.mp4". If a
                ' rename fails, for example because the target name exists, the empty Catch also
                ' ends the loop, leaving the remaining files untouched.
                If fMFF.Contains("-") Then
                    fMFF = fMFF.Remove(fMFF.LastIndexOf("-"))
                    FileIO.FileSystem.RenameFile(foundFile, fMFF & FileIO.FileSystem.GetFileInfo(foundFile).Extension)
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Tracks whether AnimTestEL is running, so each click alternates between start and stop.
    ''' </summary>
    Private tmpAnim As Boolean = False
    Private Sub StartAnimTest_Click(sender As Object, e As RoutedEventArgs) Handles StartAnimTest.Click
        If tmpAnim = False Then
            AnimTestEL.StartAnimation()
        Else
            AnimTestEL.StopAnimation()
        End If
        tmpAnim = Not tmpAnim
    End Sub

    Private EasterEgg_1 As Integer = 0
    ''' <summary>
    ''' EasterEgg_1 counts progress through a fixed key order: G, S, K, T, C, J, C, 2, 3, 0, then 9
    ''' shows the message and resets it to 0. A wrong letter or digit from the sequence resets it,
    ''' but G and 9 out of turn leave it alone, and keys not listed never change it.
    ''' </summary>
    Private Sub TestWin_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.Key
            Case Key.G
                If EasterEgg_1 = 0 Then
                    EasterEgg_1 += 1
                End If
            Case Key.S
                If EasterEgg_1 = 1 Then
                    EasterEgg_1 += 1
                Else
                    EasterEgg_1 = 0
                End If
            Case Key.K
                If EasterEgg_1 = 2 Then
                    EasterEgg_1 += 1
                Else
                    EasterEgg_1 = 0
                End If
            Case Key.T
                If EasterEgg_1 = 3 Then
                    EasterEgg_1 += 1
                Else
                    EasterEgg_1 = 0
                End If
            Case Key.C
                If EasterEgg_1 = 4 Or EasterEgg_1 = 6 Then
                    EasterEgg_1 += 1
                Else
                    EasterEgg_1 = 0
                End If
            Case Key.J
                If EasterEgg_1 = 5 Then
                    EasterEgg_1 += 1
                Else
                    EasterEgg_1 = 0
                End If
            Case Key.D2
                If EasterEgg_1 = 7 Then
                    EasterEgg_1 += 1
                Else
                    EasterEgg_1 = 0
                End If
            Case Key.D3
                If EasterEgg_1 = 8 Then
                    EasterEgg_1 += 1
                Else
                    EasterEgg_1 = 0
                End If
            Case Key.D0
                If EasterEgg_1 = 9 Then
                    EasterEgg_1 += 1
                Else
                    EasterEgg_1 = 0
                End If
            Case Key.D9
                If EasterEgg_1 = 10 Then
                    MsgBox("Упс... Нашли пасхалку? Что-ж..." & vbCrLf & "Адресую ее в честь первого тестера, мелкого работяги и просто засранца - Пети Смирнова." & vbCrLf & "Да прибудет с вами жареная картошка с кефиром!", , "ПРИЧЕМ ЗДЕСЬ ПЫЛЕСОС???")
                    EasterEgg_1 = 0
                End If
        End Select
    End Sub

    Private Sub tw_b1_Click(sender As Object, e As RoutedEventArgs) Handles tw_b1.Click
        ' On the first click Content is whatever the XAML set, which is neither panel, so Tw_sSave
        ' is shown first.
        If tw_scroll1.Content Is Tw_sSave Then
            tw_scroll1.Content = Tw_sSave2
        Else
            tw_scroll1.Content = Tw_sSave
        End If
    End Sub
    Private Sub tw_b2_Click(sender As Object, e As RoutedEventArgs) Handles tw_b2.Click
        ' Content must be a StackPanel at this point, so these buttons only work once tw_b1 has
        ' put one of the saved panels in place.
        CType(tw_scroll1.Content, StackPanel).Children.Add(New Button With {.Content = "Проверка"})
    End Sub
    Private Sub tw_b4_Click(sender As Object, e As RoutedEventArgs) Handles tw_b4.Click
        CType(tw_scroll1.Content, StackPanel).Children.Add(New Ellipse With {.Height = 20})
    End Sub
    Private Sub tw_b5_Click(sender As Object, e As RoutedEventArgs) Handles tw_b5.Click
        Dim tmpDate As New Date(2000, 1, 1)
        ' Shows OLE Automation day numbers; the second is larger by the days in the year that
        ' follows, 366 here because that year is a leap year.
        MsgBox(tmpDate.ToOADate())
        MsgBox(tmpDate.AddYears(1).ToOADate())
    End Sub
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        Dim tmpStack As StackPanel = tw_s1
        tmpStack.Children.Add(New Button)
    End Sub

    Private Sub GIFtestB_Click(sender As Object, e As RoutedEventArgs) Handles GIFtestB.Click
        Try
            ' 0 To 50 is inclusive, so each click adds 51 images.
            For i = 0 To 50
                Dim tmpTCPI As New TCPImage
                GIFtestP.Children.Add(tmpTCPI)
            Next
        Catch ex As Exception
            MsgBox("11111")
        End Try
    End Sub

    Private Sub RTFTEST_SAVE_Click(sender As Object, e As RoutedEventArgs) Handles RTFTEST_SAVE.Click
        Dim textRange As TextRange = New TextRange(RTF_data.Document.ContentStart, RTF_data.Document.ContentEnd)
        Dim strm As New StringWriter()
        ' Serializes the whole FlowDocument as XAML text, which RTFTEST_LOAD later parses back
        ' into a new document.
        XamlWriter.Save(RTF_data.Document, strm)
        tmpStrRtf = strm.ToString()
        MsgBox(tmpStrRtf)
    End Sub

    Private tmpStrRtf As String
    Private Sub RTFTEST_LOAD_Click(sender As Object, e As RoutedEventArgs) Handles RTFTEST_LOAD.Click
        If tmpStrRtf Is Nothing Then Return
        ' TryCast yields Nothing when the parsed root isn't a FlowDocument.
        RTF_data.Document = TryCast(XamlReader.Parse(tmpStrRtf), FlowDocument)
    End Sub

    Private Sub ImL_Click(sender As Object, e As RoutedEventArgs) Handles ImL.Click

    End Sub

    Private tmpBool As Boolean = False
    Private Conter As Integer = 0
    ''' <summary>
    ''' On the first size change only, animates the height from 0 to the current height over one
    ''' second. Conter counts every size change, including those the animation itself causes, and
    ''' button_Click shows that count.
    ''' </summary>
    Private Sub button_LayoutUpdated(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles button.SizeChanged
        If tmpBool = False Then
            button.BeginAnimation(HeightProperty, New System.Windows.Media.Animation.DoubleAnimation(0, button.ActualHeight, TimeSpan.FromSeconds(1)))
            tmpBool = Not tmpBool
        End If
        Conter += 1
    End Sub

    Private Sub button_Click(sender As Object, e As RoutedEventArgs) Handles button.Click
        MsgBox(Conter)
    End Sub

    Private Sub TestPlayer_Click(sender As Object, e As RoutedEventArgs) Handles TestPlayer.Click
        ' Opening goes through the FFME element, so it depends on the FFmpeg folder set in the
        ' constructor.
        Media.Open(New System.Uri("C:\Users\User\AppData\Local\Vendor\Games\Игры на ПК\1\3926\VidM.mp4"))
    End Sub
End Class
