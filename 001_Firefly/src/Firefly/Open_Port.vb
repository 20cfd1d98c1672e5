' A Grasshopper component that opens or closes a serial port named from an integer input and
' outputs that port's status text. Each solve first attaches, once, handlers that close the port
' when the component's document is removed or the component is deleted. It then resolves the
' shared wrapper through GetAPort, applies the Open input and reports the wrapper's message. Both
' handlers are attached in SolveInstance, the same call that sets MyPort.
Imports Rhino
Imports Rhino.Geometry
Imports Grasshopper
Imports Grasshopper.Kernel
Imports System.Drawing
Imports System.Threading.Timer
Imports System.Math

Namespace Firefly
Public Class Open_Port
    Inherits GH_Component


    Public Sub New()
        MyBase.New("Open/Close Port", "Open Port", "Open or Close the Serial Port Connection", "Firefly", "Arduino & I/O Boards")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("73bac02c-304a-4324-557b-5e135c88a8f4")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_OpenPort_yellow2
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    ''' <summary>
    ''' Holds the wrapper for the currently chosen port. It comes from the shared list in Module1,
    ''' so other components naming the same port use the same object.
    ''' </summary>
    Private MyPort As SerialPortWrapper

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Open/Close Port", "Open", "Boolean (True/False) value to Open or Close the Serial Port", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("PortNumber", "Port", "The Port Number has to be the same Serial Port assigned in the Arduino Sketch.  You can find which COM port you are using by clicking on the Tools>Serial Port button on the Arduino IDE.", GH_ParamAccess.item)
        pManager.AddIntegerParameter("BaudRate", "Baud", "The BaudRate value should match the speed set in the Arduino sketch.  Standard values: 4800, 9600, 14400, 19200, 28800, 38400, 57600, 115200.", GH_ParamAccess.item, 115200)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddTextParameter("Status Message", "Msg", "Current status of Serial Port", GH_ParamAccess.item)
    End Sub


    ''' <summary>
    ''' These flags stop each handler from being attached again on every solve. ObjectsDeleted
    ''' clears both after detaching the handlers.
    ''' </summary>
    Private m_eventDocRemoved As Boolean = False

    Private m_eventObjectsDeleted As Boolean = False

    ''' <summary>
    ''' The document server raises this for any document that is removed. The port is closed only
    ''' when the removed document is this component's own, or when the component has no document.
    ''' </summary>
    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)

        Dim docCurrent As GH_Document = OnPingDocument()
        If docCurrent Is Nothing OrElse docCurrent Is doc Then
            ClosePort()
            RemoveHandler Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If

    End Sub

    Private Sub ObjectsDeleted(ByVal sender As Object, ByVal e As GH_DocObjectEventArgs)

        ' The event fires for deletions anywhere in the document, so this acts only when this
        ' instance is among the deleted objects.
        If e.Objects.Contains(Me) Then
            ClosePort()
            RemoveHandler CType(sender, GH_Document).ObjectsDeleted, AddressOf ObjectsDeleted
            ' A deleted component no longer closes the port when its document closes; an undo
            ' attaches both handlers again at its next solve.
            RemoveHandler Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
            m_eventObjectsDeleted = False
            m_eventDocRemoved = False
        End If

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

        'Now we add an event on document closing that close any ports opened by us
        '---------------------------------------
        If Not m_eventDocRemoved Then
            m_eventDocRemoved = True
            AddHandler Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If

        If Not m_eventObjectsDeleted Then
            m_eventObjectsDeleted = True
            ' Subscribes to the document this component belongs to at its first solve.
            AddHandler OnPingDocument().ObjectsDeleted, AddressOf ObjectsDeleted
        End If
        '---------------------------------------


        Dim myOpen As Boolean
        DA.GetData(0, myOpen)

        Dim myPortNumber As New Integer
        DA.GetData(1, myPortNumber)

        Dim myBaudRate As New Integer
        DA.GetData(2, myBaudRate)

        ' The name is "COM" plus the number, so 3 gives "COM3". When the number changes, the
        ' previous wrapper is closed before switching to the wrapper for the new name.
        If MyPort Is Nothing Then
            MyPort = GetAPort("COM" & myPortNumber)
        Else
            If MyPort.PortName = "COM" & myPortNumber Then
            Else
                MyPort.ClosePort()
                MyPort = GetAPort("COM" & myPortNumber)
            End If
        End If

        If myOpen = True Then
            OpenPort(myBaudRate, myPortNumber)
        Else
            ClosePort()
        End If

        ' Refreshes the wrapper's status before its message is output, so Msg reflects the open or
        ' close just applied.
        MyPort.CheckPortStatus()
        DA.SetData(0, MyPort.Portoutmsg)

    End Sub

    Private Sub OpenPort(ByVal myBaudRate As Integer, ByVal myPortNumber As Integer)
        MyPort.OpenSerialPort(myBaudRate)
    End Sub

    Private Sub ClosePort()
        MyPort.ClosePort()
    End Sub

End Class
End Namespace
