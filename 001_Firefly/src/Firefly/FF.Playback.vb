Imports Grasshopper
Imports Grasshopper.Kernel

Namespace Firefly
''' <summary>
''' Plays a text file line by line. Each frame rate entry has its own cursor, due time and output
''' slot, and each cursor advances on its own schedule.
''' </summary>
Public Class Playback
    Inherits GH_Component
    Private m_eventDocRemoved As Boolean = False
    Private m_eventObjectsDeleted As Boolean = False
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so the tick handler and SolveInstance
    ''' never run at the same time. It ticks every 25 ms, the smallest frame rate allowed.
    ''' </summary>
    Private WithEvents tmrEvent As New System.Windows.Forms.Timer With {.Interval = 25}
    Private m_workdata As New List(Of String)
    Private m_repeat, m_reset, startboolean As Boolean
    Private m_index, m_framerate As New List(Of Integer)
    Private m_tickcount As New List(Of Long)
    Private m_initial As Integer
    Private m_logpath As String


    ' Implement a new variable for the output list. 
    ' Declaring this variable outside of the solve instance sub
    ' is a convenient way of persisting it for multiple runs of the solution script.
    Private m_playbackline As New List(Of String)
    Private m_counter As New List(Of Integer)

    Public Sub New()
        MyBase.New("Playback", "Playback", "Retrieve a text file and return individual lines at a given frame rate.", "Firefly", "Utility")
    End Sub

    'This region overrides the typical component layout
#Region "Boilerplate"
    'Returns a unique id for the component
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("e83d3634-c2ed-402c-82fa-e2da53b352f4")
        End Get
    End Property

    'Returns the Icon that displays in the toolbar
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Playback2
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return Grasshopper.Kernel.GH_Exposure.secondary
        End Get
    End Property

