Imports Grasshopper
Imports Grasshopper.Kernel
Imports System.ComponentModel

Namespace Firefly
''' <summary>
''' Reads a Mega board over serial and fills 26 integer pin outputs plus a status text. Outputs are
''' only filled when Start is True and the port is open.
''' </summary>
Public Class Mega_Read
    Inherits GH_Component

    ''' <summary>
    ''' Made by GetAPort for the name "COM" plus the Port input. It is replaced when that name
    ''' changes between solutions.
    ''' </summary>
    Dim MyPort As SerialPortWrapper       ' holds an instance of this port class

    Public Sub New()
        MyBase.New("Mega Read", "Mega Read", _
                   "This component will read values to all corresponding digital" & Environment.NewLine & _
                   "and analog pins on an Arduino Mega board. Use the Timer" & Environment.NewLine & _
                   "component (Parameters/Special/Timer) to update the" & Environment.NewLine & _
                   "sensor values in real-time. Note: This component is meant" & Environment.NewLine & _
                   "to be used in tandem with the Firefly Firmata Arduino" & Environment.NewLine & _
                   "Sketch which can be downloaded from the Firefly website" & Environment.NewLine & _
                   "at: http://www.boardexperiments.example.", "Firefly", "Arduino & I/O Boards")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Saved documents find this component by this GUID, so it must never change.
            Return New Guid("8b874c07-d6c0-4588-9601-fda8bc6d1eb0")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Mega_Read_yellow
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.tertiary
        End Get
    End Property

