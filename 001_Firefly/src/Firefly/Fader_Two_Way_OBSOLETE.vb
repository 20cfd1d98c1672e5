Imports System.Drawing
Imports Grasshopper.Kernel


Namespace Firefly
''' <summary>
''' Hidden timer-driven predecessor of Fader_Two_Way. Its Windows Forms timer re-solves the
''' component, and the Start input switches that timer.
''' </summary>
Public Class Fader_Two_Way_OBSOLETE
    Inherits GH_Component

    ' Set event booleans
    Private m_eventDocRemoved As Boolean = False
    Private m_eventObjectsDeleted As Boolean = False

    Dim minval As Integer
    Dim maxval As Integer
    Dim delayout As Integer
    Dim delayin As Integer
    Dim easeOut As Integer
    Dim easeIn As Integer
    Private WithEvents tmrEvent As New System.Windows.Forms.Timer
    Dim CurrentIndex As Integer
    Dim TickCount As Long
    Dim myFade As Integer

    Dim StartTime As Long
    Dim StartTimeEout As Long
    Dim StartTimeoutwait As Long
    Dim StartTimeinwait As Long
    Dim StartTimeEin As Long
    Dim CurrentTime As Long


    ''' <summary>
    ''' Each implementation of GH_Component must provide a public 
    ''' constructor without any arguments.
    ''' Category represents the Tab in which the component will appear, 
    ''' Subcategory the panel. If you use non-existing tab or panel names, 
    ''' new tabs/panels will automatically be created.
    ''' </summary>
    Public Sub New()
        MyBase.New("Fader Two Way", "Fader2", "Fade between a minimum and maximum value based on the fade in and fade out time interval (ms).", "Firefly", "Utility")


    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
        Get

            Return My.Resources.Icon_Fade_Twoway_yellow
        End Get
    End Property

    ''' <summary>
    ''' Each component must have a unique Guid to identify it. 
    ''' It is vital this Guid doesn't change otherwise old ghx files 
    ''' that use the old ID will partially fail during loading.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("437ac4df-c7f8-4e6d-86f1-ea5e237d550c")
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
        pManager.AddIntegerParameter("Minimum Value", "V1", "The minimum value for the fade", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Maximum Value", "V2", "The maximum value for the fade", GH_ParamAccess.item)

        pManager.AddIntegerParameter("Fade Out", "T1", "The time interval (ms) to fade from the minimum value to the maximum value.  " + _
                                                  "The smallest time interval that will be accepted is 100ms.", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Fade In", "T2", "The time interval (ms) to fade from the maximum value to the minimum value. " + _
                                              "The smallest time interval that will be accepted is 100ms.", GH_ParamAccess.item)

        pManager.AddIntegerParameter("Delay Out", "D1", "A time delay (ms) to wait before after the value has reached the maximum value " + _
                                                    "but before it starts the fade back to the minimum value.", GH_ParamAccess.item, 0)
        pManager.AddIntegerParameter("Delay In", "D2", "A time delay (ms) to wait before after the value has reached the minimum value " + _
                                                    "but before it starts the fade back to the maximum value.", GH_ParamAccess.item, 0)
        pManager.AddBooleanParameter("Start", "S", "Start/Stop Boolean toggle")

    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddIntegerParameter("Fading Output", "O", "Fading Output", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Stops the timer when the owning document closes or the component has no document, then
    ''' detaches this handler.
    ''' </summary>
    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)
        Dim ghdoc As GH_Document = OnPingDocument()
        If ghdoc Is Nothing OrElse ghdoc Is doc Then
            tmrEvent.Enabled = False
            RemoveHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf Me.OnDocRemoved
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer when this component is among the deleted objects, and detaches from the
    ''' document that raised the event.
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

        DA.GetData(0, minval)
        ' A Start of False stops the timer even when a time below is rejected.
        Dim start As Boolean
        DA.GetData(6, start)
        If Not start Then tmrEvent.Enabled = False
        ' Inputs are read out of index order. The fade-out time is checked before the maximum is
        ' read, so a rejected fade-out leaves maxval at its previous value.
        Dim fadeOut, fadeIn, waitOut, waitIn As Integer
        DA.GetData(2, fadeOut)
        ' Both fade times must be at least 100 ms, as the input descriptions state, and the tick
        ' divides by them. Rejected times are not kept, so a running timer goes on with the last
        ' accepted ones.
        If fadeOut < 100 Then
            Return
        End If

        DA.GetData(1, maxval)
        DA.GetData(3, fadeIn)
        If fadeIn < 100 Then
            Return
        End If

        DA.GetData(4, waitOut)
        If waitOut < 0 Then
            Return
        End If
        DA.GetData(5, waitIn)
        If waitIn < 0 Then
            Return
        End If
        easeOut = fadeOut
        easeIn = fadeIn
        delayout = waitOut
        delayin = waitIn

        tmrEvent.Enabled = start

        ' Publishes the value from the last tick; this solve does not compute a new one.
        DA.SetData(0, myFade)

    End Sub

    Private Sub tmrEvent_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrEvent.Tick
        ' First tick only: builds the schedule. With easeOut=1000, delayout=500, easeIn=2000 and
        ' delayin=500, the phases end at start+1000, +1500, +3500 and +4000.
        If CurrentIndex = 0 Then

            StartTime = Clock.ElapsedMilliseconds

            StartTimeoutwait = StartTime + easeOut
            StartTimeEout = StartTime + easeOut + delayout
            StartTimeinwait = StartTime + easeOut + delayout + easeIn
            StartTimeEin = StartTime + easeOut + easeIn + delayout + delayin
        End If

        ' Unlike the one-way version, this tick does not pause the timer while it works.
        If Clock.ElapsedMilliseconds > TickCount Then

            CurrentTime = Clock.ElapsedMilliseconds

            ' The full cycle is done, so the schedule is rebuilt from now. CurrentIndex is set
            ' back to 1 later in the same tick.
            If CurrentTime >= StartTimeEin Then
                CurrentIndex = 0
                StartTime = Clock.ElapsedMilliseconds

                StartTimeoutwait = StartTime + easeOut
                StartTimeEout = StartTime + easeOut + delayout
                StartTimeinwait = StartTime + easeOut + delayout + easeIn
                StartTimeEin = StartTime + easeOut + easeIn + delayout + delayin
            End If

            If CurrentTime < StartTimeoutwait Then
                ' Rising phase: 250 ms into a 1000 ms fade-out with minval=0 and maxval=100 gives
                ' 0+CInt(0.25*100) = 25, and CInt rounds half to even.
                myFade = (minval + CInt(((CurrentTime - StartTime) / easeOut) * (maxval - minval)))
            ElseIf CurrentTime >= StartTimeoutwait And CurrentTime <= StartTimeEout Then
                myFade = maxval
            ElseIf CurrentTime > StartTimeEout And CurrentTime < StartTimeinwait Then
                ' Falling phase, measured from the end of the hold: 1000 ms into a 2000 ms fade-in
                ' gives 100-CInt(0.5*100) = 50.
                myFade = maxval - CInt(((CurrentTime - StartTimeEout) / easeIn) * (maxval - minval))
            ElseIf CurrentTime >= StartTimeinwait And CurrentTime <= StartTimeEin Then
                myFade = minval
            End If

            ' Re-solves so that SolveInstance outputs the new myFade.
            ExpireSolution(True)
            CurrentIndex = 1
        End If
        tmrEvent.Enabled = True
    End Sub

End Class

End Namespace
