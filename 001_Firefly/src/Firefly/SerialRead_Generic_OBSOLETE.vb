' Reads the latest value that a shared serial-port wrapper holds for a COM port and outputs it as
' text, with a status message, inside a hidden Grasshopper component. SolveInstance subscribes
' once to the document-removal and object-deletion events, reads the inputs, picks the port
' wrapper and fills the outputs. A Windows Forms timer, which the Timer input switches on or off
' directly, keeps expiring the solution so the value refreshes, and Rate sets the minimum gap
' between expiries. The two event handlers stop that timer when the component or its document goes
' away.
Imports Grasshopper.Kernel
Imports System.Drawing
Imports Rhino.Geometry
Imports Microsoft.VisualBasic

Imports System.Resources
Imports GH_IO
Imports GH_IO.Serialization

Namespace Firefly
Public Class SerialRead_Generic_OBSOLETE
    Inherits GH_Component

    ''' <summary>
    ''' Wrapper obtained from GetAPort for the current port name; Nothing until the first solution.
    ''' </summary>
    Dim MyPort As SerialPortWrapper

    ''' <summary>
    ''' Set once the component has subscribed to the document server's DocumentRemoved event, so
    ''' repeated solutions do not add the handler again.
    ''' </summary>
    Dim m_eventDocRemoved As Boolean = False
    ''' <summary>
    ''' Tracks the subscription to the owning document's ObjectsDeleted event; ObjectsDeleted clears
    ''' it when it unsubscribes, so a later solution can subscribe again.
    ''' </summary>
    Dim m_eventObjectsDeleted As Boolean = False
    Private WithEvents tmrEvent As New System.Windows.Forms.Timer
    Dim delaytime As Integer = Nothing
    ''' <summary>
    ''' Clock.ElapsedMilliseconds value before which the timer will not expire the solution again.
    ''' </summary>
    Dim TickCount As Long

    Public Sub New()
        MyBase.New("Serial Read (Generic)", "Read", "Retrieve a value coming over the Serial Port from the Arduino board.", "Firefly", "I/O Boards")
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("3905caae-04a8-409d-8758-6b0f8771df52")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Serial_Read_yellow
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            ' Hidden exposure keeps the component off the toolbar while existing definitions that
            ' contain it still load.
            Return GH_Exposure.hidden
        End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)

        'Boolean Expression to start reading values
        pManager.AddBooleanParameter("Start Reading Values", "Start", "Input an Boolean value (True/False) to start receiving values from the Arduino.  Note: You must first open the serial connection by using the Open Port component (Firefly/Boards/Open Port) before setting the Start input value to True.", GH_ParamAccess.item, False)

        'Integer input to select the serial port.
        pManager.AddIntegerParameter("PortNumber", "Port", "The Port Number has to be the same Serial Port assigned in the Arduino Sketch.  You can find which COM port you are using by clicking on the Tools>Serial Port button on the Arduino IDE.", GH_ParamAccess.item)

        'Option Boolean and Integer to turn the timer on and off and set the time

        pManager.AddBooleanParameter("Start Timer", "Timer", "Input a Boolean value (True/False) to start the Timer", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("Timer Rate", "Rate", "Time interval (ms) to wait after the solution has been expired", GH_ParamAccess.item, 0)

    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)

        pManager.AddTextParameter("Serial Output", "Out", "The incoming value from the serial connection.", GH_ParamAccess.item)
        pManager.AddTextParameter("Status Message", "Msg", "Current status of Serial Port", GH_ParamAccess.item)

    End Sub

    ''' <summary>
    ''' Stops the timer when the removed document is this component's own, or when the component can
    ''' no longer find a document at all, then drops the global subscription. m_eventDocRemoved is
    ''' not reset, so this instance does not subscribe to the event again.
    ''' </summary>
    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)
        Dim ownDoc As GH_Document = OnPingDocument()
        If ownDoc Is Nothing OrElse ownDoc Is doc Then
            tmrEvent.Enabled = False
            RemoveHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If
    End Sub
    ''' <summary>
    ''' Runs for every deletion in the owning document but acts only when this component is among
    ''' the deleted objects.
    ''' </summary>
    Private Sub ObjectsDeleted(ByVal sender As Object, ByVal e As GH_DocObjectEventArgs)
        If e.Objects.Contains(Me) Then
            tmrEvent.Enabled = False
            ' The sender is the document that raised the event, so the handler is detached from
            ' that same document.
            RemoveHandler CType(sender, GH_Document).ObjectsDeleted, AddressOf ObjectsDeleted
            m_eventObjectsDeleted = False
        End If
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        If Not m_eventDocRemoved Then
            m_eventDocRemoved = True
            AddHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If
        If Not m_eventObjectsDeleted Then
            m_eventObjectsDeleted = True
            ' OnPingDocument returns the document that holds this component, and the handler
            ' attaches to that document's event.
            AddHandler OnPingDocument().ObjectsDeleted, AddressOf ObjectsDeleted
        End If
        Dim StartReading As Boolean = Nothing
        DA.GetData(0, StartReading)
        Dim PortNumber As Integer = Nothing
        DA.GetData(1, PortNumber)
        ' Passing the timer's Enabled property ByRef makes Visual Basic write the Timer input back
        ' into it, so the input turns the timer on or off directly.
        DA.GetData(2, tmrEvent.Enabled)
        DA.GetData(3, delaytime)
        ' A negative Rate returns here, before the port is chosen and before any output is set.
        If delaytime < 0 Then Return

        ' The port is picked on the first solution and again whenever the Port input changes.
        If MyPort Is Nothing OrElse MyPort.PortName <> "COM" & PortNumber Then
            'Open the designated COM port
            MyPort = GetAPort("COM" & PortNumber)
        End If

        ' The four branches cover each combination of Start and the port's open state; only the
        ' first writes the Out value, and the rest set just the status message.
        If StartReading And MyPort.IsOpen Then

            ' The value is whatever the wrapper holds at solve time; this component only reads
            ' SharedStoredValue and does not read from the port itself.
            DA.SetData(0, MyPort.SharedStoredValue)
            DA.SetData(1, "Now reading values from the serial port.")

        ElseIf StartReading And (Not MyPort.IsOpen) Then

            DA.SetData(1, "Woops, it seems that you tried to start reading from the serial port before it was open.  Try using the Open Port component to open the serial connection before setting the Start boolean to True.")

        ElseIf Not StartReading And Not MyPort.IsOpen Then

            DA.SetData(1, "The serial port is closed. Try using the Open Port component to open the serial port before begining to read values from the serial port.")

        ElseIf Not StartReading And MyPort.IsOpen Then

            DA.SetData(1, "The serial port is open so you may begin reading data by setting the Start boolean value to True.")

        End If

    End Sub

    ''' <summary>
    ''' Returns the wrapper's stored value; MyPort is Nothing until the first solution, so calling
    ''' this earlier dereferences Nothing.
    ''' </summary>
    Public Function GetPortValue() As String
        GetPortValue = MyPort.SharedStoredValue
    End Function

    ''' <summary>
    ''' The interval is left at the Windows Forms default, so each tick only checks whether the
    ''' delay has passed: with Rate 200, a tick at 5050 ms against TickCount 5000 sets TickCount to
    ''' 5250 and expires the solution, and ticks before 5250 then do nothing.
    ''' </summary>
    Private Sub tmrEvent_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrEvent.Tick
        ' The timer is turned off during the check and back on at the end, whether or not an
        ' expiry happened.
        tmrEvent.Enabled = False
        If Clock.ElapsedMilliseconds > TickCount Then 'Enfore delay
            TickCount = Clock.ElapsedMilliseconds + Me.delaytime
            ExpireSolution(True)
        End If
        tmrEvent.Enabled = True
    End Sub

End Class

End Namespace
