Imports System.IO
Imports System.IO.Ports

Public Class DeviceTests

    <Fact>
    Public Sub OpenPortOpensClosesAndClosesWhenRemoved()
        ' Each test runs the Arduino emulator on its own port number (21 to 26); StartBoard has
        ' already waited for its first printed line, and ending the Using block kills the process.
        Using StartBoard(21, "serial")
            Dim open = OpenPort(21)
            Assert.True(GetAPort("COM21").IsOpen)
            ' Resolve sets input 0 to False, after which the status reports a closed port; setting
            ' it to True again reopens the same COM21.
            Resolve(open, False)
            Assert.StartsWith("The serial port is closed", CStr(Value(open, 0)))
            Resolve(open, True)
            Assert.True(GetAPort("COM21").IsOpen)
            ' Removing the component from its document must also close the port, not only the
            ' False input.
            open.OnPingDocument().RemoveObject(open, False)
            Assert.False(GetAPort("COM21").IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub SerialReadAndItsObsoleteVersionReadTheBoardsLines()
        Using StartBoard(22, "serial")
            Dim open = OpenPort(22)
            ' The inputs are True and port 22; ReadUntilData re-solves until output 0 holds a
            ' board line of the form "tick,<number>".
            Dim read = Place(New SerialRead_Generic(), True, 22)
            Assert.True(ReadUntilData(read))
            Assert.Matches("^tick,\d+$", CStr(Value(read, 0)))
            Assert.Equal("Now reading values from the serial port.", Value(read, 1))

            ' The obsolete reader takes two more inputs, True and 50, and solves by itself: the
            ' test only pumps the message loop and never calls Resolve, waiting until three
            ' distinct values have appeared at output 0.
            Dim timed = Place(New SerialRead_Generic_OBSOLETE(), True, 22, True, 50)
            Dim seen As New HashSet(Of String)
            Assert.True(PumpUntil(Function()
                                      seen.Add(CStr(Value(timed, 0)))
                                      Return seen.Count >= 3
                                  End Function, 5000))
            ' Setting the obsolete reader's third input to False and then closing the port stops
            ' its repeated solutions before the board is killed.
            Resolve(timed, Nothing, Nothing, False)
            Resolve(open, False)
        End Using
    End Sub

    <Fact>
    Public Sub UnoReadAndItsObsoleteVersionReadNinePins()
        Using StartBoard(23, "uno")
            Dim open = OpenPort(23)
            Dim uno = Place(New Uno_Read(), True, 23)
            Assert.True(ReadUntilData(uno))
            ' The uno board's first nine outputs are pins: the first six must lie in 0..1023, the
            ' last three in 0..1.
            Dim pins = Enumerable.Range(0, 9).Select(Function(i) CInt(Value(uno, i))).ToList()
            Assert.All(pins.Take(6), Sub(v) Assert.InRange(v, 0, 1023))
            Assert.All(pins.Skip(6), Sub(v) Assert.InRange(v, 0, 1))

            Dim timed = Place(New Uno_Read_OBSOLETE(), True, 23, True, 50)
            ' Progress is measured by the document's solution count, which must rise by at least
            ' three on its own.
            Dim start = timed.OnPingDocument().SolutionCount
            Assert.True(PumpUntil(Function() timed.OnPingDocument().SolutionCount >= start + 3 AndAlso Output(timed, 8).Count > 0, 5000))
            ' No port 99 is open, so the status on output 9 starts with "Woops".
            Resolve(timed, Nothing, 99)
            Assert.StartsWith("Woops", CStr(Value(timed, 9)))
            Resolve(timed, Nothing, Nothing, False)
            Resolve(open, False)
            ' With the port closed, a plain re-solve of the newer reader leaves output 0 empty and
            ' reports "Woops".
            Resolve(uno)
            Assert.Empty(Output(uno, 0))
            Assert.StartsWith("Woops", CStr(Value(uno, 9)))
        End Using
    End Sub

    <Fact>
    Public Sub MegaReadAndItsObsoleteVersionReadTheirPins()
        Using StartBoard(24, "mega")
            Dim open = OpenPort(24)
            Dim mega = Place(New Mega_Read(), True, 24)
            Assert.True(ReadUntilData(mega))
            ' Each of the 26 outputs of Mega_Read must hold exactly one item.
            Assert.Equal(26, Enumerable.Range(0, 26).Count(Function(i) Output(mega, i).Count = 1))
            ' The obsolete Mega reader takes False and 0 as extra inputs and reports its status on
            ' output 24.
            Dim old = Place(New Mega_Read_OBSOLETE(), True, 24, False, 0)
            Assert.True(ReadUntilData(old))
            Assert.Equal("Now reading values from the Arduino board.", Value(old, 24))
            Resolve(open, False)
        End Using
    End Sub

    <Fact>
    Public Sub WiiNunchuckAndItsObsoleteVersionReadSevenValues()
        Using StartBoard(25, "wii")
            Dim open = OpenPort(25)
            ' Both versions get the same checks: outputs 0 to 4 in 0..1023 and output 6 either "0"
            ' or "1".
            For Each wii As GH_Component In {Place(New Wii_Nunchuck(), True, 25), Place(New Wii_Nunchuck_OBSOLETE(), True, 25, False, 0)}
                Assert.True(ReadUntilData(wii))
                Assert.All(Enumerable.Range(0, 5), Sub(i) Assert.InRange(CInt(Value(wii, i)), 0, 1023))
                Assert.Contains(CStr(Value(wii, 6)), {"0", "1"})
            Next
            Dim old = Place(New Wii_Nunchuck_OBSOLETE(), True, 25, False, 0)
            ' A separate obsolete copy is pointed at port 99 so that its status on output 7 shows
            ' the failure.
            Resolve(old, Nothing, 99)
            Assert.StartsWith("Woops", CStr(Value(old, 7)))
            Resolve(open, False)
        End Using
    End Sub

    <Fact>
    Public Sub SerialWriteAndUnoWriteReachTheBoard()
        Using board = StartBoard(26, "uno")
            Dim open = OpenPort(26)
            Place(New SerialWrite_Generic(), True, "hello board", 26)
            Dim uno = Place(New Uno_Write(), True, 1, 200, 300, 0, -5, 5, 128, 90, 0, 26)
            Dim menu As New Windows.Forms.ToolStripDropDown()
            DirectCast(uno.Params.Input(3), IntegerParameter_PWM).AppendAdditionalMenuItems(menu)
            ' Clicking the second item of pin 3's mode menu changes the line Uno_Write sends; the
            ' board prints each line it gets as "received: ...", so the test waits for the line
            ' sent after the click, then checks that the plain write and the line sent before the
            ' click also arrived.
            menu.Items(1).PerformClick()
            Assert.True(PumpUntil(Function() board.Lines().Contains("received: 10001,10001,20255,10000,10000,10001,10001,10001,10000"), 5000))
            Assert.Contains("received: hello board", board.Lines())
            Assert.Contains("received: 10001,10001,10001,10000,10000,10001,10001,10001,10000", board.Lines())
            Resolve(open, False)
        End Using
    End Sub

    <Fact>
    Public Sub PortsAvailableListsThePortNumbers()
        Dim ports = Place(New PortsAvailable())
        ' Output 0 lists each system port name with its first three characters cut, so "COM21"
        ' becomes "21".
        Assert.Equal(SerialPort.GetPortNames().Select(Function(p) p.Substring(3)), Output(ports, 0).Cast(Of String)())
    End Sub

    <Fact>
    Public Sub SerialFailuresAreLoggedToErrorlog()
        ' ErrorLog appends to errorlog.txt in the all-users application data folder; only the end
        ' is checked, so older entries may precede it, and each entry is the three parts joined by
        ' " :: ", then a trailing " :: " and a newline.
        Dim log = Path.Combine(FileIO.SpecialDirectories.AllUsersApplicationData, "errorlog.txt")
        ErrorLog("SerialRead", "HandleComPort", "the port went away")
        Assert.EndsWith("SerialRead :: HandleComPort :: the port went away :: " & Environment.NewLine, File.ReadAllText(log))
    End Sub

End Class
