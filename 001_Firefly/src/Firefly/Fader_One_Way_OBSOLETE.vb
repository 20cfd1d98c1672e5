Imports System.Drawing
Imports Grasshopper.Kernel
Namespace Firefly
''' <summary>
''' Hidden timer-driven predecessor. A Windows Forms timer re-solves the component itself, and the
''' Start input switches that timer on and off.
''' </summary>
Public Class Fader_One_Way_OBSOLETE
    Inherits GH_Component


    ''' <summary>
    ''' Guard flags so each event handler is attached only once per instance, however many times
    ''' SolveInstance runs.
    ''' </summary>
    Private m_eventDocRemoved As Boolean = False
    Private m_eventObjectsDeleted As Boolean = False

    Dim val1 As Integer
    Dim val2 As Integer
    Dim delay As Integer
    Dim easeOut As Integer
    Private WithEvents tmrEvent As New System.Windows.Forms.Timer
    Dim CurrentIndex As Integer
    Dim TickCount As Long
    Dim myFade As Integer

    Dim StartTime As Long
    Dim StartTimeEout As Long
    Dim StartTimewait As Long
    Dim CurrentTime As Long

    ''' <summary>
    ''' Each implementation of GH_Component must provide a public 
    ''' constructor without any arguments.
    ''' Category represents the Tab in which the component will appear, 
    ''' Subcategory the panel. If you use non-existing tab or panel names, 
    ''' new tabs/panels will automatically be created.
    ''' </summary>
    Public Sub New()
        MyBase.New("Fader One Way", "Fader1", "Fade between one value to another based on a time interval (ms).", "Firefly", "Utility")

    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
        Get

            Return My.Resources.Icon_Fade_Oneway_yellow
        End Get
    End Property

    ''' <summary>
    ''' Each component must have a unique Guid to identify it. 
    ''' It is vital this Guid doesn't change otherwise old ghx files 
    ''' that use the old ID will partially fail during loading.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("f9434a10-4672-4016-b2ba-e75edf15bd51")
        End Get
    End Property

    ''' <summary>
    ''' The exposure of a component determines the placement of the
    ''' component in the grasshopper canvas. You can place components
    ''' on multiple tabs (.Primary, .Tertiary, etc) or make them hidden.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddIntegerParameter("Value 1", "V1", "The first numeric extreme of the fade", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Value 2", "V2", "The second numeric extreme of the fade", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Fade Interval", "T", "The time interval (ms) to fade from one value to the other. The smallest time interval that will be accepted is 100ms.", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Delay Out", "D", "A time delay (ms) to wait before after the value has reached the V2 value but before it resets the value counter back to V1.", GH_ParamAccess.item, 0)

        pManager.AddBooleanParameter("Start", "S", "Start/Stop Boolean toggle", GH_ParamAccess.item, True)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddIntegerParameter("Fading Output", "O", "Fading Output", GH_ParamAccess.item)
    End Sub


    ''' <summary>
    ''' Stops the timer when the document holding this component closes, or when the component
    ''' belongs to no document. It then detaches so the handler does not run again.
    ''' </summary>
    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)
        Dim ghdoc As GH_Document = OnPingDocument()
        If ghdoc Is Nothing OrElse ghdoc Is doc Then
            tmrEvent.Enabled = False
            RemoveHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf Me.OnDocRemoved
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer when this component is among the deleted objects. The sender is the document
    ''' that raised the event.
    ''' </summary>
    Private Sub ObjectsDeleted(sender As Object, e As GH_DocObjectEventArgs)
        If e.Objects.Contains(Me) Then
            tmrEvent.Enabled = False
            RemoveHandler DirectCast(sender, GH_Document).ObjectsDeleted, AddressOf Me.ObjectsDeleted
            m_eventObjectsDeleted = False
        End If
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        If Not m_eventDocRemoved Then
            m_eventDocRemoved = True
            AddHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf Me.OnDocRemoved
        End If

        If Not m_eventObjectsDeleted Then
            m_eventObjectsDeleted = True
            AddHandler OnPingDocument().ObjectsDeleted, AddressOf Me.ObjectsDeleted
        End If

        DA.GetData(0, val1)
        DA.GetData(1, val2)
        ' A Start of False stops the timer even when a time below is rejected.
        Dim start As Boolean
        DA.GetData(4, start)
        If Not start Then tmrEvent.Enabled = False
        ' Enforces the documented 100 ms minimum fade. A rejected time is not kept, so a running
        ' timer goes on with the last accepted ones.
        Dim fade, wait As Integer
        DA.GetData(2, fade)
        If fade < 100 Then
            Return
        End If

        DA.GetData(3, wait)
        If wait < 0 Then
            Return
        End If
        easeOut = fade
        delay = wait

        tmrEvent.Enabled = start

        ' Publishes whatever the last tick computed, not a value calculated from this solve's
        ' inputs.
        DA.SetData(0, myFade)

    End Sub

    Private Sub tmrEvent_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrEvent.Tick
        ' First tick only: lays out the end of the fade and the end of the delay from the current
        ' time.
        If CurrentIndex = 0 Then
            StartTime = Clock.ElapsedMilliseconds
            StartTimewait = StartTime + easeOut
            StartTimeEout = StartTime + easeOut + delay

        End If

        ' The timer is off while this tick's work and the re-solve below run, and is switched back
        ' on at the end.
        tmrEvent.Enabled = False

        If Clock.ElapsedMilliseconds > TickCount Then

            CurrentTime = Clock.ElapsedMilliseconds

            ' Fade plus delay has elapsed, so a new cycle is scheduled from now.
            If CurrentTime >= StartTimeEout Then
                StartTime = Clock.ElapsedMilliseconds
                StartTimewait = StartTime + easeOut
                StartTimeEout = StartTime + easeOut + delay
            End If

            ' Rising case: with val1=0, val2=200, easeOut=1000 and 250 ms elapsed, the result is
            ' 0+CInt(0.25*200) = 50, and CInt rounds half to even. If val1 equals val2, or
            ' CurrentTime equals StartTimewait exactly, no branch matches and myFade keeps its
            ' previous value.
            If val1 < val2 And CurrentTime < StartTimewait Then
                myFade = (val1 + CInt(((CurrentTime - StartTime) / easeOut) * (val2 - val1)))
            ElseIf val2 < val1 And CurrentTime < StartTimewait Then
                myFade = (val2 - CInt(((CurrentTime - StartTimewait) / easeOut) * (val1 - val2)))
            ElseIf val1 < val2 And CurrentTime > StartTimewait Then
                myFade = val2
            ElseIf val2 < val1 And CurrentTime > StartTimewait Then
                myFade = val2
            End If

            ' Re-solves so that SolveInstance publishes the new myFade.
            ExpireSolution(True)
            ' From here on this block no longer resets the schedule; only the cycle-end check
            ' above does.
            CurrentIndex = 1
        End If
        tmrEvent.Enabled = True
    End Sub

End Class

End Namespace
