' Keeps one TCP connection to a server and translates a tag-byte binary protocol in both
' directions. Connect opens the socket, builds the shared BinaryWriter and queues DoRead on the
' thread pool. DoRead loops reading a tag byte and its payload, then either raises an event or
' signals the BufferTCPFiles objects. The send methods write the same frame layouts, holding
' SendDataLock for each frame so frames from different threads don't interleave. A read failure on
' the current connection, or an exception from an event handler, goes through the private Dispose,
' which clears the login state and raises Disposed.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Public Class ClientVisio
    Public myClient As TcpClient
    Private Writer As BinaryWriter

    Public ConnectStatus As Boolean
    Public AutorizationStatus As Boolean
    Public myNick As String
    Public myID As Integer = 0
    Public myGroup As String = "Гость"
    Public myPrivilegies As Byte = 0
    Public myFriendsCount As Integer = 0

    ''' <summary>
    ''' First byte of every frame, written by the send methods and matched by DoRead, so both sides
    ''' must agree on these values.
    ''' </summary>
    Private Const READ_SYSTEM As Byte = 0
    Private Const READ_MESSAGE As Byte = 8
    Private Const READ_EVENT As Byte = 9
    Private Const READ_EVENTDATA As Byte = 20 'в будущем

    Private Const READ_FILE_READY As Byte = 10
    Private Const READ_FILE_PART As Byte = 11
    Private Const READ_FILE_OK As Byte = 12
    Private Const READ_FILE_ERROR As Byte = 13

    ''' <summary>
    ''' Held while a whole frame is written, so the tag, header and payload written by one thread
    ''' reach the stream together.
    ''' </summary>
    Private SendDataLock As Object = New Object

#Region "Events"

    Public Event MessageReceived(sender As ClientVisio, NumberOf As String, Message As Concurrent.ConcurrentDictionary(Of String, String))
    Public Event FileReceived(sender As ClientVisio, NumberOf As Byte, PartArray As Byte())
    Public Event EventReceived(sender As ClientVisio, TypeEvent As Byte)
    Public Event ChatMessageReceived(sender As ClientVisio, DataMessage As Concurrent.ConcurrentDictionary(Of String, String))
    Public Event ConnectToServer()
    Public Event Disposed(obj As Object)

#End Region

