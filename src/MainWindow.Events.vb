Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Handler of MainWindow.RPMChanged (raised by GoToRPM after a move to another section,
''' sub-section or menu).
''' </summary>
Public Delegate Sub RPMChangedEventHandler(obj As Object)
''' <summary>
''' Handler of MainWindow.FSOptionMenuChanged (raised by BeginLoadOptionPR when an About page opens).
''' </summary>
Public Delegate Sub FSOptionMenuChangedEventHandler(obj As Object)

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Raising this with no subscribers does nothing. Handlers run one after another on the
    ''' thread that calls RaiseEvent, in the order they were attached.
    ''' </summary>
    Public Event RPMChanged As RPMChangedEventHandler
    ''' <summary>
    ''' This is a public field, not a property, so WPF bindings cannot target it and nothing is
    ''' notified when it changes. Any UI that shows it must be updated in code.
    ''' </summary>
    Public IsNewVersionAvalible As Boolean
    ''' <summary>
    ''' Declared as String, not Boolean. Until assigned it is Nothing.
    ''' </summary>
    Public IsNotifyExist As String
    ''' <summary>
    ''' The handler signature is fixed by FSOptionMenuChangedEventHandler. Dispatch works as for
    ''' RPMChanged.
    ''' </summary>
    Public Event FSOptionMenuChanged As FSOptionMenuChangedEventHandler

End Class
