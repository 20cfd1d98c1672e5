Imports System.Windows.Forms
Imports GH_IO.Serialization

Public Class UnoWriteTests

    ''' <summary>
    ''' Picks a pin mode as a user does, by building the parameter's context menu and clicking the
    ''' one item whose text matches.
    ''' </summary>
    Private Shared Sub Choose(param As IGH_Param, mode As String)
        Dim menu As New ToolStripDropDown()
        DirectCast(param, GH_Param).AppendAdditionalMenuItems(menu)
        menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = mode).PerformClick()
    End Sub

    <Fact>
    Public Sub EncodesEachPinByItsModeAndClampsTheValues()
        ' Inputs are the open flag, nine pin values and port 99; in the default digital mode 1,
        ' 200, 300, 5, 128 and 90 give HIGH, while 0 and -5 give LOW.
        Dim uno = Place(New Uno_Write(), True, 1, 200, 300, 0, -5, 5, 128, 90, 0, 99)
        Assert.Equal("HIGH,HIGH,HIGH,LOW,LOW,HIGH,HIGH,HIGH,LOW", Value(uno, 0))

        Choose(uno.Params.Input(2), "Servo")
        Choose(uno.Params.Input(3), "PWM")
        Choose(uno.Params.Input(5), "Servo")
        Choose(uno.Params.Input(7), "PWM")
        Choose(uno.Params.Input(8), "Servo")
        ' Worked example: Servo clamps 200 to 180 and -5 to 0 and keeps 90; PWM clamps 300 to 255
        ' and keeps 128; digital pins stay HIGH or LOW.
        Assert.Equal("HIGH,180,255,LOW,0,HIGH,128,90,LOW", Value(uno, 0))
        ' The line is encoded even though port 99 is not open; only the status output reports the
        ' failure.
        Assert.StartsWith("Woops", CStr(Value(uno, 1)))

        Resolve(uno, False)
        Assert.Empty(Output(uno, 0))
        Assert.StartsWith("The serial port is closed", CStr(Value(uno, 1)))
    End Sub

    <Fact>
    Public Sub PinModesShowInTheMenuAndAreSavedAndRead()
        Dim pwm As New IntegerParameter_PWM()
        Choose(pwm, "Servo")
        Dim menu As New ToolStripDropDown()
        pwm.AppendAdditionalMenuItems(menu)
        ' The menu holds three checkable items, and only the chosen one, the last, is checked.
        Assert.Equal({False, False, True}, menu.Items.OfType(Of ToolStripMenuItem)().Select(Function(i) i.Checked))

        Dim chunk As New GH_LooseChunk("pin")
        pwm.Write(chunk)
        Dim loaded As New IntegerParameter_PWM()
        loaded.Read(chunk)
        Assert.Equal({False, False, True}, {loaded.Digital, loaded.PWM, loaded.Servo})

        Dim servo As New IntegerParameter_Servo()
        Choose(servo, "Servo")
        Dim servoChunk As New GH_LooseChunk("pin")
        servo.Write(servoChunk)
        ' Digital is set False beforehand, so the result shows Read restoring the saved flags
        ' rather than keeping earlier values.
        Dim loadedServo As New IntegerParameter_Servo() With {.Digital = False}
        loadedServo.Read(servoChunk)
        Assert.Equal({False, True}, {loadedServo.Digital, loadedServo.Servo})

        Dim fresh As New IntegerParameter_Servo() With {.Servo = True, .Digital = False}
        ' A chunk with no saved mode resets the parameter to digital and clears a Servo flag set
        ' beforehand.
        fresh.Read(New GH_LooseChunk("empty"))
        Assert.Equal({True, False}, {fresh.Digital, fresh.Servo})
    End Sub

End Class
