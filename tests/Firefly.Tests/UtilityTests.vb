Imports System.IO

Public Class UtilityTests

    <Fact>
    Public Sub LibraryInfoDescribesThePlugIn()
        Dim info As New GH_FireflyLibraryInfo()
        Assert.Equal("Firefly.Core", info.AssemblyName)
        Assert.Equal("1.0069", info.AssemblyVersion)
        Assert.StartsWith("Firefly is a set of comprehensive software tools", info.AssemblyDescription)
        Assert.Equal(New Drawing.Size(24, 24), info.AssemblyIcon.Size)
        Assert.Equal("Sample Author (Sample Studio)", info.AuthorName)
    End Sub

    <Fact>
    Public Sub SmoothingAveragesTheLastNValues()
        ' Input 0 is the value and input 1 the window size 3; a single value averages to itself.
        Dim smooth = Place(New Smoothing(), 2.0, 3)
        Assert.Equal(2.0, Value(smooth, 0))
        For Each v As Double In {4.0, 6.0, 8.0}
            Resolve(smooth, v)
        Next
        ' Worked example: after 2, 4, 6 and 8 the window of three holds 4, 6 and 8, so the mean is
        ' 6 and 2 has dropped out.
        Assert.Equal(6.0, Value(smooth, 0))
        ' Shrinking the window to 1 leaves only the newest value, 10.
        Resolve(smooth, 10.0, 1)
        Assert.Equal(10.0, Value(smooth, 0))
    End Sub

    <Fact>
    Public Sub FaderOneWayRampsHoldsAndCountsLoops()
        ' Inputs are 0, 100, 1000 and 600, and the waits are set against them: near 0 right after
        ' placing, mid-range at about 300 ms, 100 at about 1200 ms, and one loop counted on output
        ' 1 at about 1900 ms.
        Dim fader = Place(New Fader_One_Way(), 0, 100, 1000, 600)
        Assert.InRange(CDbl(Value(fader, 0)), 0.0, 5.0)
        Threading.Thread.Sleep(300)
        Resolve(fader)
        Assert.InRange(CDbl(Value(fader, 0)), 10.0, 90.0)
        Threading.Thread.Sleep(900)
        Resolve(fader)
        Assert.Equal(100.0, CDbl(Value(fader, 0)))
        Threading.Thread.Sleep(700)
        Resolve(fader)
        Assert.Equal(1, Value(fader, 1))
        ' A negative third input leaves output 0 empty.
        Resolve(fader, Nothing, Nothing, -1)
        Assert.Empty(Output(fader, 0))
    End Sub

    <Fact>
    Public Sub FaderTwoWayFadesOutHoldsAndFadesBack()
        ' The test expects 100 after about 200 ms, a value between 10 and 95 after about 1 s, and
        ' no loop counted yet.
        Dim fader = Place(New Fader_Two_Way(), 0, 100, 100, 1200, 600, 0)
        Threading.Thread.Sleep(200)
        Resolve(fader)
        Assert.Equal(100.0, CDbl(Value(fader, 0)))
        Threading.Thread.Sleep(800)
        Resolve(fader)
        Assert.InRange(CDbl(Value(fader, 0)), 10.0, 95.0)
        Assert.Equal(0, Value(fader, 1))
    End Sub

    <Fact>
    Public Sub FaderOneWayObsoleteFadesOnThroughARejectedInterval()
        ' The obsolete fader schedules its own solutions, so the test waits for the solution count
        ' to pass 2 without calling Resolve.
        Dim fader = Place(New Fader_One_Way_OBSOLETE(), 0, 100, 3000, 0, True)
        Dim doc = fader.OnPingDocument()
        Assert.True(PumpUntil(Function() doc.SolutionCount > 2, 2000))
        ' Setting the third input to 0 and back to 3000 checks that the fade carries on through
        ' the rejected value: afterwards the output still lies between 1 and 99.
        Resolve(fader, Nothing, Nothing, 0)
        PumpUntil(Function() False, 300)
        Resolve(fader, Nothing, Nothing, 3000)
        Assert.InRange(CInt(Value(fader, 0)), 1, 99)
        ' Switching the fifth input off stops the repeated solutions before the test ends.
        Resolve(fader, Nothing, Nothing, Nothing, Nothing, False)
    End Sub

    <Fact>
    Public Sub WaveSculptSamplesTheWaveAndShiftsItOnEachTick()
        ' Worked example: length 8 in 4 divisions gives x at 0, 2, 4, 6 and 8, the y samples run
        ' -1, 1, 3, 1, -1, and point 2 is (4, 3, 0).
        Dim wave = Place(New Wave(), False, 4, 1, 8.0, 2.0, 1.0)
        Assert.Equal({0.0, 2.0, 4.0, 6.0, 8.0}, Output(wave, 1).Cast(Of Double)())
        Dim ys = Output(wave, 2).Cast(Of Double)().Select(Function(y) Math.Round(y, 6)).ToArray()
        Assert.Equal({-1.0, 1.0, 3.0, 1.0, -1.0}, ys)
        Assert.Equal(New Rhino.Geometry.Point3d(4, 3, 0), Output(wave, 0)(2))

        ' Turning input 0 on makes the wave solve by itself; the test waits for two more solutions
        ' before turning it off.
        Resolve(wave, True)
        Dim doc = wave.OnPingDocument()
        Dim start = doc.SolutionCount
        Assert.True(PumpUntil(Function() doc.SolutionCount >= start + 2, 3000))
        Resolve(wave, False)
        Dim shifted = Output(wave, 2).Cast(Of Double)().Select(Function(y) Math.Round(y, 6)).ToArray()
        ' After the ticks the samples equal the first list moved one place left, with -1 entering
        ' at the end.
        Assert.Equal({1.0, 3.0, 1.0, -1.0, -1.0}, shifted)
        ' With 2 divisions the samples fall at x 0, 4 and 8 with the unshifted values -1, 3 and
        ' -1.
        Resolve(wave, Nothing, 2)
        Assert.Equal({0.0, 4.0, 8.0}, Output(wave, 1).Cast(Of Double)())
        Assert.Equal({-1.0, 3.0, -1.0}, Output(wave, 2).Cast(Of Double)().Select(Function(y) Math.Round(y, 6)))
    End Sub

    <Fact>
    Public Sub PlaybackReturnsTheFileLineByLine()
        Dim path = IO.Path.GetTempFileName()
        File.WriteAllLines(path, {"a", "b", "c"})
        Try
            Dim seen As New List(Of String)
            ' The third input takes a list, here one interval of 25; with the fourth input False
            ' the output stays on the last line.
            Dim player = Place(New Playback(), path, True, New Object() {25}, False)
            Assert.True(PumpUntil(Function()
                                      Dim line = CStr(Value(player, 0))
                                      If seen.Count = 0 OrElse seen.Last() <> line Then seen.Add(line)
                                      Return seen.Count >= 3
                                  End Function, 3000), String.Join("|", seen) & " " & player.OnPingDocument().SolutionCount & " " & String.Join("|", player.RuntimeMessages.Select(Function(m) m.Text)))
            Assert.Equal({"a", "b", "c"}, seen)
            PumpUntil(Function() False, 400)
            Assert.Equal("c", Value(player, 0))

            ' Pointing at a missing file keeps the last line already output.
            Resolve(player, IO.Path.Combine(IO.Path.GetTempPath(), "missing-firefly.txt"))
            Assert.Equal("c", Value(player, 0))
            Dim empty = Place(New Playback(), IO.Path.Combine(IO.Path.GetTempPath(), "missing-firefly.txt"), True, New Object() {25})
            Dim zero = Place(New Playback(), path, True, New Object() {25, 0})
            ' Neither a missing file nor an interval list containing 0 schedules further
            ' solutions, so the two documents stay at one solution each.
            Assert.False(PumpUntil(Function() empty.OnPingDocument().SolutionCount + zero.OnPingDocument().SolutionCount > 2, 400))
            Assert.Contains(empty.RuntimeMessages, Function(m) m.Level = GH_RuntimeMessageLevel.Error)

            ' With two intervals, 25 and 250, output 0 holds two lines, and both reach "c".
            Dim apart = Place(New Playback(), path, True, New Object() {25, 250}, False)
            Assert.True(PumpUntil(Function() Output(apart, 0).Cast(Of String)().SequenceEqual({"c", "c"}), 3000))
        Finally
            File.Delete(path)
        End Try
    End Sub

End Class