#Region "Connect&Read"
    ''' <summary>
    ''' Any earlier client is closed first, which makes its DoRead loop fail; that loop then sees it
    ''' no longer owns myClient and skips Dispose. On any exception this returns False with
    ''' ConnectStatus still False, so every send stays a no-op.
    ''' </summary>
    Public Function Connect(Server As String, Port As Integer) As Boolean
        Try
            ConnectStatus = False
            AutorizationStatus = False
            If myClient IsNot Nothing Then myClient.Close()
            myClient = New TcpClient(Server, Port)
            Writer = New BinaryWriter(myClient.GetStream)
            ConnectStatus = True

            ' Writer is already set and ConnectStatus is True here, so handlers of this event can
            ' send at once, before reading starts.
            RaiseEvent ConnectToServer()
            ThreadPool.QueueUserWorkItem(AddressOf DoRead)

            Return True
        Catch ex As Exception


            Return False
        End Try
    End Function

    Sub DoRead(obj As Object)
        ' Snapshot of the client, so the catch below can tell whether a reconnect has replaced it.
        Dim Client As TcpClient = myClient
        Try
            Dim Stream As NetworkStream = Client.GetStream
            Dim Reader As BinaryReader = New BinaryReader(Stream)
            Dim NumberOfFile As Byte
            Dim LengthByteArray As Integer
            Dim Message As String
            Dim NameMessage As String
            Do
                ' READ_FILE_READY and unknown tags read no payload, so the next byte is taken as a
                ' new tag.
                Select Case Reader.ReadByte()
                    Case READ_SYSTEM
                        NameMessage = Reader.ReadString
                        Message = Reader.ReadString
                        Try
                            ' The payload string is split by getDataFromMessages with ChrW(1) as
                            ' the separator. A handler exception is logged through Dispose, but
                            ' the loop keeps reading.
                            RaiseEvent MessageReceived(Me, NameMessage, getDataFromMessages(Message, ChrW(1)))
                        Catch ex As Exception
                            Dispose("Ошибка 49: Обработка блока данных #" & READ_SYSTEM & " выдало исключение. " & ex.Message)
                        End Try

                    Case READ_MESSAGE
                        NameMessage = Reader.ReadString
                        Try
                            RaiseEvent ChatMessageReceived(Me, getDataFromMessages(NameMessage, ChrW(1)))
                        Catch ex As Exception
                            Dispose("Ошибка 49: Обработка блока данных #" & READ_MESSAGE & " выдало исключение. " & ex.Message)
                        End Try

                    Case READ_EVENT
                        Dim TypeEvent As Byte = Reader.ReadByte()
                        Try
                            RaiseEvent EventReceived(Me, TypeEvent)
                        Catch ex As Exception
                            Dispose("Ошибка 49: Обработка блока данных #" & READ_EVENT & " выдало исключение. " & ex.Message)
                        End Try

                    ' Layout matches SendFPart: index byte, Int32 length, then that many raw
                    ' bytes. A 5-byte part arrives as 11, index, 05 00 00 00 and then the 5 bytes.
                    Case READ_FILE_PART
                        NumberOfFile = Reader.ReadByte()
                        LengthByteArray = Reader.ReadInt32()
                        Dim BYTEArray As Byte() = ReadPart(Reader, LengthByteArray)
                        Try
                            RaiseEvent FileReceived(Me, NumberOfFile, BYTEArray)
                        Catch ex As Exception
                            Dispose("Ошибка 49: Обработка блока данных #" & READ_FILE_PART & " выдало исключение. " & ex.Message)
                        End Try

                    Case READ_FILE_OK
                        ' The index byte is read only to keep the stream aligned. The
                        ' acknowledgement just wakes whichever sender is waiting on DataSended.
                        NumberOfFile = Reader.ReadByte()

                        Try
                            If BufferTCPFiles.SendFileClass IsNot Nothing Then
                                BufferTCPFiles.SendFileClass.DataSended.Set()
                            End If
                        Catch ex As Exception
                            Dispose("Ошибка 49: Обработка блока данных #" & READ_FILE_OK & " выдало исключение. " & ex.Message)
                        End Try

                    Case READ_FILE_ERROR
                        NumberOfFile = Reader.ReadByte()
                        Dim Message_ As String = Reader.ReadString

                        Try
                            ' Errors for an index with no registered loader are read and dropped.
                            If BufferTCPFiles.LoadFilesClasses.ContainsKey(NumberOfFile) = True Then
                                BufferTCPFiles.LoadFilesClasses(NumberOfFile).OnError(Message_)
                            End If
                        Catch ex As Exception
                            Dispose("Ошибка 49: Обработка блока данных #" & READ_FILE_ERROR & " выдало исключение. " & ex.Message)
                        End Try

                    Case READ_FILE_READY

                End Select
            Loop While Stream.CanRead
        Catch ex As Exception
            ' Reached on stream end (ReadByte throws) or a socket error. Closing the snapshot
            ' never touches a newer client.
            Client.Close()
            If Client Is myClient Then Dispose("Сервер AMETHYST принудительно разорвал существующее подключение. Причина - " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads up to Length bytes in chunks of at most 81920. For example, 200000 bytes arrive as
    ''' 81920, 81920 and 36160. If Read returns 0, it stops early and returns a shorter array.
    ''' Length 0 gives an empty array. A negative Length throws into DoRead's outer catch, which
    ''' closes the connection.
    ''' </summary>
    Private Shared Function ReadPart(Reader As BinaryReader, Length As Integer) As Byte()
        If Length < 0 Then Throw New ArgumentOutOfRangeException("Length")
        Using Buffer As New MemoryStream()
            ' Math.Min keeps small parts from allocating the full 81920; for Length 0, the bound
            ' -1 yields an empty array.
            Dim Chunk As Byte() = New Byte(Math.Min(Length, 81920) - 1) {}
            Dim Remaining As Integer = Length
            While Remaining > 0
                Dim Count As Integer = Reader.Read(Chunk, 0, Math.Min(Remaining, Chunk.Length))
                If Count = 0 Then Exit While
                Buffer.Write(Chunk, 0, Count)
                Remaining -= Count
            End While
            Return Buffer.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The socket is not closed here. Clearing ConnectStatus makes later sends silently do nothing.
    ''' </summary>
    Private Sub Dispose(Message As String)
        ConnectStatus = False
        AutorizationStatus = False
        myNick = ""
        myGroup = ""
        ' The trailing 1, 0 arguments are passed through as they stand.
        Console.WriteConsole(Message, 1, 0)
        RaiseEvent Disposed(Me)
    End Sub
