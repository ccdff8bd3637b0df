' Fetches the filter records for the current GlobalRPM section and subsection over LoadUpdTCP and
' stores them in FiltersData. Init sends a "GetFilters" query; on failure it reports
' TCPClient.ErrData in ErrorBlock and the console and returns, and on success it rebuilds the set
' from the reply. GetText_FromTo turns one filter record into a display label.
Imports System.Collections.Concurrent

Public Class Top_FilterPanel
    Public Property FiltersData As HashSet(Of ConcurrentDictionary(Of String, String))
    Private ParentEls As ConcurrentDictionary(Of ConcurrentDictionary(Of String, String), El_ContentShower)
    Private ChildEls As ConcurrentDictionary(Of ConcurrentDictionary(Of String, String), El_CheckBox)

    Public EditedFilters As Dictionary(Of String, String)
    Public Sub Init()
        'Подготовка запроса
        Dim TCPClient As New LoadUpdTCP
        ' TryAdd leaves any key already in DataQuery unchanged.
        TCPClient.DataQuery.TryAdd("Раздел", GlobalRPM.Razdel.ToString)
        TCPClient.DataQuery.TryAdd("Подраздел", GlobalRPM.Podrazdel.ToString)
        If TCPClient.SendQuery("GetFilters") = False Then
            'Ошибка при подключении к серверу или обработке
            Dispatcher.Invoke(Sub() ErrorBlock.Text = "Ошибка получения данных фильтра: " & TCPClient.ErrData)
            Console.WriteConsole("Ошибка получения данных фильтра: " & TCPClient.ErrData, 1, 0)
            Exit Sub
        Else
            'Создание структуры данных
            FiltersData = New HashSet(Of ConcurrentDictionary(Of String, String))
            For Each D In ModUserClient.getBlockFromMessages(TCPClient.InDataHash("Данные"), ChrW(3))

                FiltersData.Add(D)
                If D("Родитель") = "0" Then 'Данный фильтр цепляется на саму панель

                End If
            Next
        End If
    End Sub
    Public Function GetFiltersString() As String
    End Function
    ''' <summary>
    ''' A non-empty "Имя" wins over the range. Otherwise От="10", До="" gives "От 10", and От="10",
    ''' До="20" gives "От 10 До 20". A missing key throws KeyNotFoundException.
    ''' </summary>
    Public Shared Function GetText_FromTo(FilterData As ConcurrentDictionary(Of String, String)) As String
        If String.IsNullOrEmpty(FilterData("Имя")) = False Then Return FilterData("Имя")
        If String.IsNullOrEmpty(FilterData("От")) = True And String.IsNullOrEmpty(FilterData("До")) = True Then Return "Любое значение"
        If String.IsNullOrEmpty(FilterData("От")) = False And String.IsNullOrEmpty(FilterData("До")) = True Then Return "От " & FilterData("От")
        If String.IsNullOrEmpty(FilterData("От")) = True And String.IsNullOrEmpty(FilterData("До")) = False Then Return "До " & FilterData("До")
        Return "От " & FilterData("От") & " До " & FilterData("До")
    End Function

End Class
