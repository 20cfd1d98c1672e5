' Publishes seven Wii Nunchuck readings and a status message taken from a SerialPortWrapper. Each
' solve reads the Start flag and port number, obtains a wrapper from GetAPort for the name "COM"
' plus that number, and closes and replaces the held wrapper when the number changes.
' Sharedpinval(0) to (6) are copied to outputs 0 to 6 only when Start is true and the port is
' open; the text output reports which of the four Start/open combinations holds.
Option Explicit On

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports Rhino.Geometry
Imports System.Drawing
Imports System.Windows.Forms


Namespace Firefly
Public Class Wii_Nunchuck
    Inherits GH_Component

    Sub New()
        MyBase.New("Wii Nunchuck", "Wii Nunchuck", "This component will read all of the sensor values from" & Environment.NewLine & "the Wii Nunchuck. Note: This component is meant to" & Environment.NewLine & "be used in tandem with the Wii Nunchuck Arduino Sketch" & Environment.NewLine & "which can be downloaded from the Firefly website at:" & Environment.NewLine & "http://www.sensorkits.example.", "Firefly", "Arduino & I/O Boards")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("0fdb270b-307c-4d67-8d0a-cb8a0f26f626")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_WiiNunchuck
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.septenary
        End Get
    End Property
    ''' <summary>
    ''' Held across solves and replaced only when the port name built from the Port input changes.
    ''' </summary>
    Private MyPort As SerialPortWrapper

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Start Reading Values", "Start", "Input an Boolean value (True/False) to start receiving values from the Arduino.  Note: You must first open the serial connection by using the Open Port component (Firefly/Boards/Open Port) before setting the Start input value to True.", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("PortNumber", "Port", "The Port Number has to be the same Serial Port assigned in the Arduino Sketch.  You can find which COM port you are using by clicking on the Tools>Serial Port button on the Arduino IDE.", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddIntegerParameter("Accelerometer X", "AccX", "Returns the accelerometer X value", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Accelerometer Y", "AccY", "Returns the accelerometer Y value", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Accelerometer Z", "AccZ", "Returns the accelerometer Z value", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Joystick X", "JoyX", "Returns the joystick value of the X-axis", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Joystick Y", "JoyY", "Returns the joystick value of the Y-axis", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Z Button", "Zbut", "Returns the status of the Z button", GH_ParamAccess.item)
        pManager.AddIntegerParameter("C Button", "Cbut", "Returns the status of the C button", GH_ParamAccess.item)
        pManager.AddTextParameter("Status Message", "Msg", "Current status of Serial Port", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim Startserialportflag As Boolean = Nothing
        Dim COMnumber As Integer = Nothing

        ' Port has no default, so when it is unset GetData leaves COMnumber at 0 and the name
        ' becomes "COM0"; an unset Start reads as False.
        DA.GetData(0, Startserialportflag)
        DA.GetData(1, COMnumber)

        ' A changed port number closes the old wrapper before fetching the new one, so this
        ' component does not leave the previous port open.
        If MyPort Is Nothing Then
            MyPort = GetAPort("COM" & COMnumber)
        ElseIf MyPort.PortName <> "COM" & COMnumber Then
            MyPort.ClosePort()
            MyPort = GetAPort("COM" & COMnumber)
        End If

        GetPortValue()

        ' The four branches cover every Start/open combination; outputs 0 to 6 receive values only
        ' in this first branch and stay empty otherwise.
        If Startserialportflag And MyPort.IsOpen Then
            ' Sharedpinval indices 0 to 6 map in order onto AccX, AccY, AccZ, JoyX, JoyY, Zbut and
            ' Cbut.
            For i As Integer = 0 To 6
                DA.SetData(i, MyPort.Sharedpinval(i))
            Next
            DA.SetData(7, "Now reading values from the Arduino board.")
        ElseIf Startserialportflag And (Not MyPort.IsOpen) Then
            DA.SetData(7, "Woops, it seems that you tried to start reading from the Arduino board before opening the Serial Port.  Try using the Open Port component to open the serial connection before setting the Start boolean to True.")
        ElseIf (Not Startserialportflag) And (Not MyPort.IsOpen) Then
            DA.SetData(7, "The serial port is closed. Try using the Firefly Open Port component to open the serial port before begining to read values from the Arduino.")
        ElseIf (Not Startserialportflag) And (MyPort.IsOpen) Then
            DA.SetData(7, "The serial port is open so you may begin reading data from the serial port by setting the Start boolean value to True.")
        End If
    End Sub
    ''' <summary>
    ''' Reads MyPort directly, so it relies on a solve having set that field first.
    ''' </summary>
    Public Function GetPortValue() As String
        Return MyPort.SharedStoredValue
    End Function
End Class
End Namespace
