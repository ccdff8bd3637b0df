''' <summary>
''' Rescales FastSelect and AutoMarking font sizes via ModFS.getVSize after markup loads.
''' </summary>
Public Class EditEl_Str
    Public Sub New()
        InitializeComponent()
        FastSelect.FontSize = ModFS.getVSize(FastSelect.FontSize)
        AutoMarking.FontSize = ModFS.getVSize(AutoMarking.FontSize)
    End Sub
End Class
