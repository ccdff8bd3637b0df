''' <summary>
''' Changes user state that the server also keeps: a material's favorite status, and named numeric
''' or string entries in the shared Parameters dictionary. Favorite changes and non-local numeric
''' parameters go out as LoadUpdTCP queries. Each query is built from key-value pairs in DataQuery
''' and sent by command name, and the result of SendQuery decides success. Errors are logged through
''' Console.WriteConsole at level 1, and favorite errors are also shown through the passed
''' Dispatcher. A completed numeric change of a non-local parameter raises ChangeVariableCompleted.
''' </summary>
Module ModBDFunctions
    Public Event ChangeVariableCompleted(Variable As String, Value As Integer)

    Public Function MBD_SetOrUpdFavorite(Razdel As Byte, Podrazdel As Byte, MaterialID As Integer, AddOrDelete As Boolean, Dispatcher As Windows.Threading.Dispatcher) As Boolean

        Try
            ' The checks run before any network work. A material code of 0 is rejected first, then
            ' a client whose ConnectStatus is False, and both return False after showing a
            ' message.
            If MaterialID = 0 Then Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для добавления материала в избранное необходимо сохранить материал!", "Ошибка FS Visio")) : Return False
            If UserClient.ConnectStatus = False Then Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для добавления или удаления материала из избранного необходима авторизация!" & vbNewLine &
                                "Гости не могут добавлять материал в избранное.", "Ошибка FS Visio")) : Return False

            Dim sendtcp As New LoadUpdTCP

            ' Adding and deleting send the same SetFavorite command with the same fields. Only the
            ' "Удалить" value differs: "Нет" when adding and "Да" when deleting.
            If AddOrDelete = True Then
                sendtcp.DataQuery.TryAdd("Раздел", Razdel.ToString)
                sendtcp.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
                sendtcp.DataQuery.TryAdd("Код материала", MaterialID.ToString)
                sendtcp.DataQuery.TryAdd("Удалить", "Нет")
                ' A refused query shows the server's ErrData, logs it with the material code and
                ' returns False before the success line is written.
                If sendtcp.SendQuery("SetFavorite") = False Then Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка добавления в избранное. Причина:" & vbNewLine & sendtcp.ErrData, "Ошибка FS Visio")) : Console.WriteConsole("Ошибка добавления материала с кодом - " & MaterialID & " в избранное: " & sendtcp.ErrData, 1) : Return False
                Console.WriteConsole("Добавление материала в избранное с кодом - " & MaterialID)
            Else
                sendtcp.DataQuery.TryAdd("Раздел", Razdel.ToString)
                sendtcp.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
                sendtcp.DataQuery.TryAdd("Код материала", MaterialID.ToString)
                sendtcp.DataQuery.TryAdd("Удалить", "Да")
                If sendtcp.SendQuery("SetFavorite") = False Then Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка удаления из избранного. Причина:" & vbNewLine & sendtcp.ErrData, "Ошибка FS Visio")) : Console.WriteConsole("Ошибка удаления материала с кодом - " & MaterialID & " из избранного: " & sendtcp.ErrData, 1) : Return False
                Console.WriteConsole("Удаление материала из избранного с кодом - " & MaterialID)
            End If
            Return True
        Catch ex As Exception
            Console.WriteConsole("Ошибка 25: Не удалось изменить статус избранного материала № " & MaterialID & ". Причина - " & ex.Message, 1)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 25: Не удалось изменить статус избранного материала № " & MaterialID & ". Причина - " & ex.Message, "Ошибка FS Visio"))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' При использовании метода для серверных переменных, сервер будет так же оповещен об изменении, и в ответ пришлет актуальную дату изменения, которая будет обновлена в локальной переменной.
    ''' </summary>
    Public Function SetParameter(ParamName As String, IntValue As Integer, Optional ByRef ErrorStatus As String = "") As Integer
        ' The three guards throw ArgumentException in order: unknown name, value outside
        ' [Min..Max], value already equal. All are caught below, so the message lands in
        ' ErrorStatus and the current value is returned. With Min 0 and Max 10, passing 12 leaves
        ' the parameter unchanged.
        Try
            If Parameters.ContainsKey(ParamName) = False Then Throw New ArgumentException("Не найден указанный параметр")
            If IntValue > Parameters(ParamName).Max OrElse IntValue < Parameters(ParamName).Min Then Throw New ArgumentException("Значение параметра не входит в диапазон значений [" & Parameters(ParamName).Min & ".." & Parameters(ParamName).Max & "]")
            If Parameters(ParamName).Value = IntValue Then Throw New ArgumentException("Параметр уже равен указанному значению")

            ' The entry is read into a local, changed and written back, so Parameters already
            ' holds the new value before the server is asked.
            Dim myDataVariable = Parameters(ParamName)

            Dim oldvalue As Integer = myDataVariable.Value
            myDataVariable.Value = IntValue
            Parameters(ParamName) = myDataVariable
            Console.WriteConsole("Значение параметра [" & ParamName & "] изменено (" & oldvalue & " >> " & IntValue & ")")

            ' Parameters marked local stop here, with no event. Non-local ones are sent to the
            ' server only while the user is authorized; otherwise the change stays local and the
            ' event still fires.
            If Not Parameters(ParamName).isLocal Then
                If UserClient.AutorizationStatus Then
                    Dim setQuery As New LoadUpdTCP
                    setQuery.DataQuery.TryAdd("Переменная", ParamName)
                    setQuery.DataQuery.TryAdd("Значение", IntValue.ToString)
                    ' On refusal the old value is written back before throwing, so Parameters and
                    ' the returned value match the server again, and the error text goes to
                    ' ErrorStatus.
                    If setQuery.SendQuery("SetUParameter") = False Then myDataVariable.Value = oldvalue : Parameters(ParamName) = myDataVariable : Throw New ArgumentException("Ошибка 17: Сервер прислал - " & setQuery.ErrData)
                    ' The reply carries the change date as a number, which is parsed with ICult
                    ' and stored in the entry.
                    myDataVariable.DateChanged = Double.Parse(setQuery.InDataHash("Дата изменения"), ICult)
                    Parameters(ParamName) = myDataVariable
                End If
                RaiseEvent ChangeVariableCompleted(ParamName, IntValue)
            End If
        Catch ex As Exception
            ErrorStatus = ex.Message
            Console.WriteConsole("Параметр не изменен. " & ex.Message, 1)
        End Try
        ' An unknown name has no value to return; 0 stands for it.
        Return If(Parameters.ContainsKey(ParamName), Parameters(ParamName).Value, 0)
    End Function

    ''' <summary>
    ''' The string overload only replaces StrValue. It has no range or equality checks, sends no
    ''' server query and raises no event.
    ''' </summary>
    Public Function SetParameter(ParamName As String, StringValue As String) As String
        Try
            Dim myDataVariable = Parameters(ParamName)
            Dim oldvalue As String = myDataVariable.StrValue
            myDataVariable.StrValue = StringValue
            Parameters(ParamName) = myDataVariable
        Catch ex As Exception
            Console.WriteConsole("Параметр [" & ParamName & "] не изменен. " & ex.Message, 1)
        End Try
        Return Parameters(ParamName).StrValue
    End Function

End Module
