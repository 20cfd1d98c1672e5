' Grasshopper component that outputs the newest line held by a SerialPortWrapper for the chosen
' COM number, along with a status message. It never opens the port itself. Each solve picks or
' replaces the wrapper, then writes the stored value only when Start is True and the port is open.
' Values refresh only when the component is re-solved.
Imports System
Imports Grasshopper.Kernel
Imports System.Threading
Imports System.Drawing


Namespace Firefly
Public Class SerialRead_Generic
    Inherits GH_Component
    ''' <summary>
    ''' Kept between solves and replaced only when the port number input changes.
    ''' </summary>
    Private MyPort As SerialPortWrapper

    Sub New()
        MyBase.New("Serial Read (Generic)", "Read", _
                   "Retrieve a value coming over the serial port. Use the Timer" & _
                   System.Environment.NewLine & "component (Parameters/Special/Timer) to update the sensor values.", _
                   "Firefly", _
                   "Arduino & I/O Boards")

    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("f41b3cc3-41ce-4af7-be33-4e5a1f4144ab")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Serial_Read_yellow
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.quinary
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Start Reading Values", "Start", "Input an Boolean value (True/False) to start receiving values from the serial port.  Note: You must first open the serial connection by using the Open Port component (Firefly/Boards/Open Port) before setting the Start input value to True.", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("PortNumber", "Port", "The port number has to be the same serial port assigned in the Arduino sketch.  You can find which COM ports are available by using the Ports Available component (Firefly/Boards/Ports Available)", GH_ParamAccess.item)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddTextParameter("Serial Output", "Out", "The incoming value from the serial connection.", GH_ParamAccess.item)
        pManager.AddTextParameter("Status Message", "Msg", "Current status of Serial Port", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim Start As Boolean
        Dim Selectport As Integer

        DA.GetData(0, Start)
        DA.GetData(1, Selectport)

        If MyPort Is Nothing Then
            ' The name is "COM" plus the number, so 3 becomes "COM3"; the same string is compared
            ' with PortName below to detect a change.
            MyPort = GetAPort("COM" & Selectport)
        Else
            If MyPort.PortName <> "COM" & Selectport Then
                ' The previous wrapper's port is closed before a wrapper for the new name is
                ' obtained.
                MyPort.ClosePort()
                MyPort = GetAPort("COM" & Selectport)
            End If
        End If

        ' Its return value is discarded; the output is read again below.
        GetPortValue()

        ' Four cases: only Start True with an open port sets Out, and every case sets Msg.
        If Start = True And MyPort.IsOpen = True Then
            DA.SetData(0, MyPort.SharedStoredValue)
            DA.SetData(1, "Now reading values from the serial port.")
        ElseIf Start = True And MyPort.IsOpen = False Then
            DA.SetData(1, "Woops, it seems that you tried to start reading from the serial port before it was open.  Try using the Open Port component to open the serial connection before setting the Start boolean to True.")
        ElseIf Start = False And MyPort.IsOpen = False Then
            DA.SetData(1, "The serial port is closed. Try using the Open Port component to open the serial port before begining to read values from the serial port.")
        ElseIf Start = False And MyPort.IsOpen = True Then
            DA.SetData(1, "The serial port is open so you may begin reading data by setting the Start boolean value to True.")
        End If

    End Sub

    ''' <summary>
    ''' Requires MyPort to be assigned, which SolveInstance does before calling it.
    ''' </summary>
    Public Function GetPortValue() As String
        Return MyPort.SharedStoredValue
    End Function

End Class
End Namespace
