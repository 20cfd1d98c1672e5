' Stand-in for one member of My.Computer: Ports.OpenSerialPort. Under Mono a SerialPort never raises
' DataReceived, so SerialPortWrapper would never see a line. The port returned here polls BytesToRead
' and raises DataReceived through SerialPort's own OnDataReceived, as the .NET Framework port does. It polls
' only under Mono: on the .NET Framework the port raises the event by itself, and polling would raise it twice.
Namespace My

    Partial Friend Class MyComputer

        Private ReadOnly m_ports As New PollingPorts()

        Public Shadows ReadOnly Property Ports() As PollingPorts
            Get
                Return m_ports
            End Get
        End Property

    End Class

    Friend Class PollingPorts

        Public Function OpenSerialPort(ByVal portName As String, ByVal baudRate As Integer) As IO.Ports.SerialPort
            Dim port As New PollingSerialPort(portName, baudRate)
            port.Open()
            If Type.GetType("Mono.Runtime") IsNot Nothing Then port.StartPolling()
            Return port
        End Function

    End Class

    Friend Class PollingSerialPort
        Inherits IO.Ports.SerialPort

        Private Shared ReadOnly RaiseDataReceived As Reflection.MethodInfo =
            GetType(IO.Ports.SerialPort).GetMethod("OnDataReceived", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic,
                                                  Nothing, New Type() {GetType(IO.Ports.SerialDataReceivedEventArgs)}, Nothing)
        Private Shared ReadOnly CharsArrived As Object =
            Activator.CreateInstance(GetType(IO.Ports.SerialDataReceivedEventArgs), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public,
                                     Nothing, New Object() {IO.Ports.SerialData.Chars}, Nothing)

        Private m_timer As Threading.Timer
        Private m_busy As Integer

        Public Sub New(ByVal portName As String, ByVal baudRate As Integer)
            MyBase.New(portName, baudRate)
        End Sub

        Public Sub StartPolling()
            m_timer = New Threading.Timer(AddressOf Poll, Nothing, 10, 10)
        End Sub

        Private Sub Poll(ByVal state As Object)
            If Threading.Interlocked.Exchange(m_busy, 1) = 1 Then Return
            Try
                If IsOpen AndAlso BytesToRead > 0 Then RaiseDataReceived.Invoke(Me, New Object() {CharsArrived})
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
                ' The port was closed between the check and the read.
            Finally
                Threading.Interlocked.Exchange(m_busy, 0)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If m_timer IsNot Nothing Then m_timer.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
