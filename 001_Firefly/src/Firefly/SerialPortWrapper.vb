' Wraps a SerialPort and assembles incoming text into CRLF-terminated lines, keeping only the
' newest complete line and its comma-split fields for polling readers. SerialPort raises
' DataReceived on its own thread, and HandleComPort runs there, appending to TempBuffer. Callers
' set PortName, call OpenSerialPort, read SharedStoredValue or Sharedpinval, and call ClosePort
' when done.
Imports System.IO.Ports

Namespace Firefly
Public Class SerialPortWrapper


#Region " Shared Serial Port code "
    ''' <summary>
    ''' Declared WithEvents so the Handles clause follows the field when OpenSerialPort assigns a
    ''' new port object.
    ''' </summary>
    Private WithEvents SharedSerialPort As New SerialPort
    Private TempBuffer As String = String.Empty 'Used as a temporary buffer for data while collecting data from the COM port

    Private _PortName As String
    Private _SharedStoredValue As String = String.Empty
    Private _Sharedpinval As String()

    ''' <summary>
    ''' Set True on the first complete line and never reset inside this class.
    ''' </summary>
    Private _DataReceived As Boolean = False

    Public Property PortName() As String
        Get
            Return _PortName
        End Get
        Set(ByVal value As String)
            _PortName = value
        End Set
    End Property

    Public ReadOnly Property Sharedpinval() As String()
        Get
            Return _Sharedpinval
        End Get

    End Property

    Public Property SharedStoredValue() As String
        Get
            Return _SharedStoredValue
        End Get
        Set(ByVal Value As String)
            _SharedStoredValue = Value
        End Set
    End Property

    Public Property DataReceived() As Boolean
        Get
            Return _DataReceived
        End Get
        Set(ByVal value As Boolean)
            _DataReceived = value
        End Set
    End Property

    Private _Portoutmsg As String = String.Empty
    Public Property Portoutmsg() As String
        Get
            Return _Portoutmsg
        End Get
        Set(ByVal value As String)
            _Portoutmsg = value
        End Set
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return SharedSerialPort.IsOpen
        End Get
    End Property

    Public Sub WriteLine(ByVal Message As String)
        SharedSerialPort.WriteLine(Message)
    End Sub

    Private _Baudrate As Integer = 0

    Public Sub OpenSerialPort(ByVal BaudRate As Integer)
        _Baudrate = BaudRate
        If SharedSerialPort Is Nothing Then
            SharedSerialPort = New SerialPort
        End If

        If Not SharedSerialPort.IsOpen Then
            ' Opens PortName, which must already be set, and replaces the field with the opened
            ' port, moving the DataReceived handler to it.
            SharedSerialPort = My.Computer.Ports.OpenSerialPort(_PortName, BaudRate)
        End If
    End Sub

    Public ReadOnly Property theBaudrate() As Integer
        Get
            Return _Baudrate
        End Get
    End Property

    Public Sub ClosePort()
        If SharedSerialPort IsNot Nothing Then
            If SharedSerialPort.IsOpen Then
                SharedSerialPort.Close()
            End If
            ' The field still refers to the disposed port; a later OpenSerialPort replaces it
            ' because a closed port reports IsOpen as False.
            SharedSerialPort.Dispose()
        End If
    End Sub

    Private Delegate Sub HandleComPortDelegate()

    Private Sub SharedSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SharedSerialPort.DataReceived
        Try
            Dim ComDelegate As New HandleComPortDelegate(AddressOf HandleComPort)
            ' Invoke runs HandleComPort synchronously on the event thread; nothing is marshalled
            ' to the UI.
            ComDelegate.Invoke()
        Catch ex As Exception
            ErrorLog("SerialRead", "CPort_DataReceived", ex.ToString())
        End Try
    End Sub

    Private Sub HandleComPort()
        Try
            TempBuffer += SharedSerialPort.ReadExisting()
            ' Reads "12,3" then "4" & vbCrLf & "5" store "12,34" and split it to {"12", "34"}. The
            ' newest complete line is stored, and the start of the next one stays buffered.
            If InStr(TempBuffer, vbCrLf) > 0 Then
                Dim lines() As String = Split(TempBuffer, vbCrLf)
                ' The second-to-last element is the newest complete line, and any earlier lines in
                ' the same chunk are dropped. For "1,2\r\n3,4\r\n5", "3,4" is stored and "5" stays
                ' buffered.
                _SharedStoredValue = lines(lines.Length - 2)
                _DataReceived = True
                _Sharedpinval = _SharedStoredValue.Split(","c)
                TempBuffer = lines(lines.Length - 1)
            End If

        Catch ex As Exception
            ErrorLog("SerialRead", "HandleComPort", ex.ToString())
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Reports the open state through Portoutmsg, creating an unopened port first if the field is
    ''' Nothing.
    ''' </summary>
    Friend Sub CheckPortStatus()
        If SharedSerialPort Is Nothing Then
            SharedSerialPort = New SerialPort()
        End If

        If Not SharedSerialPort.IsOpen() Then
            Portoutmsg = "The serial port is closed. You must first open the serial port before reading or writing values from the Arduino."
            Return
        ElseIf SharedSerialPort.IsOpen() Then
            Portoutmsg = "Hooray! The serial port is open and you may now begin reading or writing data to the serial port."
        End If
    End Sub
#End Region

End Class
End Namespace
