' Reads the serial port names the system reports on each solve and outputs them as port numbers.
' No inputs are registered, so the result depends only on the ports present when the solution
' runs, and each name is trimmed to the text after its first three characters.
Imports System.IO.Ports

Namespace Firefly
Public Class PortsAvailable
    Inherits Grasshopper.Kernel.GH_Component

    Public Sub New()
        MyBase.New("COM Ports Available", "Ports Available", "Check to see which COM Ports are curretly available", "Firefly", "Arduino & I/O Boards")
    End Sub

#Region "Boilerplate"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{6F930735-8F7B-4C74-AA5E-5FBD1CC76FCA}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Port_Available
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return Grasshopper.Kernel.GH_Exposure.primary
        End Get
    End Property
#End Region


    ' Register all input parameters.
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
    End Sub

    ' Register all output parameters.
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddIntegerParameter("Port Number Available", "P", "Current list of all COM Port Numbers Available", Grasshopper.Kernel.GH_ParamAccess.list)
    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim AllPorts As New List(Of String)
        Dim port As String
        ' On Windows, names come back as text such as "COM3".
        Dim portList() As String = System.IO.Ports.SerialPort.GetPortNames()
        For Each port In portList
            ' Right with the length minus three keeps everything after the first three characters,
            ' so "COM12" gives "12", which is set on the integer output.
            AllPorts.Add(Right(port, Len(port) - 3))
        Next
        DA.SetDataList(0, AllPorts)
    End Sub


End Class
End Namespace
