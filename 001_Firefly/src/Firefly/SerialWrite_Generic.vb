' Sends a text value as a line to a serial port when Start is true, echoes that text on Out and
' reports the port state on Msg. Each solution reads the inputs, makes sure the port wrapper
' matches the requested COM number, and then writes through SendInfo, but only if the port is
' already open. The wrapper comes from GetAPort, and this component closes it only when the Port
' input changes.
Imports Grasshopper.Kernel
Imports System.Drawing
Imports Rhino.Geometry
Imports Microsoft.VisualBasic

Imports System.Resources
Imports System.IO.Ports
Imports GH_IO
Imports GH_IO.Serialization

Namespace Firefly
Public Class SerialWrite_Generic
    Inherits GH_Component

    ''' <summary>
    ''' Wrapper for the port named by the Port input; Nothing until the first solution, then
    ''' replaced whenever the port number changes.
    ''' </summary>
    Dim MyPort As SerialPortWrapper

    Public Sub New()
        MyBase.New("Serial Write (Generic)", "Write", "Write a string value to the Serial Port.", "Firefly", "Arduino & I/O Boards")
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("3903caae-09a8-401d-8758-3b0f8774df52")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Serial_Write_yellow
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            ' Quinary places the component in the fifth section of its toolbar panel.
            Return Grasshopper.Kernel.GH_Exposure.quinary
        End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)

        'Boolean Expression to start writing values
        pManager.AddBooleanParameter("Start Writing Values", "Start", "Input an boolean value (True/False) to start writing values to the serial port.  Note: You must first open the serial connection by using the Open Port component (Firefly/Boards/Open Port) before setting the Start input value to True.", GH_ParamAccess.item, False)

        'Text input to send output to Com port.
        pManager.AddTextParameter("Write Data", "Data", "String to write to the Serial Port", GH_ParamAccess.item)

        'Integer input to select the serial port.
        pManager.AddIntegerParameter("PortNumber", "Port", "The port number has to be the same serial port assigned in the Arduino sketch.  You can find which COM port you are using by using the Ports Available component (Firefly/Boards/Ports Available).", GH_ParamAccess.item)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)

        pManager.AddTextParameter("Arduino Output", "Out", "Returns the string that will be sent to the serial port.", GH_ParamAccess.item)
        pManager.AddTextParameter("Status Message", "Msg", "Current status of serial port", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        Dim StartWriting As Boolean = Nothing
        DA.GetData(0, StartWriting)
        Dim mySendData As String = Nothing
        DA.GetData(1, mySendData)

        ' Out echoes the Data text whenever Start is true, even when the port is closed and
        ' nothing is actually written.
        If StartWriting Then
            DA.SetData(0, mySendData)
        End If

        Dim PortNumber As Integer = Nothing
        DA.GetData(2, PortNumber)

        ' Port 3 maps to the name COM3. When the number changes, the old wrapper is closed before
        ' a new one is fetched, so switching from COM3 to COM4 calls ClosePort on COM3 first.
        If MyPort Is Nothing Then
            'Open the designated COM port
            MyPort = GetAPort("COM" & PortNumber)
        ElseIf MyPort.PortName <> "COM" & PortNumber Then
            'If a new port is selected, close the old port and open the new port
            MyPort.ClosePort()
            MyPort = GetAPort("COM" & PortNumber)        'Open the designated COM port
        End If

        ' Writing happens only in the first branch; the other three combinations of Start and the
        ' open state just report status.
        If StartWriting And MyPort.IsOpen Then
            ' Each solution with Start true and an open port sends the current Data text once, so
            ' the write repeats every time the component is solved again.
            SendInfo(mySendData)
            DA.SetData(1, "Now writing values to the serial port.")
        ElseIf StartWriting And (Not MyPort.IsOpen) Then
            DA.SetData(1, "Woops, it seems that you tried to start writing data to the serial port before it was open.  Try using the Open Port component to open the serial connection before setting the Start boolean to True.")
        ElseIf Not StartWriting And Not MyPort.IsOpen Then
            DA.SetData(1, "The serial port is closed. Try using the Open Port component to open the serial port before begining to write values to the serial port.")
        ElseIf Not StartWriting And MyPort.IsOpen Then
            DA.SetData(1, "The serial port is open so you may begin writing data by setting the Start boolean value to True.")
        End If

    End Sub

    ''' <summary>
    ''' Sends the text through the wrapper's WriteLine; MyPort is Nothing until the first solution,
    ''' so calling this earlier dereferences Nothing.
    ''' </summary>
    Public Sub SendInfo(ByVal mySendData As String)
        MyPort.WriteLine(mySendData)
    End Sub

End Class
End Namespace
