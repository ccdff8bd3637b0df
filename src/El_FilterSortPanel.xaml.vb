''' <summary>
''' Checkbox holding a filter's string dictionary; Init stores it and titles the box with the text
''' Top_FilterPanel.GetText_FromTo builds.
''' </summary>
Public Class Top_FilterEl_CheckBox
    Inherits El_CheckBox

    Public Property Data As Concurrent.ConcurrentDictionary(Of String, String)

    Sub Init(FilterData As Concurrent.ConcurrentDictionary(Of String, String))
        Me.Data = FilterData
        Me.Title = Top_FilterPanel.GetText_FromTo(FilterData)
    End Sub

End Class
