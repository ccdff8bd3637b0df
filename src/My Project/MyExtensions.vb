Imports System.Reflection

Namespace My
    ''' <summary>
    ''' The project's own My extension (MyType Custom): My.Application is the running WPF
    ''' Application, My.Computer gives the file system and network helpers the code calls.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyWpfExtension
        Friend ReadOnly Property Application As Global.TalmeLin.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.TalmeLin.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As New Global.Microsoft.VisualBasic.Devices.ServerComputer
    End Module
End Namespace

Partial Public Class Application
    ''' <summary>Version and assembly name of this program (My.Application.Info).</summary>
    Friend ReadOnly Property Info As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly())
End Class
