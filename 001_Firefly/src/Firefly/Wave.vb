' Builds a Grasshopper component that samples a cosine wave into points and, while Start/Stop is
' true, shifts the sampled heights one step per timer tick so the wave travels. SolveInstance
' reads the inputs, rebuilds the parameter lists dtf and wtf, and seeds data and pp on the first
' solve or when a stopped wave's inputs change. The tick handler recomputes heights from the
' stored inputs, rotates them by the offset t, rebuilds pp and expires the solution, so the next
' solve only republishes those shared lists. Handlers for document removal and object deletion
' stop the timer once the component is gone.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry


Namespace Firefly
Public Class Wave
    Inherits GH_Component

    Sub New()
        MyBase.New("Wave Sculpt", "Wave", "Create a sinusoidal waveform output", "Firefly", "Utility")
    End Sub

    ''' <summary>
    ''' These flags record whether each cleanup handler is attached, so SolveInstance subscribes
    ''' each only once.
    ''' </summary>
    Dim m_eventDocRemoved As Boolean = False
    Dim m_eventObjectsDeleted As Boolean = False
    ''' <summary>
    ''' Rotation offset for each tick; it counts up from 0 and returns to 0 once it passes Steps,
    ''' visiting Steps + 1 values, one per sample.
    ''' </summary>
    Dim t As Integer
    ''' <summary>
    ''' Set after the first seeding and never cleared here.
    ''' </summary>
    Dim m_flag As Boolean = False
    ''' <summary>Steps, Frequency, Wave Length, Amplitude and Base Line at the last solve.</summary>
    Dim m_shape As String
    Dim f_domain, w_domain As Interval
    Dim pp As New List(Of Point3d)
    Dim Steps As Integer
    ''' <summary>
    ''' dtf holds Steps + 1 evenly spaced parameters from 0 to 1 for the cosine; wtf holds the
    ''' matching X positions from 0 to Wavelength.
    ''' </summary>
    Dim dtf As New List(Of Double)
    Dim wtf As New List(Of Double)
    Dim Wavelength As Double
    Dim Frequency As Integer
    Dim Amplitude As Double
    Dim BaseLine As Double
    Dim result As New List(Of Double)
    Dim data As New List(Of Double)

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("6c4bc574-8d34-46a3-8fdb-a34536e1ab10")
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Wave3
        End Get
    End Property


    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Start/Stop", "S", "Start the wave form", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("Steps", "N", "The number of steps to evaluate along the wave form", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("Frequency", "F", "Frequency of the wave form", GH_ParamAccess.item, 1)
        pManager.AddNumberParameter("Wave Length", "W", "Wave Length of the wave form", GH_ParamAccess.item, 10)
        pManager.AddNumberParameter("Amplitude", "A", "Amplitude of the wave form", GH_ParamAccess.item, 1)
        pManager.AddNumberParameter("Base Line Value", "B", "Base Line Value", GH_ParamAccess.item, 0)
    End Sub


    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_PointParam("Points", "P", "Points", GH_ParamAccess.item)
        pManager.AddNumberParameter("X value", "X", "X value", GH_ParamAccess.item)
        pManager.AddNumberParameter("Y value", "Y", "Y value", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Acts only when the removed document is this component's, or it has none, then stops the
    ''' timer and unsubscribes.
    ''' </summary>
    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)
        Dim ghdoc As GH_Document = MyBase.OnPingDocument()
        If (ghdoc Is Nothing OrElse ghdoc Is doc) Then
            tmrEvent.Enabled = False
            RemoveHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If
    End Sub

    ''' <summary>
    ''' Clearing the flag lets a later solve of this component subscribe again.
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

        ' Start/Stop is written straight into the timer's Enabled property, so each solve starts
        ' or stops the animation.
        DA.GetData(0, tmrEvent.Enabled)
        DA.GetData(1, Steps)
        DA.GetData(2, Frequency)
        DA.GetData(3, Wavelength)
        DA.GetData(4, Amplitude)
        DA.GetData(5, BaseLine)

        Dim y As Double
        dtf.Clear()
        wtf.Clear()
        f_domain.T0 = 0
        f_domain.T1 = 1
        w_domain.T0 = 0
        w_domain.T1 = Wavelength

        ' With Steps = 4 and Wavelength = 10, dtf is 0, 0.25, 0.5, 0.75, 1 and wtf is 0, 2.5, 5,
        ' 7.5, 10; a negative Steps leaves both empty.
        For i As Integer = 0 To Steps
            y = CDbl(i) / CDbl(Steps)
            Dim x As Double = f_domain.ParameterAt(y)
            dtf.Add(x)
        Next

        For i As Integer = 0 To Steps
            y = CDbl(i) / CDbl(Steps)
            Dim x As Double = w_domain.ParameterAt(y)
            wtf.Add(x)
        Next

        ' The first solve seeds data and pp; after that the timer tick rebuilds them, and a solve
        ' seeds them again only when the timer is off and an input has changed.
        Dim shape As String = String.Join(",", Steps, Frequency, Wavelength, Amplitude, BaseLine)
        If m_flag = False OrElse (Not tmrEvent.Enabled AndAlso shape <> m_shape) Then
            data.Clear()
            pp.Clear()
            For i As Integer = 0 To dtf.Count - 1 Step 1
                ' Adding pi flips the cosine, giving BaseLine - Amplitude * cos(2 pi Frequency x);
                ' with Frequency 1, Amplitude 1, BaseLine 0 and the five samples above, data is
                ' -1, 0, 1, 0, -1 up to rounding.
                data.Add(Math.Cos(dtf(i) * (2 * Math.PI * Frequency) + Math.PI) * Amplitude + BaseLine)
            Next

            For i As Integer = 0 To dtf.Count - 1 Step 1
                pp.Add(New Point3d(wtf(i), data(i), 0))
            Next
            m_flag = True
        End If
        ' Stored on every solve, so a stopped wave keeps its last rotated frame until an input
        ' differs from the previous solve.
        m_shape = shape

        DA.SetDataList(0, pp)
        DA.SetDataList(1, wtf)
        DA.SetDataList(2, data)
    End Sub

    ''' <summary>
    ''' A Windows Forms timer, so ticks run on the UI thread; its interval keeps the library
    ''' default.
    ''' </summary>
    Private WithEvents tmrEvent As New System.Windows.Forms.Timer()
    Private TickCount As Long

    Private Sub tmrEvent_Tick(sender As Object, e As EventArgs) Handles tmrEvent.Tick
        tmrEvent.Enabled = False
        ' Work happens only once Clock's elapsed milliseconds have moved past the reading stored
        ' at the last accepted tick.
        If Clock.ElapsedMilliseconds > TickCount Then
            TickCount = Clock.ElapsedMilliseconds

            result.Clear()
            data.Clear()
            'Loop through the collected values
            For j As Integer = 0 To dtf.Count - 1 Step 1
                result.Add(Math.Cos(dtf(j) * (2 * Math.PI * Frequency) + Math.PI) * Amplitude + BaseLine)
            Next
            Dim x, y As Integer

            ' With five samples and t = 1, data becomes result(1), result(2), result(3),
            ' result(4), result(0), shifting the shape one sample per tick.
            For v As Integer = 0 To dtf.Count - 1 Step 1
                y = v + t
                x = GH_MathUtil.WrapInteger(y, dtf.Count)
                data.Add(result(x))
            Next

            ' Because dtf.Count is Steps + 1, one full cycle of t returns the wave to its
            ' unrotated frame.
            t += 1
            If t > Steps Then
                t = 0
            End If

            pp.Clear()
            For i As Integer = 0 To dtf.Count - 1 Step 1
                pp.Add(New Point3d(wtf(i), data(i), 0))
            Next

            ' The resulting solve sees the timer enabled and skips seeding, so it outputs the pp
            ' and data built here.
            ExpireSolution(True)
        End If
        tmrEvent.Enabled = True
    End Sub

End Class
End Namespace
