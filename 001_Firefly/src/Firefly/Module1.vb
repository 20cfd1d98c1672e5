' Keeps one shared list of serial port wrappers, looked up by port name, so every caller asking
' for the same name gets the same wrapper. It also has a helper that appends error lines to a text
' file. GetAPort creates and registers a wrapper the first time a name is requested, and
' RemovePort closes and drops wrappers.
Option Explicit On
Option Strict Off

Imports System.Web
Imports System.IO.File
Imports GH_IO.Serialization
Imports System.Drawing.Color

Namespace Firefly
Public Module Module1

    ''' <summary>
    ''' This is module-level, so every component instance in the process shares the same list.
    ''' </summary>
    Private Ports As New List(Of SerialPortWrapper)

    ''' <summary>
    ''' Milliseconds since the plug-in first used it. Unlike Environment.TickCount it never wraps, so
    ''' the timers' due times can be added to and compared after any uptime.
    ''' </summary>
    Friend ReadOnly Clock As Stopwatch = Stopwatch.StartNew()

    ''' <summary>
    ''' Searches by name before creating anything, so two requests for "COM3" return one object. On
    ''' an exception the error is logged and Nothing is returned.
    ''' </summary>
    Public Function GetAPort(ByVal PortName As String) As SerialPortWrapper
        Try
            For Each TestPort As SerialPortWrapper In Ports
                If TestPort.PortName = PortName Then
                    Return TestPort
                End If
            Next
            Dim myPort As New SerialPortWrapper()
            myPort.PortName = PortName
            Ports.Add(myPort)
            Return myPort
        Catch ex As Exception
            ErrorLog("Module1", "GetAPort", ex.ToString())
            Return Nothing
        End Try
    End Function

    Friend Sub RemovePort(ByVal PortName As String)
        ' Walks a copy so that Remove does not disturb the enumeration, and closes each matching
        ' wrapper before it leaves the list.
        For Each p As SerialPortWrapper In Ports.ToArray()
            If p.PortName = PortName Then
                p.ClosePort()
                Ports.Remove(p)
            End If
        Next
    End Sub

    Friend Sub ErrorLog(ByVal sModule As String, ByVal sRoutine As String, ByVal Message As String)
        ' The True flag appends, so each call adds one " :: "-separated line to errorlog.txt.
        My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData & "\errorlog.txt", _
                                            sModule & " :: " & _
                                            sRoutine & " :: " & _
                                            Message & " :: " & _
                                            Environment.NewLine, True)
    End Sub

End Module
End Namespace
