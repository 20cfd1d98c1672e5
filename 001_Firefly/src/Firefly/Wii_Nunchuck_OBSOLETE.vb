' Publishes seven Wii Nunchuck readings and a status message from a SerialPortWrapper, and
' re-solves itself on a Windows Forms timer so the values refresh. SolveInstance attaches the
' cleanup handlers once, switches the timer on or off from the Timer input, stores Rate in
' delaytime and fetches a wrapper when none is held or the port number changes. Each tick expires
' the solution only when Clock has passed TickCount, then moves TickCount forward by delaytime, so
' Rate sets a minimum gap between re-solves on top of the timer interval. Removing the document or
' deleting the component stops the timer and detaches the matching handler.
Option Explicit On

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports Rhino.Geometry
Imports System.Drawing
Imports System.Windows.Forms


Namespace Firefly
Public Class Wii_Nunchuck_OBSOLETE
    Inherits GH_Component

    Sub New()
        MyBase.New("Wii Nunchuck", "Wii Nunchuck", "This component will allow you to read all of the sensor values from the Wii Nunchuck. Note: This component is meant to be used in tandem with the Wii Nunchuck Arduino Sketch which can be downloaded from the Firefly website at: http://www.sensorkits.example.", "Firefly", "Other Inputs")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("ada71089-4672-4792-9ff5-313bb88b9f00")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_WiiNunchuck
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property
    Private MyPort As SerialPortWrapper
    ''' <summary>
    ''' Track whether the document-removal and deletion handlers are attached so each is added only
    ''' once.
    ''' </summary>
    Dim m_eventDocRemoved As Boolean = False
    Dim m_eventObjectsDeleted As Boolean = False

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Start Reading Values", "Start", "Input an Boolean value (True/False) to start receiving values from the Arduino.  Note: You must first open the serial connection by using the Open Port component (Firefly/Boards/Open Port) before setting the Start input value to True.", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("PortNumber", "Port", "The Port Number has to be the same Serial Port assigned in the Arduino Sketch.  You can find which COM port you are using by clicking on the Tools>Serial Port button on the Arduino IDE.", GH_ParamAccess.item)
        pManager.AddBooleanParameter("Start Timer", "Timer", "Input a Boolean value (True/False) to start the Timer", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("Timer Rate", "Rate", "Time interval (ms) to wait after the solution has been expired", GH_ParamAccess.item, 0)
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
    ''' <summary>
    ''' Runs for every document the server removes; it stops the timer and unsubscribes only when
    ''' that document is this component's, or the component no longer has one.
    ''' </summary>
    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)
        Dim ghdoc As GH_Document = MyBase.OnPingDocument()
        If (ghdoc Is Nothing OrElse ghdoc Is doc) Then
            tmrEvent.Enabled = False
            RemoveHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If
    End Sub

    ''' <summary>
    ''' Clearing the flag means a later solve of this component attaches the deletion handler again.
    ''' </summary>
    Private Sub ObjectsDeleted(ByVal sender As Object, ByVal e As GH_DocObjectEventArgs)
        If (e.Objects.Contains(Me)) Then
            tmrEvent.Enabled = False
            RemoveHandler CType(sender, GH_Document).ObjectsDeleted, AddressOf ObjectsDeleted
            m_eventObjectsDeleted = False
        End If
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        If (Not m_eventDocRemoved) Then
            m_eventDocRemoved = True
            AddHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If

        If (Not m_eventObjectsDeleted) Then
            m_eventObjectsDeleted = True
            AddHandler MyBase.OnPingDocument().ObjectsDeleted, AddressOf ObjectsDeleted
        End If

        Dim Startserialportflag As Boolean = Nothing
        ' Port has no default, so an unset input leaves COMnumber at 0 and the name becomes
        ' "COM0".
        Dim COMnumber As Integer = Nothing
        DA.GetData(0, Startserialportflag)
        DA.GetData(1, COMnumber)
        ' The Timer input drives tmrEvent.Enabled directly and before the Rate check, so a
        ' negative Rate still leaves the timer running or stopped as requested.
        DA.GetData(2, tmrEvent.Enabled)
        DA.GetData(3, delaytime)

        ' A negative Rate ends the solve with no outputs set and the held wrapper untouched.
        If delaytime < 0 Then Exit Sub

        ' The wrapper is fetched again when the port number changes.
        If MyPort Is Nothing OrElse MyPort.PortName <> "COM" & COMnumber Then MyPort = GetAPort("COM" & COMnumber)

        ' Only this first branch sets outputs 0 to 6, in output order from Sharedpinval(0) to (6);
        ' the other three explain whether Start or the open port is missing.
        If Startserialportflag And MyPort.IsOpen Then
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
    ''' Ticks run on the UI thread; the interval keeps the library default and is independent of
    ''' Rate.
    ''' </summary>
    Private WithEvents tmrEvent As New Timer()
    ''' <summary>
    ''' Rate in milliseconds, added to the clock reading at each accepted tick; with 0, any tick
    ''' whose reading has moved on triggers a re-solve.
    ''' </summary>
    Dim delaytime As Integer = Nothing
    ''' <summary>
    ''' Clock reading that a tick must exceed before it re-solves.
    ''' </summary>
    Private TickCount As Long

    ''' <summary>
    ''' Reads MyPort directly, so a solve must have set that field first.
    ''' </summary>
    Public Function GetPortValue() As String
        Return MyPort.SharedStoredValue
    End Function

    ''' <summary>
    ''' The timer is off while the handler works and switched back on at the end, which restarts its
    ''' interval from that point.
    ''' </summary>
    Private Sub tmrEvent_Tick(sender As Object, e As EventArgs) Handles tmrEvent.Tick
        tmrEvent.Enabled = False
        If Clock.ElapsedMilliseconds > TickCount Then
            ' With Rate = 500 and a reading of 1000, TickCount becomes 1500, so every tick reading
            ' 1500 or less does nothing and the next re-solve waits for the first tick after it.
            TickCount = Clock.ElapsedMilliseconds + delaytime
            ExpireSolution(True)
        End If
        tmrEvent.Enabled = True
    End Sub
End Class
End Namespace
