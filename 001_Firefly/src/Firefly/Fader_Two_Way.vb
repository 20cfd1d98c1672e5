Imports System.Drawing
Imports Grasshopper.Kernel
Namespace Firefly
''' <summary>
''' Same clock-driven approach as Fader_One_Way, with four phases per loop: rise over T1, hold V2
''' for D1, fall over T2, then hold V1 for D2.
''' </summary>
Public Class Fader_Two_Way
    Inherits GH_Component

    ' PROPERTIES
    Public _v1 As Integer
    Public _v2 As Integer
    Public _d1 As Integer
    Public _d2 As Integer


    Public _t1 As Integer
    Public _t2 As Integer
    Public _cv As Double

    Public StartTime As Long
    ''' <summary>
    ''' True until the first solve, which sets the cycle start and zeroes the counter.
    ''' </summary>
    Public _mstart As Boolean = True
    Public _cnt As Integer


    ''' <summary>
    ''' Each implementation of GH_Component must provide a public 
    ''' constructor without any arguments.
    ''' Category represents the Tab in which the component will appear, 
    ''' Subcategory the panel. If you use non-existing tab or panel names, 
    ''' new tabs/panels will automatically be created.
    ''' </summary>
    Public Sub New()
        MyBase.New("Fader Two Way", "Fader2", "Fade between a minimum and maximum value based on the fade in and fade out time interval (ms). Use the GH_Timer component (Parameters/Special/Timer) to update the Fader values in real-time.", "Firefly", "Utility")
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
            Return New Guid("433ac2df-a9f8-6e6d-86f1-ed5e237a250c")
        End Get
    End Property

    ''' <summary>
    ''' The exposure of a component determines the placement of the
    ''' component in the grasshopper canvas. You can place components
    ''' on multiple tabs (.Primary, .Tertiary, etc) or make them hidden.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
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


    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddNumberParameter("Fading Output", "O", "Fading Output", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Loop Counter", "C", "Loop Counter", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)


        DA.GetData(0, _v1)
        DA.GetData(1, _v2)
        DA.GetData(2, _t1)
        ' Any negative interval or delay returns before SetData, leaving both outputs empty for
        ' this solve.
        If _t1 < 0 Then Return
        DA.GetData(3, _t2)
        If _t2 < 0 Then Return
        DA.GetData(4, _d1)
        If _d1 < 0 Then Return
        DA.GetData(5, _d2)
        If _d2 < 0 Then Return


        ' AT START OF SELF RUN...
        If _mstart Then
            StartTime = Clock.ElapsedMilliseconds
            _cnt = 0
            _mstart = False
        End If

        ' Elapsed ms in the current cycle. The phase boundaries below fall at T1, T1+D1, T1+D1+T2
        ' and T1+D1+T2+D2.
        Dim ts As Long = Clock.ElapsedMilliseconds - StartTime

        ' A zero T1 or T2 makes its branch range empty, so neither division can be by zero.
        If ts < _t1 Then

            _cv = ts * (_v2 - _v1) / _t1 + _v1

        ElseIf ts >= _t1 And ts < (_t1 + _d1) Then

            _cv = _v2

        ElseIf ts >= (_t1 + _d1) And ts < (_t1 + _d1 + _t2) Then

            ' Mirror of the rise: V2 minus the rise offset. With V1=10, V2=110, T1=1000, D1=500,
            ' T2=2000 and ts=2500: (110-(1000*100/2000+10))+10 = 60.
            _cv = (_v2 - ((ts - _t1 - _d1) * (_v2 - _v1) / _t2 + _v1)) + _v1

        ElseIf ts >= (_t1 + _d1 + _t2) And ts < (_t1 + _d1 + _t2 + _d2) Then

            _cv = _v1

        Else

            ' The loop is complete, so the clock restarts and the loop is counted. _cv is not set
            ' here, so this solve repeats the previous output.
            StartTime = Clock.ElapsedMilliseconds
            _cnt = _cnt + 1

        End If

        DA.SetData(0, _cv)
        DA.SetData(1, _cnt)

    End Sub

End Class

End Namespace
