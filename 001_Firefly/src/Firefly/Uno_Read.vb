' Turns pin readings kept by a serial-port wrapper into nine integer outputs, six analog and three
' digital, plus a status message. Each solution reads Start and Port, makes sure the wrapper
' matches the requested COM port, and copies the wrapper's stored pin values only when Start is
' true and the port is open. The component has no timer of its own, so the values refresh only
' when something else expires its solution.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports Rhino.Geometry
Imports Microsoft.VisualBasic

Imports System.Resources
Imports System.IO.Ports
Imports GH_IO
Imports GH_IO.Serialization

Namespace Firefly
Public Class Uno_Read
    Inherits GH_Component

    ''' <summary>
    ''' Nothing until the first solution; whenever the Port input names a different COM port, the
    ''' old wrapper is closed and then replaced.
    ''' </summary>
    Dim MyPort As SerialPortWrapper

    Public Sub New()
        MyBase.New("Uno Read", "Uno Read", _
                   "This component will read values to all corresponding digital" & _
                   System.Environment.NewLine & "and analog pins on the Arduino Uno board. This component" & _
                   System.Environment.NewLine & "will also work with older Arduino Duemilanove, Diecimilla," & _
                   System.Environment.NewLine & "or Lillypad board.  Use the Timer component to update the" & _
                   System.Environment.NewLine & "sensor values in real-time. Note: This component" & _
                   System.Environment.NewLine & "is meant to be used in tandem with the Firefly Firmata" & _
                   System.Environment.NewLine & "Arduino Sketch which can be downloaded from the Firefly" & _
                   System.Environment.NewLine & "website at: http://www.devicelab.example.", _
                   "Firefly", "Arduino & I/O Boards")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("229ebcaf-f120-4b07-806f-7dc0086dcba0")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Uno_Read
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return Grasshopper.Kernel.GH_Exposure.secondary
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)

        'Boolean Expression to start reading values
        pManager.AddBooleanParameter("Start Reading Values", "Start", "Input a Boolean value (True/False) to start receiving values from the Arduino", GH_ParamAccess.item, False)

        'Integer input to select the serial port.
        pManager.AddIntegerParameter("PortNumber", "Port", "The Port Number has to be the same Serial Port assigned in the Arduino Sketch.  You can find which COM port you are using by clicking on the Tools>Serial Port button on the Arduino IDE.", GH_ParamAccess.item)

    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)


        ' Output indices 0 to 8 are filled in this order from Sharedpinval entries 0 to 8, and
        ' index 9 carries the message; reordering these lines changes which pin lands on which
        ' output.
        pManager.AddIntegerParameter("Analog Pin 0", "APin0", "Incoming sensor value from Analog In Pin 0", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 1", "APin1", "Incoming sensor value from Analog In Pin 1", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 2", "APin2", "Incoming sensor value from Analog In Pin 2", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 3", "APin3", "Incoming sensor value from Analog In Pin 3", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 4", "APin4", "Incoming sensor value from Analog In Pin 4", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 5", "APin5", "Incoming sensor value from Analog In Pin 5", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 2", "DPin2", "Incoming sensor value from Digital In Pin 2", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 4", "DPin4", "Incoming sensor value from Digital In Pin 4", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 7", "DPin7", "Incoming sensor value from Digital In Pin 7", GH_ParamAccess.item)
        pManager.AddTextParameter("Status Message", "Msg", "Current status of Serial Port", GH_ParamAccess.item)

    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        Dim StartReading As Boolean = Nothing
        DA.GetData(0, StartReading)
        Dim PortNumber As Integer = Nothing
        DA.GetData(1, PortNumber)

        ' Port 5 gives the name COM5; switching to 6 closes the COM5 wrapper before GetAPort is
        ' asked for COM6.
        If MyPort Is Nothing Then
            'Open the designated COM port
            MyPort = GetAPort("COM" & PortNumber)
        ElseIf MyPort.PortName <> "COM" & PortNumber Then
            'If a new port is selected, close the old port and open the new port
            MyPort.ClosePort()
            MyPort = GetAPort("COM" & PortNumber)        'Open the designated COM port
        End If

        GetPortValue()

        ' Pin outputs are set only in this branch; in the other three combinations of Start and
        ' the open state, only the message is set for this solution.
        If StartReading And MyPort.IsOpen Then
            For i As Integer = 0 To 8
                ' Each stored pin value is converted with CType to match the integer output type.
                DA.SetData(i, CType(MyPort.Sharedpinval(i), Integer))
            Next
            DA.SetData(9, "Now reading values from the Arduino board.")
        ElseIf StartReading And (Not MyPort.IsOpen) Then
            DA.SetData(9, "Woops, it seems that you tried to start reading from the Arduino board before opening the Serial Port.  Try using the Open Port component to open the serial connection before setting the Start boolean to True.")
        ElseIf Not StartReading And Not MyPort.IsOpen Then
            DA.SetData(9, "The serial port is closed. Try using the Firefly Open Port component to open the serial port before begining to read values from the Arduino.")
        ElseIf Not StartReading And MyPort.IsOpen Then
            DA.SetData(9, "The serial port is open so you may begin reading data from the serial port by setting the Start boolean value to True.")
        End If

    End Sub

    ''' <summary>
    ''' Returns the wrapper's stored text value rather than the per-pin values; MyPort is Nothing
    ''' until the first solution, so an earlier call dereferences Nothing.
    ''' </summary>
    Public Function GetPortValue() As String
        GetPortValue = MyPort.SharedStoredValue
    End Function

End Class

End Namespace
