' Keeps a running window of the most recent input numbers across successive solutions and outputs
' their arithmetic mean, which smooths a value that changes over time. Each solution appends the
' new number, trims the oldest entries down to the Samples count and then averages what remains.
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Collections.Generic
Imports System.Drawing


Namespace Firefly
Public Class Smoothing
    Inherits GH_Component

    ''' <summary>
    ''' Holds the window between solutions, with the newest value at the end and the oldest at the
    ''' front.
    ''' </summary>
    Private m_data As New LinkedList(Of Double)

    Public Sub New()
        MyBase.New("Smoothing Moving Average", "Smooth", "Find the Mean Smoothing value (or average) based on a sampling level (number of samples to average).  Larger sample sizes result in greater smoothing", "Firefly", "Utility")

    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("ca2e448d-5a00-4142-a1ca-31a803520f51")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Smoothing_Average
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return Grasshopper.Kernel.GH_Exposure.tertiary
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)

        pManager.AddNumberParameter("Number", "V", "Incoming value", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Samples", "N", "The number of samples to average", GH_ParamAccess.item, 5)

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)

        pManager.AddNumberParameter("Smoothed Average", "A", "The averaged value", GH_ParamAccess.item)

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

        Dim avg As Double = Nothing
        Dim samples As Integer = Nothing

        Dim number = New Double()
        ' If either input is missing, the solution returns before the window changes, and no
        ' average is output.
        If Not DA.GetData(0, number) Then Return
        If Not DA.GetData(1, samples) Then Return

        m_data.AddLast(number)

        ' Lowering Samples trims several old values at once; a Samples of zero or less empties the
        ' list, so the output falls back to 0.
        While m_data.Count > samples
            m_data.RemoveFirst()
        End While

        If (m_data.Count > 0) Then

            For Each d As Double In m_data
                avg += d
            Next

            ' With Samples 3 and inputs 2, 4, 6 and 8, the fourth solution drops 2 and outputs (4
            ' + 6 + 8) / 3 = 6.
            avg /= m_data.Count
        End If

        DA.SetData(0, avg)
    End Sub

End Class
End Namespace
