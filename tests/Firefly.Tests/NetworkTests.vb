Imports System.Net
Imports System.Net.Sockets
Imports Rhino.Geometry

Public Class NetworkTests

    ''' <summary>
    ''' Runs the reacTIVision emulator with one argument per marker, written as id:x:y:angle, and
    ''' kills it after 100 ms; the tests rely on its messages being sent within that time.
    ''' </summary>
    Private Shared Sub Send(ParamArray markers() As String)
        Using New StandIn(Repo("stubs/reactivision/reactivision"), String.Join(" ", markers))
            Threading.Thread.Sleep(100)
        End Using
    End Sub

    <Fact>
    Public Sub ReactivisionGivesPlanesAndIdsAndForgetsMarkersThatLeaveAtTheEdge()
        ' A canvas with a created window handle is made the active one before the component is
        ' placed; the handle check fails the test early if the control could not be created.
        Dim canvas As New Grasshopper.GUI.Canvas.GH_Canvas()
        canvas.CreateControl()
        Assert.NotEqual(IntPtr.Zero, canvas.Handle)
        Grasshopper.Instances.ActiveCanvas = canvas
        ' Input 0 is left unset; the others are True, scale 10.0, True and True.
        Dim tuio = Place(New Reactivision(), Nothing, True, 10.0, True, True)
        Try
            ' Worked example: marker 5 at x 0.5, y 0.25 gets origin (5, 7.5), x scaled by 10 and y
            ' flipped to (1 - 0.25) * 10; marker 7 at (0.95, 0.5) gets (9.5, 5), and its angle of
            ' about π/2 turns its X axis parallel to world Y.
            Send("5:0.5:0.25:0", "7:0.95:0.5:1.5707963")
            Assert.True(PumpUntil(Function() Output(tuio, 1).Count = 2, 3000))
            Assert.Equal({5, 7}, Output(tuio, 1).Cast(Of Integer)())
            Dim planes = Output(tuio, 0).Cast(Of Plane)().ToList()
            Assert.Equal(New Point3d(5, 7.5, 0), planes(0).Origin)
            Assert.True(planes(1).Origin.DistanceTo(New Point3d(9.5, 5, 0)) < 0.000001)
            Assert.True(planes(1).XAxis.IsParallelTo(Vector3d.YAxis) = 1)
            Assert.Equal("Tracking 2 items", Output(tuio, 2)(1))
            ' Two tracked markers give twelve lines in total across the active custom displays.
            Assert.Equal(12, Rhino.Display.CustomDisplay.Active.Sum(Function(d) d.Lines.Count))

            Send("5:0.5:0.25:0")
            Assert.True(PumpUntil(Function() Output(tuio, 1).Count = 1, 3000))
            ' Marker 7, near the right edge, has already dropped out; after an empty frame the
            ' status reads 0 items, yet the ID output still holds marker 5, so only markers
            ' leaving near the edge are forgotten.
            Send("none")
            Assert.True(PumpUntil(Function() CStr(Output(tuio, 2)(1)) = "Tracking 0 items", 3000))
            Assert.Equal({5}, Output(tuio, 1).Cast(Of Integer)())

            ' A second component connected while the first still is must also receive markers.
            Dim second = Place(New Reactivision(), Nothing, True, 10.0, True, True)
            Send("9:0.5:0.5:0")
            Assert.True(PumpUntil(Function() Output(second, 1).Cast(Of Integer)().Contains(9), 3000))
            Resolve(second, Nothing, False)
        Finally
            ' Turning the first client off in Finally releases it even when an assertion fails;
            ' its status then reads disconnected.
            Resolve(tuio, Nothing, False)
        End Try
        Assert.Equal("Reactivision client currently disconnected", Output(tuio, 2)(0))
    End Sub

    <Fact>
    Public Sub PachubeReadsXmlJsonAndCsvFeeds()
        ' Binding port 0 lets the system pick a free loopback port, which is released and handed
        ' to the server emulator.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim dll = IO.Directory.GetFiles(Repo("stubs/Servers/bin"), "Servers.dll", IO.SearchOption.AllDirectories).First()
        Using New StandIn("dotnet", $"""{dll}"" --urls http://127.0.0.1:{port}")
            Dim feeds = $"http://127.0.0.1:{port}/pachube/v2/feeds/504"
            ' The server may take time to start, so the CSV feed is polled for up to 20 s and a
            ' WebException counts as not ready yet.
            Assert.True(PumpUntil(Function()
                                      Try
                                          Using client As New WebClient()
                                              client.Headers.Add("X-PachubeApiKey", "standin-key")
                                              Return client.DownloadString(feeds & ".csv").Length > 0
                                          End Using
                                      Catch ex As WebException
                                          Return False
                                      End Try
                                  End Function, 20000))

            ' The XML feed puts the feed title in the status, datastream IDs on output 1 and
            ' current values on output 5.
            Dim xml = Place(New PachubeRead_Component(), feeds & ".xml", "standin-key")
            Assert.StartsWith("Connected to the Studio Weather feed on", CStr(Value(xml, 0)))
            Assert.Equal({"temp", "hum"}, Output(xml, 1).Cast(Of String)())
            Assert.Equal({"21.5", "40"}, Output(xml, 5).Cast(Of String)())

            Dim json = Place(New PachubeRead_Component(), feeds & ".json", "standin-key")
            ' The JSON component is read after a second solution, when its outputs carry the eight
            ' nicknames asserted next.
            Resolve(json)
            Assert.Equal({"Msg", "Loc", "ID", "T", "Mn", "Mx", "V", "U"}, json.Params.Output.Select(Function(p) p.NickName))
            Assert.Equal("Latitude: 51.5", Output(json, 1)(0))
            Assert.Equal({"Celsius", "Percent"}, Output(json, 7).Cast(Of String)())

            Dim csv = Place(New PachubeRead_Component(), feeds & ".csv", "standin-key")
            Resolve(csv)
            ' CSV output is one flat list alternating a "Feed:" label and its value.
            Assert.Equal({"Feed:temp", "21.5", "Feed:hum", "40"}, Output(csv, 0).Cast(Of String)())
            Resolve(csv, feeds & "/datastreams/temp/archive.csv")
            ' An archive CSV begins with its date written as "date at time", followed by that
            ' sample's value.
            Assert.Equal({"2012-01-05 at 10:00:00", "19.0"}, Output(csv, 0).Take(2).Cast(Of String)())
            Resolve(csv, feeds & ".txt")
            ' An unsupported extension gives a runtime message rather than an exception.
            Assert.Contains(csv.RuntimeMessages, Function(m) m.Text = "File type is not supported")

            Dim old = Place(New Pachube_Read_OBSOLETE(), feeds & ".xml", "standin-key")
            ' For the same XML feed the obsolete reader lists "temperature" and "humidity" on
            ' output 3.
            Assert.Equal({"temperature", "humidity"}, Output(old, 3).Cast(Of String)())
            Resolve(old, feeds & "/datastreams/temp/history.csv")
            Assert.Equal({"20.1", "20.8", "21.0", "21.5"}, Output(old, 0).Cast(Of String)())

            Dim refused = Place(New PachubeRead_Component(), feeds & ".xml", "wrong-key")
            ' A wrong key gets the request refused, and the 401 status shows up in an error-level
            ' runtime message.
            Assert.Contains(refused.RuntimeMessages, Function(m) m.Level = GH_RuntimeMessageLevel.Error AndAlso m.Text.Contains("401"))
        End Using
    End Sub

End Class