#End Region

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)

        pManager.AddTextParameter("Path", "P", "File path(s) to monitor.  Acceptable file types include .txt, .csv, and .dat", GH_ParamAccess.item)
        pManager.AddBooleanParameter("Start", "S", "Start/Stop Boolean toggle", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("Frame Rate", "F", "Frame rate(s) in milliseconds to the return each value from the file.  Currently the smallest frame rate allowed is 25ms.  This input will accept a list of values which will correspond to different output rates.", GH_ParamAccess.list)
        pManager.AddBooleanParameter("Repeat", "Rp", "Repeat Playback pattern", GH_ParamAccess.item, True)
        pManager.AddBooleanParameter("Reset", "Rs", "Reset Playback pattern", GH_ParamAccess.item, False)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddTextParameter("Playback Output", "O", "The playback output values", GH_ParamAccess.item)
    End Sub

    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)

        Dim thisdoc As GH_Document = Me.OnPingDocument

        ' A null document means the component is no longer attached. Either way the timer stops
        ' and the handler is removed.
        If thisdoc Is Nothing OrElse thisdoc Is doc Then
            tmrEvent.Enabled = False
            RemoveHandler Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If

    End Sub

    Private Sub ObjectsDeleted(ByVal sender As Object, ByVal e As GH_DocObjectEventArgs)
        If e.Objects.Contains(Me) Then
            tmrEvent.Enabled = False
            RemoveHandler CType(sender, GH_Document).ObjectsDeleted, AddressOf ObjectsDeleted
            m_eventObjectsDeleted = False
        End If
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

        ' These flags make sure each handler is attached only once per instance, however many
        ' solves run.
        If m_eventDocRemoved = False Then
            m_eventDocRemoved = True
            AddHandler Instances.DocumentServer.DocumentRemoved, AddressOf OnDocRemoved
        End If

        If m_eventObjectsDeleted = False Then
            m_eventObjectsDeleted = True
            AddHandler (Me.OnPingDocument).ObjectsDeleted, AddressOf ObjectsDeleted
        End If
        ' Connect Input file path
        DA.GetData(0, m_logpath)
        Dim start As Boolean
        DA.GetData(1, start)
        ' The timer ticks every 25 ms, so each rate advances on the first tick after it is due.
        If start = True Then
            tmrEvent.Enabled = True
        Else
            tmrEvent.Enabled = False
        End If
        ' Connect Frame rate
        m_framerate.Clear()
        DA.GetDataList(2, m_framerate)
        ' Test to make sure framerates are at least 25 ms  
        For i = 0 To m_framerate.Count - 1
            ' A zero or negative rate stops the timer and ends the solve with no output. Rates from 1
            ' to 24 are raised to 25.
            If m_framerate(i) <= 0 Then
                tmrEvent.Enabled = False
                Exit Sub
            End If
            m_framerate(i) = Math.Max(m_framerate(i), 25)
        Next
        ' The per-rate lists only grow. If the rates go from {100, 500} to {100}, a second slot
        ' remains but only slot 0 keeps advancing, and the output drops the second slot below.
        If m_tickcount.Count <> m_framerate.Count Then
            While m_tickcount.Count < m_framerate.Count
                m_tickcount.Add(Clock.ElapsedMilliseconds)
            End While
        End If
        If m_index.Count <> m_framerate.Count Then
            While m_index.Count < m_framerate.Count
                m_index.Add(0)
            End While
        End If
        If m_counter.Count <> m_framerate.Count Then
            While m_counter.Count < m_framerate.Count
                m_counter.Add(0)
            End While
        End If

        ' Connect Repeat boolean
        DA.GetData(3, m_repeat)
        ' Connect Reset boolean
        DA.GetData(4, m_reset)

        ' When the file is missing, the lines from the last successful read stay in use.
        If My.Computer.FileSystem.FileExists(m_logpath) Then
            Dim stringarray As String() = System.IO.File.ReadAllLines(m_logpath)
            m_workdata.Clear()
            If stringarray.Length > 0 Then
                For i = 0 To stringarray.Length - 1
                    m_workdata.Add(stringarray(i))
                Next
            End If
        End If

        If m_workdata.Count < 1 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Not enough elements in " & m_logpath & " to compute solution")
            tmrEvent.Enabled = False
            Exit Sub
        End If

        '' Populate the playback list with the first item in the file
        If m_playbackline.Count <> m_framerate.Count Then
            While m_playbackline.Count < m_framerate.Count
                m_playbackline.Add(m_workdata(0))
            End While
            m_playbackline.RemoveRange(m_framerate.Count, m_playbackline.Count - m_framerate.Count)
        End If

        ' Set the playback output
        DA.SetDataList(0, m_playbackline)
    End Sub

    Private Sub tmrEvent_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrEvent.Tick
        If Not OnPingDocument() Is Nothing Then

            ' The timer is disabled while the handler works and re-enabled after ExpireSolution,
            ' so ticks cannot pile up during a solve.
            tmrEvent.Enabled = False
            If Not m_reset Then
                For i = 0 To m_framerate.Count - 1
                    ''Checks to see if current absolute timeframe is greater than last measurement
                    ''If so, it loops back around to the beginning.  
                    If Clock.ElapsedMilliseconds > m_tickcount(i) Then
                        ' With 3 lines, repeat produces 0, 1, 2, 0, because -1 plus 1 wraps to 0.
                        ' Without repeat, a cursor stays on the last line while the others go on.
                        If m_counter(i) >= m_workdata.Count - 1 Then
                            If m_repeat Then
                                m_counter(i) = -1
                            Else
                                Continue For
                            End If
                        End If
                        m_counter(i) += 1
                        m_index(i) = m_counter(i)
                        ' The next advance for this slot is due one frame rate from now.
                        m_tickcount(i) = Clock.ElapsedMilliseconds + m_framerate(i)

                        m_playbackline(i) = m_workdata(m_index(i))
                    End If
                Next
            Else
                For i = 0 To m_framerate.Count - 1
                    m_counter(i) = -1
                    m_playbackline(i) = m_workdata(0)
                Next
            End If

            ' Expiring the solution re-runs SolveInstance, which rereads the file on every tick. A
            ' file that has lost all its lines leaves the timer stopped, as the solve's error does.
            ExpireSolution(True)
            tmrEvent.Enabled = m_workdata.Count > 0
        End If
    End Sub


End Class
End Namespace
