Imports System.Drawing
Imports Grasshopper.Kernel
Namespace Firefly
''' <summary>
''' Fader driven by the system clock. Each solve reads the tick count and derives the output from
''' the time since the cycle began, so the value only advances when something re-solves the
''' component, such as a timer.
''' </summary>
Public Class Fader_One_Way
    Inherits GH_Component

    ' PROPERTIES
    Public _v1 As Integer
    Public _v2 As Integer
    Public _d As Integer
    Public _t As Integer
    Public _cv As Double

    Public StartTime As Long
    ''' <summary>
    ''' True until the first solve, which sets the cycle start and zeroes the counter. This state
    ''' lives on the instance, so it carries across solutions.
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
        MyBase.New("Fader One Way", "Fader1", "Fade between one value to another based on a time interval (ms). Use the GH_Timer component (Parameters/Special/Timer) to update the Fader values in real-time.", "Firefly", "Utility")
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
            Return New Guid("f9434b17-4612-4014-d2ba-e75eef15bd53")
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
        pManager.AddIntegerParameter("Value 1", "V1", "The first numeric extreme of the fade", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Value 2", "V2", "The second numeric extreme of the fade", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Fade Interval", "T", "The time interval (ms) to fade from one value to the other. The smallest time interval that will be accepted is 100ms.", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Delay Out", "D", "A time delay (ms) to wait before after the value has reached the V2 value but before it resets the value counter back to V1.", GH_ParamAccess.item, 0)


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
        DA.GetData(2, _t)
        ' A negative T or D returns before SetData, so both outputs stay empty for this solve.
        If _t < 0 Then Return
        DA.GetData(3, _d)
        If _d < 0 Then Return

        If _mstart Then
            StartTime = Clock.ElapsedMilliseconds
            _cnt = 0
            _mstart = False
        End If

        Dim ts As Long = Clock.ElapsedMilliseconds - StartTime

        ' A T of 0 never enters this branch because ts is not negative, so the division below
        ' cannot be by zero.
        If ts < _t Then

            ' Linear ramp from V1 to V2. With V1=0, V2=255, T=1000 and ts=400: 400*255/1000+0 =
            ' 102.0.
            _cv = ts * (_v2 - _v1) / _t + _v1

        ElseIf ts >= _t And ts < (_t + _d) Then

            _cv = _v2

        Else

            ' The cycle of T+D ms is over, so the clock restarts and one loop is counted. _cv is
            ' not updated here, so this solve repeats the previous output.
            StartTime = Clock.ElapsedMilliseconds
            _cnt = _cnt + 1

        End If


        DA.SetData(0, _cv)
        DA.SetData(1, _cnt)

    End Sub

End Class

End Namespace
