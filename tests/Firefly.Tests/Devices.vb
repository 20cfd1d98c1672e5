Imports System.Diagnostics
Imports System.IO

''' <summary>The device and server stand-ins the device tests run against, started as their users start them.</summary>
Public Module Devices

    Public Function Repo(path As String) As String
        Return IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../../..", path))
    End Function

    ''' <summary>Runs a stand-in program and keeps the lines it prints.</summary>
    Public NotInheritable Class StandIn
        Implements IDisposable

        Private ReadOnly m_process As Process
        Private ReadOnly m_lines As New List(Of String)

        Public Sub New(file As String, arguments As String)
            Dim info As New ProcessStartInfo(file, arguments) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Environment.CurrentDirectory}
            m_process = Process.Start(info)
            AddHandler m_process.OutputDataReceived, Sub(sender, e)
                                                         If e.Data Is Nothing Then Return
                                                         SyncLock m_lines
                                                             m_lines.Add(e.Data)
                                                         End SyncLock
                                                     End Sub
            m_process.BeginOutputReadLine()
        End Sub

        Public Function Lines() As List(Of String)
            SyncLock m_lines
                Return m_lines.ToList()
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not m_process.HasExited Then m_process.Kill()
            m_process.WaitForExit()
        End Sub

    End Class

    ''' <summary>The Arduino emulator, linked as COM(port) in the working folder.</summary>
    Public Function StartBoard(port As Integer, mode As String) As StandIn
        Dim board As New StandIn(Repo("stubs/arduino/arduino"), port & " " & mode)
        Assert.True(PumpUntil(Function() board.Lines().Count > 0, 5000), "the Arduino stand-in did not start")
        Return board
    End Function

    ''' <summary>Opens COM(port) through an Open Port component, as a definition does first.</summary>
    Public Function OpenPort(port As Integer) As Open_Port
        Dim open = Place(New Open_Port(), True, port, 115200)
        Assert.StartsWith("Hooray", CStr(Value(open, 0)))
        Return open
    End Function

    ''' <summary>Solves the component again until its first output has a value (the board's first line arrived).</summary>
    Public Function ReadUntilData(component As GH_Component) As Boolean
        Return PumpUntil(Function()
                             Resolve(component)
                             Return Output(component, 0).Count > 0 AndAlso CStr(Value(component, 0)) <> ""
                         End Function, 5000)
    End Function

End Module
