' Declares part of the application class with an empty startup handler.
Imports System.Windows

Partial Public Class Application

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs)

    End Sub
End Class
