Imports System
Imports System.Linq


Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types


Imports GH_IO.Serialization
Imports System.IO.Ports

Namespace Firefly
''' <summary>
''' Encodes nine pin inputs into one comma-separated command line per solve and writes it to the
''' serial port only while Start is True.
''' </summary>
Public Class Uno_Write

    Inherits GH_Component
    ''' <summary>
    ''' Kept between solves so the same port object is reused. It is replaced only when the Port
    ''' input gives a different COM name.
    ''' </summary>
    Dim MyPort As SerialPortWrapper

    Private m_PWM As Boolean = False
    Private m_Servo As Boolean = False
    Private m_Digital As Boolean = True

    ''' <summary>
    ''' Each pin field is an offset plus a value, so the leading digit carries the mode and the rest
    ''' carries the value. Digital sends 10000 or 10001, PWM sends 20000 to 20255, and servo sends
    ''' 30000 to 30180.
    ''' </summary>
    Dim m_Digital_offset As Integer = 10000
    Dim m_PWM_offset As Integer = 20000
    Dim m_Servo_offset As Integer = 30000


    Public Sub New()

        MyBase.New("Uno Write", "Uno Write", "This component will write values to all corresponding digital" + System.Environment.NewLine + _
                                             "pins on an Arduino Uno board.  This component will also" + System.Environment.NewLine + _
                                             "work on older boards like Arduino Duemilanove, Diecimilla," + System.Environment.NewLine + _
                                             " or Lillypad board.  Note: This component is meant to be" + System.Environment.NewLine + _
                                             "used in tandem with the Firefly Uno Arduino Sketch which" + System.Environment.NewLine + _
                                             "can be downloaded from the Firefly website at:" + System.Environment.NewLine + _
                                             "http://www.plugin-downloads.example.", _
                                            "Firefly", "Arduino & I/O Boards")


    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Grasshopper identifies this component in saved files by this GUID, so changing it
            ' breaks existing definitions.
            Return New Guid("{e628b429-6593-4300-a376-c51ea3a4f75c}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Uno_Write

        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary

        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        ' Defaults to False so nothing is written until the user turns Start on.
        pManager.AddBooleanParameter("Start Writing Values", "Start", "Input an Boolean value (True/False) to start writing values to the Arduino", GH_ParamAccess.item, False)

        ' A persistent 0 means an unconnected pin input reads as 0, which is LOW in the default
        ' Digital mode.
        Dim Pin13Param As New IntegerParameter_Servo()
        Pin13Param.SetPersistentData(0)
        Pin13Param.Digital = True
        Pin13Param.Servo = False
        ' This is input index 1. SolveInstance reads pins by index, so the registration order 13,
        ' 12, 11, 10, 9, 8, 6, 5, 3 must match the GetData indices and the field order of the
        ' command string.
        pManager.AddParameter(Pin13Param, "Digital Pin 13", "DPin13", "Integer to write to Digital Pin 13.  Right-click on the input to set the input status (Digital or Servo).  If the Digital status is set then the integer (0) will send a LOW value and a (1) will send a HIGH value.  If the Servo status is set then any value between 0-180 can be used to for servo positioning.", GH_ParamAccess.item)

        Dim Pin12Param As New IntegerParameter_Servo()
        Pin12Param.SetPersistentData(0)
        Pin12Param.Digital = True
        Pin12Param.Servo = False
        pManager.AddParameter(Pin12Param, "Digital Pin 12", "DPin12", "Integer to write to Digital Pin 12.  Right-click on the input to set the input status (Digital or Servo).  If the Digital status is set then the integer (0) will send a LOW value and a (1) will send a HIGH value.  If the Servo status is set then any value between 0-180 can be used to for servo positioning.", GH_ParamAccess.item)

        ' Pins 11, 6, 5 and 3 use IntegerParameter_PWM, which has Digital, PWM and Servo flags.
        ' The other pins use IntegerParameter_Servo, which has only Digital and Servo.
        Dim Pin11Param As New IntegerParameter_PWM()
        Pin11Param.SetPersistentData(0)
        Pin11Param.Digital = True
        Pin11Param.PWM = False
        Pin11Param.Servo = False
        pManager.AddParameter(Pin11Param, "Digital Pin 11~", "DPin11~", "Integer to write to Digital Pin 11.  Right-click on the input to set the input status (Digital, PWM, Servo).  If the Digital status is set then the integer (0) will send a LOW value and a (1) will send a HIGH value.  If the PWM status is set then any value between 0-255 can be used to analogWrite to the specified pin.  If the Servo status is set then any value between 0-180 can be used to for servo positioning.", GH_ParamAccess.item)

        Dim Pin10Param As New IntegerParameter_Servo()
        Pin10Param.SetPersistentData(0)
        Pin10Param.Digital = True
        Pin10Param.Servo = False
        pManager.AddParameter(Pin10Param, "Digital Pin 10~", "DPin10~", "Integer to write to Digital Pin 10.  Right-click on the input to set the input status (Digital or Servo).  If the Digital status is set then the integer (0) will send a LOW value and a (1) will send a HIGH value. If the Servo status is set then any value between 0-180 can be used to for servo positioning.", GH_ParamAccess.item)

        Dim Pin9Param As New IntegerParameter_Servo()
        Pin9Param.SetPersistentData(0)
        Pin9Param.Digital = True
        Pin9Param.Servo = False
        pManager.AddParameter(Pin9Param, "Digital Pin 9~", "DPin9~", "Integer to write to Digital Pin 9.  Right-click on the input to set the input status (Digital or Servo).  If the Digital status is set then the integer (0) will send a LOW value and a (1) will send a HIGH value. If the Servo status is set then any value between 0-180 can be used to for servo positioning.", GH_ParamAccess.item)

        Dim Pin8Param As New IntegerParameter_Servo()
        Pin8Param.SetPersistentData(0)
        Pin8Param.Digital = True
        Pin8Param.Servo = False
        pManager.AddParameter(Pin8Param, "Digital Pin 8", "DPin8", "Integer to write to Digital Pin 8.  Right-click on the input to set the input status (Digital or Servo).  If the Digital status is set then the integer (0) will send a LOW value and a (1) will send a HIGH value.  If the Servo status is set then any value between 0-180 can be used to for servo positioning.", GH_ParamAccess.item)

        Dim Pin6Param As New IntegerParameter_PWM()
        Pin6Param.SetPersistentData(0)
        Pin6Param.Digital = True
        Pin6Param.PWM = False
        Pin6Param.Servo = False
        pManager.AddParameter(Pin6Param, "Digital Pin 6~", "DPin6~", "Integer to write to Digital Pin 6.  Right-click on the input to set the input status (Digital, PWM, Servo).  If the Digital status is set then the integer (0) will send a LOW value and a (1) will send a HIGH value.  If the PWM status is set then any value between 0-255 can be used to analogWrite to the specified pin.  If the Servo status is set then any value between 0-180 can be used to for servo positioning.", GH_ParamAccess.item)

        Dim Pin5Param As New IntegerParameter_PWM()
        Pin5Param.SetPersistentData(0)
        Pin5Param.Digital = True
        Pin5Param.PWM = False
        Pin5Param.Servo = False
        pManager.AddParameter(Pin5Param, "Digital Pin 5~", "DPin5~", "Integer to write to Digital Pin 5.  Right-click on the input to set the input status (Digital, PWM, Servo).  If the Digital status is set then the integer (0) will send a LOW value and a (1) will send a HIGH value.  If the PWM status is set then any value between 0-255 can be used to analogWrite to the specified pin.  If the Servo status is set then any value between 0-180 can be used to for servo positioning.", GH_ParamAccess.item)

        Dim Pin3Param As New IntegerParameter_PWM()
        Pin3Param.SetPersistentData(0)
        Pin3Param.Digital = True
        Pin3Param.PWM = False
        Pin3Param.Servo = False
        pManager.AddParameter(Pin3Param, "Digital Pin 3~", "DPin3~", "Integer to write to Digital Pin 3.  Right-click on the input to set the input status (Digital, PWM, Servo).  If the Digital status is set then the integer (0) will send a LOW value and a (1) will send a HIGH value.  If the PWM status is set then any value between 0-255 can be used to analogWrite to the specified pin.  If the Servo status is set then any value between 0-180 can be used to for servo positioning.", GH_ParamAccess.item)

        ' Index 10 has no default. If nothing is connected, the port number stays 0 and the name
        ' built from it is "COM0".
        pManager.AddIntegerParameter("Port Number", "Port", "The Port Number has to be the same Serial Port assigned in the Arduino Sketch.  You can find which COM port you are using by clicking on the Tools>Serial Port button on the Arduino IDE.", GH_ParamAccess.item)

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        ' Out is set only while Start is True. It carries the readable values, not the encoded
        ' string written to the port.
        pManager.AddTextParameter("Arduino Output", "Out", "Returns the string that will be sent to the Arduino board.  The Arduino sketch that accompanies this component will split this string up and send the values to the appropriate pins.", GH_ParamAccess.item)
        pManager.AddTextParameter("Status Message", "Msg", "Current status of Serial Port", GH_ParamAccess.item)

    End Sub

    ''' <summary>
    ''' Returns False for Nothing or for any parameter that is not an IntegerParameter_PWM, so a pin
    ''' registered with IntegerParameter_Servo never takes a PWM branch.
    ''' </summary>
    Public Function GetPWMState(ByVal param As IGH_Param) As Boolean

        If param Is Nothing Then Return False

        If Not TypeOf param Is IntegerParameter_PWM Then Return False

        Dim my_parameter As IntegerParameter_PWM = DirectCast(param, IntegerParameter_PWM)

        Return my_parameter.PWM

    End Function

    ''' <summary>
    ''' Reads Servo only from IntegerParameter_PWM inputs. GetServoState2 is the counterpart for
    ''' IntegerParameter_Servo inputs, and the two are not interchangeable.
    ''' </summary>
    Public Function GetServoState(ByVal param As IGH_Param) As Boolean

        If param Is Nothing Then Return False

        If Not TypeOf param Is IntegerParameter_PWM Then Return False

        Dim my_parameter As IntegerParameter_PWM = DirectCast(param, IntegerParameter_PWM)

        Return my_parameter.Servo

    End Function

    Public Function GetServoState2(ByVal param As IGH_Param) As Boolean

        If param Is Nothing Then Return False

        If Not TypeOf param Is IntegerParameter_Servo Then Return False

        Dim my_parameter As IntegerParameter_Servo = DirectCast(param, IntegerParameter_Servo)

        Return my_parameter.Servo

    End Function

    ''' <summary>
    ''' A wrong parameter type gives False here rather than an error. If every getter returns False
    ''' for a pin, that pin's field is left empty.
    ''' </summary>
    Public Function GetDigitalState(ByVal param As IGH_Param) As Boolean

        If param Is Nothing Then Return False

        If Not TypeOf param Is IntegerParameter_PWM Then Return False

        Dim my_parameter As IntegerParameter_PWM = DirectCast(param, IntegerParameter_PWM)

        Return my_parameter.Digital

    End Function

    Public Function GetDigitalState2(ByVal param As IGH_Param) As Boolean

        If param Is Nothing Then Return False

        If Not TypeOf param Is IntegerParameter_Servo Then Return False

        Dim my_parameter As IntegerParameter_Servo = DirectCast(param, IntegerParameter_Servo)

        Return my_parameter.Digital

    End Function

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)


        'Declare General Variables
        Dim Pin13Cmd As String = Nothing
        ' Each Cmd and Val stays Nothing when no mode branch runs for its pin. String.Format
        ' renders Nothing as an empty field, giving output such as "10001,,20128,...".
        Dim Pin13Val As String = Nothing
        Dim Pin12Cmd As String = Nothing
        Dim Pin12Val As String = Nothing
        Dim Pin11Cmd As String = Nothing
        Dim Pin11Val As String = Nothing
        Dim Pin10Cmd As String = Nothing
        Dim Pin10Val As String = Nothing
        Dim Pin9Cmd As String = Nothing
        Dim Pin9Val As String = Nothing
        Dim Pin8Cmd As String = Nothing
        Dim Pin8Val As String = Nothing
        Dim Pin6Cmd As String = Nothing
        Dim Pin6Val As String = Nothing
        Dim Pin5Cmd As String = Nothing
        Dim Pin5Val As String = Nothing
        Dim Pin3Cmd As String = Nothing
        Dim Pin3Val As String = Nothing

        'Create Variables for write output
        Dim WStartVal As Boolean
        Dim WPin13Cmd As Integer
        Dim WPin12Cmd As Integer
        Dim WPin11Cmd As Integer
        Dim WPin10Cmd As Integer
        Dim WPin9Cmd As Integer
        Dim WPin8Cmd As Integer
        Dim WPin6Cmd As Integer
        Dim WPin5Cmd As Integer
        Dim WPin3Cmd As Integer
        Dim WPortNumber As Integer


        'Get data
        DA.GetData(0, WStartVal)

        ' If GetData finds no data it leaves the variable at 0. Each pin block then treats that as
        ' LOW or as the lower clamp.
        DA.GetData(1, WPin13Cmd)
        DA.GetData(2, WPin12Cmd)
        DA.GetData(3, WPin11Cmd)
        DA.GetData(4, WPin10Cmd)
        DA.GetData(5, WPin9Cmd)
        DA.GetData(6, WPin8Cmd)
        DA.GetData(7, WPin6Cmd)
        DA.GetData(8, WPin5Cmd)
        DA.GetData(9, WPin3Cmd)

        'set default port number and add to data
        WPortNumber = Nothing
        DA.GetData(10, WPortNumber)

        'Manage Serial Port Object
        If MyPort Is Nothing Then
            'port has not been opened before, create it
            MyPort = Module1.GetAPort("COM" & WPortNumber)
        ElseIf MyPort.PortName <> "COM" & WPortNumber Then
            'port number has changed, close the old port and get the new one
            MyPort.ClosePort()
            ' The old port is closed before the reference is overwritten, because afterwards this
            ' component holds no reference to it. The comparison uses full names, for example
            ' "COM3" against "COM4" when Port changes from 3 to 4.
            MyPort = Module1.GetAPort("COM" & WPortNumber)
        End If


        '---------------------------------------
        'PIN13
        '---------------------------------------
        ' check digitalstate
        If GetDigitalState2(Params.Input(1)) = True Then

            ' if low , write low
            If WPin13Cmd <= 0 Then
                ' Modes are checked in the order Digital, then PWM, then Servo, so Digital wins if
                ' more than one flag is set. Any value of 0 or less sends 10000 (LOW) and any
                ' value of 1 or more sends 10001 (HIGH), so an input of 5 still sends HIGH. The
                ' two tests together cover every integer.
                Pin13Cmd = m_Digital_offset.ToString()
                Pin13Val = "LOW"
                'if high , write high
            ElseIf WPin13Cmd >= 1 Then
                Pin13Cmd = (m_Digital_offset + 1).ToString()
                Pin13Val = "HIGH"
            End If
            'then if servo state is true
        ElseIf GetServoState2(Params.Input(1)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin13Cmd <= 0 Then
                ' Servo values are clamped to 0..180. An input of -20 sends 30000 and an input of
                ' 250 sends 30180.
                Pin13Cmd = m_Servo_offset.ToString()
                Pin13Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin13Cmd >= 180 Then
                Pin13Cmd = (m_Servo_offset + 180).ToString
                Pin13Val = "180"
            Else
                'otherwise
                Pin13Cmd = (WPin13Cmd + m_Servo_offset).ToString
                ' This branch is reached only for 1..179, so the displayed value equals the
                ' encoded one. For example, 90 gives "30090" and "90".
                Pin13Val = WPin13Cmd.ToString
            End If
        End If


        '---------------------------------------
        'PIN12
        '---------------------------------------
        ' check digitalstate
        If GetDigitalState2(Params.Input(2)) = True Then

            ' if low , write low
            If WPin12Cmd <= 0 Then
                ' Same digital encoding as pin 13.
                Pin12Cmd = m_Digital_offset.ToString()
                Pin12Val = "LOW"
                'if high , write high
            ElseIf WPin12Cmd >= 1 Then
                Pin12Cmd = (m_Digital_offset + 1).ToString()
                Pin12Val = "HIGH"
            End If
            'then if servo state is true
        ElseIf GetServoState2(Params.Input(2)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin12Cmd <= 0 Then
                ' Same servo clamp as pin 13.
                Pin12Cmd = m_Servo_offset.ToString()
                Pin12Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin12Cmd >= 180 Then
                Pin12Cmd = (m_Servo_offset + 180).ToString
                Pin12Val = "180"
            Else
                'otherwise
                Pin12Cmd = (WPin12Cmd + m_Servo_offset).ToString
                Pin12Val = WPin12Cmd.ToString
            End If
        End If


        '---------------------------------------
        'PIN11
        '---------------------------------------
        ' check PWM state
        If GetDigitalState(Params.Input(3)) = True Then

            ' if low , write low
            If WPin11Cmd <= 0 Then
                ' Pin 11 uses the getters without the 2 suffix because it is registered as an
                ' IntegerParameter_PWM input.
                Pin11Cmd = m_Digital_offset.ToString()
                Pin11Val = "LOW"
                'if high , write high
            ElseIf WPin11Cmd >= 1 Then
                Pin11Cmd = (m_Digital_offset + 1).ToString()
                Pin11Val = "HIGH"
            End If
            'then if PWM state is true
        ElseIf GetPWMState(Params.Input(3)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin11Cmd <= 0 Then
                ' PWM values are clamped to 0..255. An input of 128 sends 20128 and an input of
                ' 300 sends 20255.
                Pin11Cmd = m_PWM_offset.ToString()
                Pin11Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin11Cmd >= 255 Then
                Pin11Cmd = (m_PWM_offset + 255).ToString
                Pin11Val = "255"
            Else
                'otherwise
                Pin11Cmd = (WPin11Cmd + m_PWM_offset).ToString
                Pin11Val = WPin11Cmd.ToString
            End If
            'then if servostate is true
        ElseIf GetServoState(Params.Input(3)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin11Cmd <= 0 Then
                ' Servo on a PWM-capable pin uses the same 30000 offset and 0..180 clamp as the
                ' IntegerParameter_Servo pins.
                Pin11Cmd = m_Servo_offset.ToString()
                Pin11Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin11Cmd >= 180 Then
                Pin11Cmd = (m_Servo_offset + 180).ToString
                Pin11Val = "180"
            Else
                'otherwise
                Pin11Cmd = (WPin11Cmd + m_Servo_offset).ToString
                Pin11Val = WPin11Cmd.ToString
            End If

        End If

        '---------------------------------------
        'PIN10
        '---------------------------------------
        ' check digitalstate
        If GetDigitalState2(Params.Input(4)) = True Then

            ' if low , write low
            If WPin10Cmd <= 0 Then
                ' Same digital encoding as pin 13, read through the IntegerParameter_Servo
                ' getters.
                Pin10Cmd = m_Digital_offset.ToString()
                Pin10Val = "LOW"
                'if high , write high
            ElseIf WPin10Cmd >= 1 Then
                Pin10Cmd = (m_Digital_offset + 1).ToString()
                Pin10Val = "HIGH"
            End If
            'then if servo state is true
        ElseIf GetServoState2(Params.Input(4)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin10Cmd <= 0 Then
                Pin10Cmd = m_Servo_offset.ToString()
                Pin10Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin10Cmd >= 180 Then
                Pin10Cmd = (m_Servo_offset + 180).ToString
                Pin10Val = "180"
            Else
                'otherwise
                Pin10Cmd = (WPin10Cmd + m_Servo_offset).ToString
                Pin10Val = WPin10Cmd.ToString
            End If
        End If

        '---------------------------------------
        'PIN9
        '---------------------------------------
        ' check digitalstate
        If GetDigitalState2(Params.Input(5)) = True Then

            ' if low , write low
            If WPin9Cmd <= 0 Then
                ' Same digital encoding as pin 13.
                Pin9Cmd = m_Digital_offset.ToString()
                Pin9Val = "LOW"
                'if high , write high
            ElseIf WPin9Cmd >= 1 Then
                Pin9Cmd = (m_Digital_offset + 1).ToString()
                Pin9Val = "HIGH"
            End If
            'then if servo state is true
        ElseIf GetServoState2(Params.Input(5)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin9Cmd <= 0 Then
                Pin9Cmd = m_Servo_offset.ToString()
                Pin9Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin9Cmd >= 180 Then
                Pin9Cmd = (m_Servo_offset + 180).ToString
                Pin9Val = "180"
            Else
                'otherwise
                Pin9Cmd = (WPin9Cmd + m_Servo_offset).ToString
                Pin9Val = WPin9Cmd.ToString
            End If
        End If

        '---------------------------------------
        'PIN8
        '---------------------------------------
        ' check digitalstate
        If GetDigitalState2(Params.Input(6)) = True Then

            ' if low , write low
            If WPin8Cmd <= 0 Then
                ' Same digital encoding as pin 13.
                Pin8Cmd = m_Digital_offset.ToString()
                Pin8Val = "LOW"
                'if high , write high
            ElseIf WPin8Cmd >= 1 Then
                Pin8Cmd = (m_Digital_offset + 1).ToString()
                Pin8Val = "HIGH"
            End If
            'then if servo state is true
        ElseIf GetServoState2(Params.Input(6)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin8Cmd <= 0 Then
                Pin8Cmd = m_Servo_offset.ToString()
                Pin8Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin8Cmd >= 180 Then
                Pin8Cmd = (m_Servo_offset + 180).ToString
                Pin8Val = "180"
            Else
                'otherwise
                Pin8Cmd = (WPin8Cmd + m_Servo_offset).ToString
                Pin8Val = WPin8Cmd.ToString
            End If
        End If


        '---------------------------------------
        'PIN6
        '---------------------------------------
        ' check PWM state
        If GetDigitalState(Params.Input(7)) = True Then
            ' if low , write low
            If WPin6Cmd <= 0 Then
                ' Same three-mode handling as pin 11.
                Pin6Cmd = m_Digital_offset.ToString()
                Pin6Val = "LOW"
                'if high , write high
            ElseIf WPin6Cmd >= 1 Then
                Pin6Cmd = (m_Digital_offset + 1).ToString()
                Pin6Val = "HIGH"
            End If
            'then if PWM state is true
        ElseIf GetPWMState(Params.Input(7)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin6Cmd <= 0 Then
                Pin6Cmd = m_PWM_offset.ToString()
                Pin6Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin6Cmd >= 255 Then
                Pin6Cmd = (m_PWM_offset + 255).ToString
                Pin6Val = "255"
            Else
                'otherwise
                Pin6Cmd = (WPin6Cmd + m_PWM_offset).ToString
                Pin6Val = WPin6Cmd.ToString
            End If
            'then if servostate is true
        ElseIf GetServoState(Params.Input(7)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin6Cmd <= 0 Then
                Pin6Cmd = m_Servo_offset.ToString()
                Pin6Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin6Cmd >= 180 Then
                Pin6Cmd = (m_Servo_offset + 180).ToString
                Pin6Val = "180"
            Else
                'otherwise
                Pin6Cmd = (WPin6Cmd + m_Servo_offset).ToString
                Pin6Val = WPin6Cmd.ToString
            End If
        End If

        '---------------------------------------
        'PIN5
        '---------------------------------------
        ' check PWM state
        If GetDigitalState(Params.Input(8)) = True Then

            ' if low , write low
            If WPin5Cmd <= 0 Then
                ' Same three-mode handling as pin 11.
                Pin5Cmd = m_Digital_offset.ToString()
                Pin5Val = "LOW"
                'if high , write high
            ElseIf WPin5Cmd >= 1 Then
                Pin5Cmd = (m_Digital_offset + 1).ToString()
                Pin5Val = "HIGH"
            End If
            'then if PWM state is true
        ElseIf GetPWMState(Params.Input(8)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin5Cmd <= 0 Then
                Pin5Cmd = m_PWM_offset.ToString()
                Pin5Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin5Cmd >= 255 Then
                Pin5Cmd = (m_PWM_offset + 255).ToString
                Pin5Val = "255"
            Else
                'otherwise
                Pin5Cmd = (WPin5Cmd + m_PWM_offset).ToString
                Pin5Val = WPin5Cmd.ToString
            End If
            'then if servostate is true
        ElseIf GetServoState(Params.Input(8)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin5Cmd <= 0 Then
                Pin5Cmd = m_Servo_offset.ToString()
                Pin5Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin5Cmd >= 180 Then
                Pin5Cmd = (m_Servo_offset + 180).ToString
                Pin5Val = "180"
            Else
                'otherwise
                Pin5Cmd = (WPin5Cmd + m_Servo_offset).ToString
                Pin5Val = WPin5Cmd.ToString
            End If
        End If

        '---------------------------------------
        'PIN3
        '---------------------------------------
        ' check PWM state
        If GetDigitalState(Params.Input(9)) = True Then

            ' if low , write low
            If WPin3Cmd <= 0 Then
                ' Same three-mode handling as pin 11.
                Pin3Cmd = m_Digital_offset.ToString()
                Pin3Val = "LOW"
                'if high , write high
            ElseIf WPin3Cmd >= 1 Then
                Pin3Cmd = (m_Digital_offset + 1).ToString()
                Pin3Val = "HIGH"
            End If
            'then if PWM state is true
        ElseIf GetPWMState(Params.Input(9)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin3Cmd <= 0 Then
                Pin3Cmd = m_PWM_offset.ToString()
                Pin3Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin3Cmd >= 255 Then
                Pin3Cmd = (m_PWM_offset + 255).ToString
                Pin3Val = "255"
            Else
                'otherwise
                Pin3Cmd = (WPin3Cmd + m_PWM_offset).ToString
                Pin3Val = WPin3Cmd.ToString
            End If
            'then if servostate is true
        ElseIf GetServoState(Params.Input(9)) = True Then
            'if value is zero or less then assign offset to variable
            If WPin3Cmd <= 0 Then
                Pin3Cmd = m_Servo_offset.ToString()
                Pin3Val = "0"
                'if it is at or above the maximum then clamp it
            ElseIf WPin3Cmd >= 180 Then
                Pin3Cmd = (m_Servo_offset + 180).ToString
                Pin3Val = "180"
            Else
                'otherwise
                Pin3Cmd = (WPin3Cmd + m_Servo_offset).ToString
                Pin3Val = WPin3Cmd.ToString
            End If
        End If

        'Build the write to serial strings 
        Dim B As String = Nothing
        Dim BMsg As String = Nothing

        ' Field order is fixed at 13, 12, 11, 10, 9, 8, 6, 5, 3, matching the inputs. Suppose pin
        ' 13 is HIGH, pin 12 is servo 90, pin 11 is PWM 128, and the rest are digital 0. That
        ' gives "10001,30090,20128,10000,10000,10000,10000,10000,10000".
        B = String.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}", Pin13Cmd, Pin12Cmd, Pin11Cmd, Pin10Cmd, Pin9Cmd, Pin8Cmd, Pin6Cmd, Pin5Cmd, Pin3Cmd)
        ' Readable counterpart of B for the Out output. The same inputs give
        ' "HIGH,90,128,LOW,LOW,LOW,LOW,LOW,LOW".
        BMsg = String.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}", Pin13Val, Pin12Val, Pin11Val, Pin10Val, Pin9Val, Pin8Val, Pin6Val, Pin5Val, Pin3Val)

        'Make sure user sets the Start value True before sending the write value
        'to serial
        If WStartVal = True Then

            ' When Start is False, Out is not set in this solve.
            DA.SetData(0, BMsg)

        End If

        ' Only this branch writes to the port. The other branches only set the status message.
        If WStartVal = True And MyPort.IsOpen = True Then
            Me.SendInfo(B)

            DA.SetData(1, "Now writing values to the Arduino board.")
        ElseIf WStartVal = True And MyPort.IsOpen = False Then
            DA.SetData(1, "Woops, it seems that you tried to start writing data to the Arduino board before opening the Serial Port.  Try using the Open Port component to open the serial connection before setting the Start boolean to True.")
        ElseIf WStartVal = False And MyPort.IsOpen = False Then
            DA.SetData(1, "The serial port is closed. Try using the Firefly Open Port component to open the serial port before begining to write values from the Arduino.")
        ElseIf WStartVal = False And MyPort.IsOpen = True Then
            DA.SetData(1, "The serial port is open so you may begin writing data to the serial port by setting the Start boolean value to True.")
        End If

    End Sub
    Public Sub SendInfo(ByVal Output As String)

        ' One write per solve, carrying all nine fields in a single line.
        MyPort.WriteLine(Output)

    End Sub



End Class
End Namespace
