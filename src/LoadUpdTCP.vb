''' <summary>
''' Sends one named request over the shared client and blocks the caller until a reply with the same
''' UID arrives or the one-second timer counts past the timeout. SendQuery subscribes TimerUp_tick
''' and OnMessageReceived, builds the message from UID plus DataQuery pairs, sends it and waits on
''' the auto-reset event. Either handler sets that event. The reply dictionary becomes InDataHash,
''' and an "Ошибка" key or an empty reply makes SendQuery return False.
''' </summary>
Public Class LoadUpdTCP
#Region "Declarations"
    ''' <summary>
    ''' Counts ticks since the request was sent; SendQuery resets it to zero before subscribing the
    ''' timer.
    ''' </summary>
    Private timeTickFree As Byte       'таймаут ожидания (тик таймер)
    Private timeOut As Byte = 20       'таймаут ожидания из настроек (секунды)
    Public saveR As Byte                 'сохранение текущего раздела
    Public saveP As Byte                 'сохранение текущего подраздела
    Private ReadOnly ClientComplitedAutoReset As New Threading.AutoResetEvent(False) 'для проверки успешного заполнения датасета
    Public InDataHash As Concurrent.ConcurrentDictionary(Of String, String)  'входные значения
    Public DataQuery As New Concurrent.ConcurrentDictionary(Of String, String) 'входные данные в упрощённом режиме
    Public ErrData As String                 'пояснение ошибки
    Public ErrBool As Boolean                'состояние ошибки
    Public UIDClass As String                'уникальный номер запроса
    Dim comandWait As String
#End Region
    Private Sub TimerUp_tick(sender As Object, e As EventArgs)
        'обработка таймаута выполнения запросов
        timeTickFree += 1
        ' The check is strictly greater, so with timeOut 20 the wait is released on the 21st tick.
        If timeTickFree > timeOut Then
            ErrData = "Превышено время ожидания ответа."
            ' After a timeout InDataHash is still the empty dictionary made by SendQuery, so
            ' SendQuery adds "Нет данных от сервера" and returns False.
            ClientComplitedAutoReset.Set()
            RemoveHandler UserClient.MessageReceived, AddressOf OnMessageReceived
            RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
            Debug_UpdTCPOffTime += 1
        End If
    End Sub
    Public Sub New()
        saveR = GlobalRPM.Razdel
        saveP = GlobalRPM.Podrazdel
    End Sub
    Public Function SendQuery(ByVal NameQuery As String) As Boolean
        ' обмен
        Try
            timeTickFree = 0
            ErrData = ""
            ErrBool = False
            InDataHash = New Concurrent.ConcurrentDictionary(Of String, String)
            timeOut = Parameters("load_timeout").Value ' выборка таймаута ожидания из настроек 
            AddHandler Timer_1s.Tick, AddressOf TimerUp_tick ' Таймер ожидания ответа
            AddHandler UserClient.MessageReceived, AddressOf OnMessageReceived  ' подписка на событие ПОЛУЧЕНО СООБЩЕНИЕ
            comandWait = NameQuery.ToLower
            ' формирование строки запроса
            UIDClass = Threading.Interlocked.Increment(GlobalUpdIDNumber).ToString
            ' Once the counter reaches 99999 it is reset to 0: a counter at 99998 gives UID 99999,
            ' then becomes 0, so the next UID is 1.
            Threading.Interlocked.CompareExchange(GlobalUpdIDNumber, 0, 99999)
            Dim QueryText As String = ""
            ' The UID goes first, then each DataQuery pair, all added to QueryText with ChrW(1).
            setAMETHYSTMessage("UID", UIDClass, QueryText, ChrW(1))
            For Each i As KeyValuePair(Of String, String) In DataQuery
                setAMETHYSTMessage(i.Key, i.Value, QueryText, ChrW(1))
            Next
            UserClient.SendData(NameQuery.ToLower, QueryText)
            Debug_UpdTCPSend += 1
            ' Only OnMessageReceived or a timeout releases this wait. The event is auto-reset, so
            ' the signal is used up here.
            ClientComplitedAutoReset.WaitOne()
            RemoveHandler Timer_1s.Tick, AddressOf TimerUp_tick
            ' A nonzero Count converts to True, so only a reply with at least one key reaches the
            ' error check.
            If InDataHash.Count Then
                If InDataHash.ContainsKey("Ошибка") Then
                    ErrData = InDataHash("Ошибка")
                    ErrBool = True
                    Console.WriteConsole($"Запрос '{comandWait}' не выполнен. Причина - {ErrData}", 1, 0)
                    Return False
                End If
            Else
                InDataHash.TryAdd("Ошибка", "Нет данных от сервера")
                Return False
            End If
            Return True
        Catch ex As Exception
            Console.WriteConsole($"Ошибка 9: Ошибка класса UPD - {ex.Message}", 1, 0)
            Return False
        End Try
    End Function

    Private Sub OnMessageReceived(sender As ClientVisio, NumberOf As String, Message As Concurrent.ConcurrentDictionary(Of String, String))

        Try
            ' Replies are matched on the lowercased command name and then on the UID, so replies
            ' to other requests are ignored. A message without "UID" throws and is caught below.
            If NumberOf = comandWait Then
                If Message("UID") = UIDClass Then
                    RemoveHandler UserClient.MessageReceived, AddressOf OnMessageReceived  ' отписка от событие ПОЛУЧЕНО СООБЩЕНИЕ
                    Debug_UpdTCPComplete += 1
                    ' The received dictionary replaces the empty one that SendQuery created.
                    InDataHash = Message
                    ClientComplitedAutoReset.Set()
                End If
            End If
        Catch ex As Exception
            Console.WriteConsole($"Ошибка 89: Не удалось обработать запрос. Причина - {ex.Message}", 1, 0)
            Debug_UpdTCPErrors += 1
            Exit Sub
        End Try

    End Sub
End Class
