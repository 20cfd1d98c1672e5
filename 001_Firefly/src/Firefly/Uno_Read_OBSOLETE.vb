' Outputs pin readings kept by a serial-port wrapper as nine integers and a status message, in a
' hidden component that carries its own refresh timer. SolveInstance subscribes once to the
' document-removal and object-deletion events, feeds the Timer input straight into a Windows Forms
' timer, stores Rate, selects the port wrapper and sets the outputs. Each timer tick expires the
' solution once the Rate delay has passed since the previous expiry, which runs SolveInstance
' again and re-reads the pins. The event handlers switch the timer off when the component is
' deleted or its document is removed, so ticks stop reaching a component that is gone.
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
Public Class Uno_Read_OBSOLETE
    Inherits GH_Component

    ''' <summary>
    ''' Port wrapper from GetAPort; Nothing until the first solution, and replaced without a
    ''' ClosePort call when the port name changes.
    ''' </summary>
    Dim MyPort As SerialPortWrapper

    ''' <summary>
    ''' True once this instance has a handler on the global document server's DocumentRemoved event.
    ''' </summary>
    Dim m_eventDocRemoved As Boolean = False
    ''' <summary>
    ''' True while this instance has a handler on the owning document's ObjectsDeleted event.
    ''' </summary>
    Dim m_eventObjectsDeleted As Boolean = False
    ''' <summary>
    ''' WithEvents ties tmrEvent_Tick to this timer; the Timer input and the handlers below drive
    ''' its Enabled state.
    ''' </summary>
    Private WithEvents tmrEvent As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Minimum number of milliseconds between expiries, copied from the Rate input on each
    ''' solution.
    ''' </summary>
    Dim delaytime As Integer = Nothing
    ''' <summary>
    ''' Earliest Clock.ElapsedMilliseconds value at which the next expiry is allowed.
    ''' </summary>
    Dim TickCount As Long

    Public Sub New()
        MyBase.New("Uno Read", "Uno Read", _
                   "Using the Firefly Uno sketch, this component will read values for all corresponding digital and analog pins on the Arduino Uno board.  This component will also work with older Arduino Duemilanove, Diecimilla, or Lillypad board.  Note: This component is meant to be used in tandem with the Firefly Uno Arduino Sketch which can be downloaded from the Firefly website at: http://www.devicelab.example.", _
                   "Firefly", "I/O Boards")
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("e3cbe4e5-b617-4021-9006-0bcfb8c09cc2")
        End Get
    End Property
    ''' <summary>
    ''' Supplies the 24 by 24 icon through the Internal_Icon_24x24 override rather than Icon.
    ''' </summary>
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Uno_Read
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            ' Hidden exposure keeps the component off the toolbar while saved definitions that use
            ' it still load.
            Return GH_Exposure.hidden
        End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)

        'Boolean Expression to start reading values
        pManager.AddBooleanParameter("Start Reading Values", "Start", "Input a Boolean value (True/False) to start receiving values from the Arduino", GH_ParamAccess.item, False)

        'Integer input to select the serial port.
        pManager.AddIntegerParameter("PortNumber", "Port", "The Port Number has to be the same Serial Port assigned in the Arduino Sketch.  You can find which COM port you are using by clicking on the Tools>Serial Port button on the Arduino IDE.", GH_ParamAccess.item)

        'Option Boolean and Integer to turn the timer on and off and set the time

        pManager.AddBooleanParameter("Start Timer", "Timer", "Input a Boolean value (True/False) to start the Timer", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("Timer Rate", "Rate", "Time interval (ms) to wait after the solution has been expired", GH_ParamAccess.item, 0)

    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)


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

    ''' <summary>
    ''' The removal of any document reaches this handler, so it compares against the component's own
    ''' document, and a Nothing result from OnPingDocument also counts as removal. Once detached,
    ''' the handler is never attached again, because m_eventDocRemoved stays True.
    ''' </summary>
    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)
        Dim ownDoc As GH_Document = OnPingDocument()
        If ownDoc Is Nothing OrElse ownDoc Is doc Then
            tmrEvent.Enabled = False
            RemoveHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If
    End Sub
    ''' <summary>
    ''' Acts only if this component is in the deleted set; casting the sender gives the document
    ''' whose event is detached.
    ''' </summary>
    Private Sub ObjectsDeleted(ByVal sender As Object, ByVal e As GH_DocObjectEventArgs)
        If e.Objects.Contains(Me) Then
            tmrEvent.Enabled = False
            RemoveHandler CType(sender, GH_Document).ObjectsDeleted, AddressOf ObjectsDeleted
            m_eventObjectsDeleted = False
        End If
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        ' The flags make each handler subscribe once per instance. The deletion flag is cleared
        ' when that handler unsubscribes, so an undone deletion subscribes again.
        If Not m_eventDocRemoved Then
            m_eventDocRemoved = True
            AddHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If
        If Not m_eventObjectsDeleted Then
            m_eventObjectsDeleted = True
            AddHandler OnPingDocument().ObjectsDeleted, AddressOf ObjectsDeleted
        End If

        Dim StartReading As Boolean = Nothing
        DA.GetData(0, StartReading)
        Dim PortNumber As Integer = Nothing
        DA.GetData(1, PortNumber)
        ' Enabled is a property passed ByRef, so Visual Basic copies the Timer input back into it,
        ' and the input starts or stops the timer directly.
        DA.GetData(2, tmrEvent.Enabled)
        DA.GetData(3, delaytime)
        ' A negative Rate returns before the port wrapper is chosen and leaves every output unset
        ' for this solution.
        If delaytime < 0 Then Return

        ' MyPort is chosen on the first solution and again whenever the Port input changes.
        If MyPort Is Nothing OrElse MyPort.PortName <> "COM" & PortNumber Then
            'Open the designated COM port
            MyPort = GetAPort("COM" & PortNumber)
        End If

        ' Only this branch fills the nine pin outputs; the other combinations of Start and the
        ' open state set the message alone.
        If StartReading And MyPort.IsOpen Then
            For i As Integer = 0 To 8
                ' Index i serves as both the Sharedpinval entry and the output slot: 0 to 5 are
                ' the analog pins, and 6 to 8 are digital pins 2, 4 and 7.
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
    ''' MyPort is Nothing before the first solution, so calling this earlier dereferences Nothing.
    ''' </summary>
    Public Function GetPortValue() As String
        GetPortValue = MyPort.SharedStoredValue
    End Function

    Private Sub tmrEvent_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrEvent.Tick
        ' The timer is turned off for the duration of the check and back on at the end, whether or
        ' not an expiry was requested.
        tmrEvent.Enabled = False
        ' The timer interval is never set, so it ticks at the Windows Forms default of 100 ms.
        ' With Rate 500 and the last expiry at TickCount 10000, the next expiry waits until
        ' Clock.ElapsedMilliseconds passes 10500.
        If Clock.ElapsedMilliseconds > TickCount Then 'Enfore delay
            TickCount = Clock.ElapsedMilliseconds + Me.delaytime
            ExpireSolution(True)
        End If
        tmrEvent.Enabled = True
    End Sub

End Class

End Namespace