#End Region

#Region "Sender Data"
    ''' <summary>
    ''' Writes synchronously on the caller's thread. BinaryWriter gives each string a length prefix,
    ''' which lets ReadString on the other side find its end. Write failures are logged, never
    ''' thrown.
    ''' </summary>
    Public Sub SendData(NameMessage As String, data As String)

        If ConnectStatus = True Then
            Try
                SyncLock SendDataLock
                    Writer.Write(READ_SYSTEM)
                    Writer.Write(NameMessage)
                    Writer.Write(data)
                    Writer.Flush()
                End SyncLock
            Catch ex As Exception
                Console.WriteConsole("Ошибка 44: READ_SYSTEM выдало исключение - " & ex.Message, 1, 0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Queued on the pool, so this returns before the frame is written. Its order against frames
    ''' sent directly, such as SendFPart, isn't guaranteed.
    ''' </summary>
    Public Sub SendFStart(indexOfFile As Byte)

        If ConnectStatus = True Then
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Try
                        SyncLock SendDataLock
                            Writer.Write(READ_FILE_READY)
                            Writer.Write(indexOfFile)
                            Writer.Flush()
                        End SyncLock
                    Catch ex As Exception
                        Console.WriteConsole("Ошибка 44: READ_FILE_READY выдало исключение - " & ex.Message, 1, 0)
                    End Try
                End Sub)
        End If
    End Sub

    Public Sub SendFPart(indexOfFile As Byte, byteArray As Byte())

        If ConnectStatus = True Then
            Try
                SyncLock SendDataLock
                    Writer.Write(READ_FILE_PART)
                    Writer.Write(indexOfFile)
                    ' The Int32 length prefix is what ReadPart on the receiving side relies on. A
                    ' Nothing array throws inside the Try and is only logged.
                    Writer.Write(byteArray.Length)
                    Writer.Write(byteArray)
                    Writer.Flush()
                End SyncLock
            Catch ex As Exception
                Console.WriteConsole("Ошибка 44: READ_FILE_PART выдало исключение - " & ex.Message, 1, 0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Like SendFStart, queued on the pool, so several queued frames may go out in any order.
    ''' </summary>
    Public Sub SendFOk(indexOfFile As Byte)

        If ConnectStatus = True Then
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Try
                        SyncLock SendDataLock
                            Writer.Write(READ_FILE_OK)
                            Writer.Write(indexOfFile)
                            Writer.Flush()
                        End SyncLock
                    Catch ex As Exception
                        Console.WriteConsole("Ошибка 44: READ_FILE_OK выдало исключение - " & ex.Message, 1, 0)
                    End Try
                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' The message string follows the index, matching the READ_FILE_ERROR branch of DoRead.
    ''' </summary>
    Public Sub SendFError(indexOfFile As Byte, Message As String)

        If ConnectStatus = True Then
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Try
                        SyncLock SendDataLock
                            Writer.Write(READ_FILE_ERROR)
                            Writer.Write(indexOfFile)
                            Writer.Write(Message)
                            Writer.Flush()
                        End SyncLock
                    Catch ex As Exception
                        Console.WriteConsole("Ошибка 44: READ_FILE_ERROR выдало исключение - " & ex.Message, 1, 0)
                    End Try
                End Sub)
        End If
    End Sub
#End Region


End Class