#Region "Inputs and Outputs"
    ''' <summary>
    ''' SolveInstance reads the inputs by position: 0 is Start and 1 is Port. Reordering them breaks
    ''' those reads.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Start Reading Values", "Start", "Input an Boolean value (True/False) to start receiving values from the Arduino", GH_ParamAccess.item, False)
        ' This input has no default. If nothing is connected, userPortnumber keeps its initial 0
        ' and the name becomes "COM0".
        pManager.AddIntegerParameter("PortNumber", "Port", "The Port Number has to be the same Serial Port assigned in the Arduino Sketch.  You can find which COM port you are using by clicking on the Tools>Serial Port button on the Arduino IDE.", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Output positions are fixed. 0 to 15 are analog pins 0 to 15, 16 to 25 are digital pins 22 to
    ''' 31, and 26 is the status text. Adding a pin shifts the status index used in SolveInstance.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddIntegerParameter("Analog Pin 0", "APin0", "Incoming sensor value from Analog In Pin 0", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 1", "APin1", "Incoming sensor value from Analog In Pin 1", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 2", "APin2", "Incoming sensor value from Analog In Pin 2", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 3", "APin3", "Incoming sensor value from Analog In Pin 3", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 4", "APin4", "Incoming sensor value from Analog In Pin 4", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 5", "APin5", "Incoming sensor value from Analog In Pin 5", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 6", "APin6", "Incoming sensor value from Analog In Pin 6", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 7", "APin7", "Incoming sensor value from Analog In Pin 7", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 8", "APin8", "Incoming sensor value from Analog In Pin 8", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 9", "APin9", "Incoming sensor value from Analog In Pin 9", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 10", "APin10", "Incoming sensor value from Analog In Pin 10", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 11", "APin11", "Incoming sensor value from Analog In Pin 11", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 12", "APin12", "Incoming sensor value from Analog In Pin 12", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 13", "APin13", "Incoming sensor value from Analog In Pin 13", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 14", "APin14", "Incoming sensor value from Analog In Pin 14", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 15", "APin15", "Incoming sensor value from Analog In Pin 15", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 22", "DPin22", "Incoming sensor value from Digital In Pin 22", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 23", "DPin23", "Incoming sensor value from Digital In Pin 23", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 24", "DPin24", "Incoming sensor value from Digital In Pin 24", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 25", "DPin25", "Incoming sensor value from Digital In Pin 25", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 26", "DPin26", "Incoming sensor value from Digital In Pin 26", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 27", "DPin27", "Incoming sensor value from Digital In Pin 27", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 28", "DPin28", "Incoming sensor value from Digital In Pin 28", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 29", "DPin29", "Incoming sensor value from Digital In Pin 29", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 30", "DPin30", "Incoming sensor value from Digital In Pin 30", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 31", "DPin31", "Incoming sensor value from Digital In Pin 31", GH_ParamAccess.item)
        pManager.AddTextParameter("Status Message", "Msg", "Current status of Serial Port", GH_ParamAccess.item)
    End Sub
#End Region

#Region " SolveInstance "
    ''' <summary>
    ''' Runs on every solution. It makes sure MyPort matches the Port input, then sets either the
    ''' pin values or only a status message.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' ------------------ getting user's data from gh component from input parameters ----------------------

        Dim userBoolean As Boolean                'creating a variable called userBoolean to access user's data
        DA.GetData(0, userBoolean)                'getting the 1st piece of user's data from input port (0)
        Dim userPortnumber As Integer
        DA.GetData(1, userPortnumber)

        ' ------------------ Open port and get values -----------------

        ' First make sure port exists:
        If MyPort Is Nothing Then
            ' For example, a Port input of 3 gives the name "COM3".
            MyPort = GetAPort("COM" & userPortnumber)
        ElseIf MyPort.PortName <> "COM" & userPortnumber Then
            ' Replace port:
            MyPort.ClosePort()
            ' The old wrapper is closed before its reference is dropped, and a new one is taken
            ' for the new name.
            MyPort = GetAPort("COM" & userPortnumber)
        End If

        GetPortValue()          'call get Port_Value function 

        ' ------------------ Set data passed from inputs to outputs ------------------

        If (userBoolean = True) And MyPort.IsOpen Then   ' if the user's Boolean Input is True AND the Port is Open then Set Output Data
            ' 0 To 25 is inclusive, so this is 26 values, one per pin output. Sharedpinval must
            ' hold at least 26 entries in the same order as the outputs.
            For i = 0 To 25
                DA.SetData(i, CInt(MyPort.Sharedpinval(i)))
            Next
            ' Index 26 is the status output, directly after the 26 pin outputs.
            DA.SetData(26, "Now reading values from the Arduino board.")

        ElseIf (userBoolean = True) And (MyPort.IsOpen = False) Then  ' if the user violates any of the three true options above then pass waring message
            ' In this branch and the two below, only the status is set and the pin outputs stay
            ' empty.
            DA.SetData(26, "Woops, it seems that you tried to start reading from the Arduino board before opening the Serial Port.  Try using the Open Port component to open the serial connection before setting the Start boolean to True.")

        ElseIf (userBoolean = False) And MyPort.IsOpen = False Then
            DA.SetData(26, "The serial port is closed. Try using the Firefly Open Port component to open the serial port before begining to read values from the Arduino.")
        ElseIf (userBoolean = False) And MyPort.IsOpen = True Then
            DA.SetData(26, "The serial port is open so you may begin reading data from the serial port by setting the Start boolean value to True.")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Needs MyPort to be set already, which SolveInstance does before calling this.
    ''' </summary>
    Public Function GetPortValue() As String
        GetPortValue = MyPort.SharedStoredValue
    End Function

End Class

'We need this workaround for reasons described bellow:
' I created an obsolete version of the Mega_Read component a long time time ago. It was constantly producing errors, so I revised it and deleted the obsolete component. Howerver there were a number of users using the obsolete version, and I do not have the code to repair the obsolete components (It is in some sort of back up copy: 2012_08_01), so the component must exist in the compiled library, otherwise it will simply be red. What I have done here is re-write the code for the obsolete component partly based on a backup version from 2012_08_01 (good), and partly from memory of//the final working version as it is not 1:1 with the working version (not ideal, again why a lot of effort to complete more robust components, better to start working on other stuff). At the very least this will allow users to find the new component and replace the old.  The old will not work again though.
' http://en.wikipedia.org/wiki/Disachronology
Public Class Mega_Read_OBSOLETE
    Inherits GH_Component

    ''' <summary>
    ''' Hidden version kept so existing files that hold its GUID still open. It has 4 inputs, 8
    ''' digital pins (34 to 41) and the status at index 24. This layout must stay as it is for those
    ''' files.
    ''' </summary>
    Dim MyPort As SerialPortWrapper       ' holds an instance of this port class

    Public Sub New()
        MyBase.New("Mega Read", "Mega Read", _
                   "Using the Firefly Mega sketch, this component will read values for the " & _
                   "corresponding digital and analog pins on an Arduino Mega board.  Note: " & _
                   "This component is meant to be used in tandem with the Firefly Mega Arduino Sketch " & _
                   "which can be downloaded from the Firefly website at: " & _
                   "http://www.boardexperiments.example.", "Firefly", "I/O Boards")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Existing files resolve this component by this GUID, so it must stay identical.
            Return New Guid("d79f7c96-3ce3-49f0-bf00-5e57760c921f")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Mega_Read_yellow
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            ' Hidden keeps it off the toolbar while saved documents can still load it.
            Return GH_Exposure.hidden
        End Get
    End Property

#Region "Inputs and Outputs"
    ''' <summary>
    ''' Positions 0 to 3 are read by index in SolveInstance. A Rate below 0 makes the solve exit
    ''' early.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Start Reading Values", "Start", "Input an Boolean value (True/False) to start receiving values from the Arduino", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("PortNumber", "Port", "The Port Number has to be the same Serial Port assigned in the Arduino Sketch.  You can find which COM port you are using by clicking on the Tools>Serial Port button on the Arduino IDE.", GH_ParamAccess.item)
        pManager.AddBooleanParameter("Start Timer", "Timer", "Input a Boolean value (True/False) to start the Timer", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("Timer Rate", "Rate", "Time interval (ms) to wait after the solution has been expired", GH_ParamAccess.item, 0)
    End Sub

    ''' <summary>
    ''' 0 to 15 are analog pins, 16 to 23 are digital pins 34 to 41, and 24 is the status text.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddIntegerParameter("Analog Pin 0", "APin0", "Incoming sensor value from Analog In Pin 0", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 1", "APin1", "Incoming sensor value from Analog In Pin 1", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 2", "APin2", "Incoming sensor value from Analog In Pin 2", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 3", "APin3", "Incoming sensor value from Analog In Pin 3", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 4", "APin4", "Incoming sensor value from Analog In Pin 4", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 5", "APin5", "Incoming sensor value from Analog In Pin 5", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 6", "APin6", "Incoming sensor value from Analog In Pin 6", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 7", "APin7", "Incoming sensor value from Analog In Pin 7", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 8", "APin8", "Incoming sensor value from Analog In Pin 8", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 9", "APin9", "Incoming sensor value from Analog In Pin 9", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 10", "APin10", "Incoming sensor value from Analog In Pin 10", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 11", "APin11", "Incoming sensor value from Analog In Pin 11", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 12", "APin12", "Incoming sensor value from Analog In Pin 12", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 13", "APin13", "Incoming sensor value from Analog In Pin 13", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 14", "APin14", "Incoming sensor value from Analog In Pin 14", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Analog Pin 15", "APin15", "Incoming sensor value from Analog In Pin 15", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 34", "DPin34", "Incoming sensor value from Digital In Pin 34", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 35", "DPin35", "Incoming sensor value from Digital In Pin 35", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 36", "DPin36", "Incoming sensor value from Digital In Pin 36", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 37", "DPin37", "Incoming sensor value from Digital In Pin 37", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 38", "DPin38", "Incoming sensor value from Digital In Pin 38", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 39", "DPin39", "Incoming sensor value from Digital In Pin 39", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 40", "DPin40", "Incoming sensor value from Digital In Pin 40", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Digital Pin 41", "DPin41", "Incoming sensor value from Digital In Pin 41", GH_ParamAccess.item)
        pManager.AddTextParameter("Status Message", "Msg", "Current status of Serial Port", GH_ParamAccess.item)
    End Sub
#End Region

#Region " SolveInstance "

    ' This event handler will expire the solution whenever a document is removed from the
    ' Grasshopper semaphore. It is important that all defined events are unsubscribed from
    ' the Grasshopper semaphore to avoid a lingering document from having lingering event
    ' handlers.
    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)
        ' OnPingDocument gives Nothing once this component has no document. In that case, or when
        ' our own document was removed, the timer must stop so it no longer expires a solution.
        Dim canvas As GH_Document = OnPingDocument()
        If canvas Is Nothing OrElse canvas Is doc Then
            ' This component no longer has a canvas and must be de-registered from the docserver
            tmrEvent.Enabled = False
            ' Detaching lets the document server drop its reference to this instance.
            RemoveHandler Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If
    End Sub

    Private Sub ObjectsDeleted(ByVal sender As Object, ByVal e As GH_DocObjectEventArgs)
        ' Deletions of other objects leave the timer running. Only our own deletion stops it.
        If e.Objects.Contains(Me) Then
            tmrEvent.Enabled = False
            ' The sender is the document this handler was attached to in SolveInstance.
            RemoveHandler CType(sender, GH_Document).ObjectsDeleted, AddressOf ObjectsDeleted
            m_eventObjectsDeleted = False
        End If
    End Sub

    ''' <summary>
    ''' SolveInstance runs many times. These flags make each handler attach only once, so a handler
    ''' never runs twice per event.
    ''' </summary>
    Private m_eventDocRemoved As Boolean = False
    Private m_eventObjectsDeleted As Boolean = False

    ''' <summary>
    ''' A Windows Forms timer raises Tick through the UI message loop, so ExpireSolution is called
    ''' on that thread.
    ''' </summary>
    Dim WithEvents tmrEvent As New System.Windows.Forms.Timer   ' Initialize a new Timer Function with Events

    ' initialize delaytime as integer. this will be the time at which the timer is set
    Dim delaytime As Integer
    ''' <summary>
    ''' The Clock.ElapsedMilliseconds value after which the next tick may expire the solution. It starts
    ''' at 0, so the first tick always expires.
    ''' </summary>
    Dim TickCount As Long

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        ' The following lines creates a handler event to avoid lingering threads
        If Not m_eventDocRemoved Then
            m_eventDocRemoved = True
            AddHandler Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If

        If Not m_eventObjectsDeleted Then
            m_eventObjectsDeleted = True
            ' Attached to the document that holds the component at its first solve. A later move
            ' to another document is not followed.
            AddHandler OnPingDocument.ObjectsDeleted, AddressOf ObjectsDeleted
        End If


        ' ------------------ getting user's data from gh component from input parameters ----------------------

        Dim userBoolean As Boolean                'creating a variable called userBoolean to access user's data
        DA.GetData(0, userBoolean)                'getting the 1st piece of user's data from input port (0)
        Dim userPortnumber As Integer
        DA.GetData(1, userPortnumber)

        ' access the 3rd user's input (0=False or 1=True)
        DA.GetData(2, tmrEvent.Enabled)

        ' access the 4th piece of user's data from input port (3) and assign it  a variable
        DA.GetData(3, delaytime)
        ' Input 2 has already been written into tmrEvent.Enabled and the negative value into
        ' delaytime before this exit. No outputs are set.
        If delaytime < 0 Then Exit Sub           ' if the time user inputs is negative then exit subruotine

        ' ------------------ Open port and get values -----------------

        ' First make sure port exists:
        If MyPort Is Nothing OrElse MyPort.PortName <> "COM" & userPortnumber Then
            ' Fetched again whenever the Port input changes.
            MyPort = GetAPort("COM" & userPortnumber)
        End If

        ' ------------------ Set data passed from inputs to outputs ------------------

        If (userBoolean = True) And MyPort.IsOpen Then   ' if the user's Boolean Input is True AND the Port is Open then Set Output Data
            ' 0 To 23 is inclusive, so this is 24 values, and the status follows at 24.
            For i = 0 To 23
                DA.SetData(i, CInt(MyPort.Sharedpinval(i)))
            Next
            DA.SetData(24, "Now reading values from the Arduino board.")

        ElseIf (userBoolean = True) And (MyPort.IsOpen = False) Then  ' if the user violates any of the three true options above then pass waring message
            DA.SetData(24, "Woops, it seems that you tried to start reading from the Arduino board before opening the Serial Port.  Try using the Open Port component to open the serial connection before setting the Start boolean to True.")

        ElseIf (userBoolean = False) And MyPort.IsOpen = False Then
            DA.SetData(24, "The serial port is closed. Try using the Firefly Open Port component to open the serial port before begining to read values from the Arduino.")
        ElseIf (userBoolean = False) And MyPort.IsOpen = True Then
            DA.SetData(24, "The serial port is open so you may begin reading data from the serial port by setting the Start boolean value to True.")
        End If
    End Sub

    ''' <summary>
    ''' Needs MyPort to be set already.
    ''' </summary>
    Public Function GetPortValue() As String
        GetPortValue = MyPort.SharedStoredValue
    End Function

    Private Sub tmrEvent_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrEvent.Tick        ' creating a subruotine  for  the timer
        ' Turning the timer off and on again restarts its interval, so the next tick is counted
        ' from the end of this one.
        tmrEvent.Enabled = False

        ' For example, with a Rate of 500 and a tick at 10000 ms, TickCount becomes 10500 and
        ' ticks before then do nothing. A Rate of 0 expires on every tick.
        If Clock.ElapsedMilliseconds > TickCount Then        ' The way the timer works is that if the TickCount is more than the regular Tickcount (compares the time at which the timer is elapsing as compared to the start time)  
            ' we set the new Tickcount to be equal to the original tick count + the timer value which was input by the user 
            TickCount = Clock.ElapsedMilliseconds + delaytime ' the new time is set for when the timer will run again
            ' Passing True recomputes at once, so SolveInstance runs again and reads fresh pin
            ' values.
            ExpireSolution(True)                                  ' expire solution once time is reached
        End If
        tmrEvent.Enabled = True
    End Sub

#End Region

End Class
End Namespace
