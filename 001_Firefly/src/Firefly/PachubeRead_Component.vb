' Downloads a feed from the URL input, sending the API key in an X-PachubeApiKey header, and
' parses it as CSV, XML or JSON according to how the URL ends. Each format has its own outputs,
' switched on by index in a flag array parallel to name and description arrays. SolveInstance
' changes the flags and modes when the ending changes, but outputs are not rebuilt during a
' solution, so it raises m_OnFeedChanged and the SolutionStart handler then expires the component
' and rebuilds them. JSON is deserialized into the JSON_objects classes; Write and Read persist
' flags and modes.
Imports System.Xml
Imports System.Web.Script.Serialization
Imports Grasshopper
Imports Grasshopper.GUI
Imports Rhino
Imports System.Net
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports System.IO
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Firefly
Public Class PachubeRead_Component
    Inherits Grasshopper.Kernel.GH_Component


    ''' <summary>
    ''' Registers under the Firefly tab, Networking panel.
    ''' </summary>
    Public Sub New()
        MyBase.New("Pachube/Cosm Read", "Cosm Read", "Read a file from a Pachube/Cosm feed", "Firefly", "Networking")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)


        ' Input 0 is the feed URL, whose ending picks the parse mode; input 1 is the key sent as a
        ' request header. Both are single items.
        pManager.AddTextParameter("Feed URL", "F", "Pachube web address of feed.", GH_ParamAccess.item)
        pManager.AddTextParameter("API Key", "A", "Users API Key", GH_ParamAccess.item)

    End Sub
    ''' <summary>
    ''' Outputs are not declared here but built from the state flags, so at construction the default
    ''' flags give the seven XML outputs.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        SynchParametersAndStates()

    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("75ee5ce2-5fae-4c1d-bf81-343107ad3397")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Cosm_Read
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property
    ''' <summary>
    ''' Parallel arrays indexed by output slot: 0 is the CSV output, 1 to 7 the XML outputs and 8 to
    ''' 15 the JSON outputs. Only slots whose flag is True produce an output, in index order.
    ''' </summary>
    Private m_stateNames As String()
    Private m_stateFlags As Boolean()
    Private m_stateDesc As String()
    ''' <summary>
    ''' Parse mode; each type-switching branch in SolveInstance sets exactly one of these. The
    ''' defaults match the default flags, which select the XML outputs.
    ''' </summary>
    Public m_XML As Boolean = True
    Public m_CSV As Boolean = False
    Public m_JSON As Boolean = False
    Dim SplitValues As String()
    Dim Lines As String()
    ''' <summary>
    ''' Returns the live array, so SolveInstance and Read change the flags by writing through it.
    ''' </summary>
    Public ReadOnly Property States() As Boolean()
        Get
            Return m_stateFlags
        End Get
    End Property
    Public ReadOnly Property StateNames() As String()
        Get
            Return m_stateNames
        End Get
    End Property
    Public ReadOnly Property StateDesc() As String()
        Get
            Return m_stateDesc
        End Get
    End Property

    Public Property XML() As Boolean
        Get
            Return m_XML
        End Get
        Set(value As Boolean)
            m_XML = value
        End Set
    End Property

    Public Property CSV() As Boolean
        Get
            Return m_CSV
        End Get
        Set(value As Boolean)
            m_CSV = value
        End Set
    End Property

    Public Property JSON() As Boolean
        Get
            Return m_JSON
        End Get
        Set(value As Boolean)
            m_JSON = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the output list from the flags, returning False with no change while the document
    ''' is mid-solution. An existing output is reused when its nickname matches a flagged name,
    ''' ignoring case, so its wires survive; otherwise a string output is created. Matched outputs
    ''' leave the pool, so repeated names such as Msg or ID each take a different parameter: XML to
    ''' JSON keeps Msg, ID, T, Mn, Mx, V and U and adds only Loc, while XML to CSV isolates all
    ''' seven and creates CSV.
    ''' </summary>
    Public Function SynchParametersAndStates() As Boolean


        ' Each array is created only when missing, so flags changed by SolveInstance or Read are
        ' kept across calls.
        If (m_stateNames Is Nothing) Then
            m_stateNames = New String() {"CSV", "Msg", "ID", "T", "Mn", "Mx", "V", "U", "Msg", "Loc", "ID", "T", "Mn", "Mx", "V", "U"}
        End If


        If (m_stateFlags Is Nothing) Then
            m_stateFlags = New Boolean() {False, True, True, True, True, True, True, True, False, False, False, False, False, False, False, False, False}

        End If


        If (m_stateDesc Is Nothing) Then
            m_stateDesc = New [String]() {"The comma separated values.", "The title message from the last connection.", "The feed ID's.", "The feed tags.", "The minimum values in the feed.", "The maximum values in the feed.", "The current values of the feed.", "The unit type for each feed.", "The title message from the last connection.", "The location of the feed.", "The feed ID's.", "The feed tags.", "The minimum values in the feed.", "The maximum values in the feed.", "The current values of the feed.", "The unit type for each feed."}

        End If


        ' Parameters are not changed while a solution runs; OnFeedChanged calls this again at the
        ' next solution start.
        Dim document As GH_Document = Me.OnPingDocument()
        If document IsNot Nothing AndAlso document.SolutionState = GH_ProcessStep.Process Then
            Return False
        End If


        ' Snapshot of the current outputs to match against, plus a sync object taken before
        ' clearing so Sync can reconcile the new layout afterwards.
        Dim list As New List(Of IGH_Param)(Me.Params.Output)
        Dim obj As GH_ComponentParamServer.IGH_SyncObject = Me.Params.EmitSyncObject()

        Me.Params.Output.Clear()


        For i As Integer = 0 To Me.States.Length - 1
            If (Me.States(i)) Then
                Dim param As IGH_Param = Nothing
                For Each item As IGH_Param In list
                    If (item.NickName.Equals(Me.StateNames(i), StringComparison.OrdinalIgnoreCase)) Then
                        list.Remove(item)
                        param = item
                        Exit For
                    End If
                Next

                If param Is Nothing Then
                    param = New Param_String()

                    param.Name = [String].Format("Metric {0}", Me.StateNames(i))
                    param.NickName = Me.StateNames(i)
                    param.Description = Me.StateDesc(i)
                    param.MutableNickName = False


                End If

                Me.Params.Output.Add(param)
            End If
        Next
        ' Outputs still in the pool belong to no flagged slot and are disconnected.
        For Each obsolete_param As IGH_Param In list
            obsolete_param.IsolateObject()
        Next
        list.Clear()

        If document IsNot Nothing Then
            Me.Params.Sync(obj)
            Me.Params.RepairParamAssociations()
            Me.Params.OnParametersChanged()
        End If


        Return True
    End Function


    ''' <summary>
    ''' These three overrides keep the SolutionStart handler attached to whichever document holds
    ''' the component, which is how a feed-type change reaches SynchParametersAndStates.
    ''' </summary>
    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)

        If document IsNot Nothing Then

            AddHandler document.SolutionStart, New GH_Document.SolutionStartEventHandler(AddressOf Me.OnFeedChanged)
        End If
    End Sub
    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
        If (document IsNot Nothing) Then

            ' A new delegate to the same method on the same instance compares equal, so this
            ' detaches the handler added earlier.
            RemoveHandler document.SolutionStart, New GH_Document.SolutionStartEventHandler(AddressOf Me.OnFeedChanged)
        End If
    End Sub
    Public Overrides Sub MovedBetweenDocuments(ByVal oldDocument As GH_Document, ByVal newDocument As GH_Document)

        If oldDocument IsNot Nothing Then

            RemoveHandler oldDocument.SolutionStart, New GH_Document.SolutionStartEventHandler(AddressOf Me.OnFeedChanged)

        End If
        If newDocument IsNot Nothing Then

            AddHandler newDocument.SolutionStart, New GH_Document.SolutionStartEventHandler(AddressOf Me.OnFeedChanged)

        End If
    End Sub

    ''' <summary>
    ''' Set when SolveInstance switches feed type and cleared only for an unsupported URL; while it
    ''' is set, every solution start expires and resyncs the component.
    ''' </summary>
    Private m_OnFeedChanged As Boolean = False

    ''' <summary>
    ''' ExpireSolution(False) marks the component expired without requesting another solution, so
    ''' the solution that is starting recomputes it with the rebuilt outputs.
    ''' </summary>
    Private Sub OnFeedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me.m_OnFeedChanged Then
            Me.ExpireSolution(False)
            Me.SynchParametersAndStates()
        End If
    End Sub

    ''' <summary>
    ''' Ending of the last accepted URL, xml, csv or json; it is Nothing until one is seen and Write
    ''' does not save it, so the first solve after loading reapplies that type's flags.
    ''' </summary>
    Dim currentfeedtype As String


    ''' <summary>
    ''' Reads the URL and key, updates mode and flags from the URL ending, downloads the feed, then
    ''' fills outputs for the current mode. Output indexes follow the flag layout, which reaches the
    ''' actual outputs only at the next solution start.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

        Dim document As Grasshopper.Kernel.GH_Document = Me.OnPingDocument()

        If document Is Nothing Then
            Exit Sub
        End If


        Dim feed As String = Nothing
        DA.GetData(Of String)(0, feed)

        Dim API_Key As String = Nothing
        DA.GetData(Of String)(1, API_Key)


        '------------------------
        '-- Checks for feed update
        '------------------------
        If Right(feed, 3) = "xml" And (Not Right(feed, 3) = currentfeedtype) Then
            ' Endings are compared case-sensitively, and a branch runs only when the ending
            ' differs from currentfeedtype: a first .xml URL clears every flag, sets slots 1 to 7
            ' and XML mode, while a repeat of the same ending skips every branch and keeps the
            ' current outputs.
            For current_index As Integer = 0 To Me.States.Length - 1
                Me.States(current_index) = False
            Next
            For i As Integer = 1 To 7
                Me.States(i) = True
            Next
            Me.CSV = False
            Me.XML = True
            Me.JSON = False
            currentfeedtype = Right(feed, 3)
            m_OnFeedChanged = True
        ElseIf Right(feed, 3) = "csv" And (Not Right(feed, 3) = currentfeedtype) Then
            For current_index As Integer = 0 To Me.States.Length - 1
                Me.States(current_index) = False
            Next
            Me.States(0) = True
            Me.CSV = True
            Me.XML = False
            Me.JSON = False
            currentfeedtype = Right(feed, 3)
            m_OnFeedChanged = True
        ElseIf Right(feed, 4) = "json" And (Not Right(feed, 4) = currentfeedtype) Then
            For current_index As Integer = 0 To Me.States.Length - 1
                Me.States(current_index) = False
            Next
            For i As Integer = 8 To 15
                Me.States(i) = True
            Next
            Me.CSV = False
            Me.XML = False
            Me.JSON = True
            currentfeedtype = Right(feed, 4)
            m_OnFeedChanged = True
        ElseIf Not (Right(feed, 3) = "xml" Or Right(feed, 3) = "csv" Or Right(feed, 4) = "json") Then
            ' Reached only for an unsupported ending; a supported ending equal to currentfeedtype
            ' passes all four tests and parses with the current mode.
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "File type is not supported")
            m_OnFeedChanged = False
            Exit Sub
        End If

        '------------------
        '-- Date and Time
        '-----------------
        Dim datenow As DateTime = DateTime.Now
        Dim nowtime = datenow.ToLongTimeString
        Dim nowdate = datenow.ToLongDateString


        '---------------------
        '-- Request feed for data
        '---------------------
        Dim toParse As String
        ' The feed is fetched on every solve and synchronously, so the solution waits for the
        ' response.
        Using client As New WebClient
            client.Headers.Add("X-PachubeApiKey", API_Key)
            toParse = client.DownloadString(feed)
        End Using



        '##########
        '## CSV - COMMA SEPARATED VALUES
        '##########

        If CSV Then
            ' Each mode block first checks that the URL ending agrees with it, warning and
            ' returning otherwise.
            If Not Right(feed, 3) = "csv" Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "URL extension does not match the specified feed type (ie. CSV)")
                Exit Sub
            End If
            If Right(feed, 3) = "csv" Then
                If feed.Contains("history") Then
                    SplitValues = toParse.Split(","c)
                    DA.SetDataList(0, SplitValues)
                ElseIf feed.Contains("archive") Then
                    Dim CSV_count As Integer = 0
                    Dim entries As New List(Of String)
                    Dim line_split As New List(Of String)
                    ' Splitting on line feeds alone leaves any carriage return on the last field
                    ' of each line, and the fields of all lines are merged into one flat list.
                    Lines = toParse.Split(vbLf)
                    For Each line As String In Lines
                        Dim entry() = line.Split(","c)
                        entries.AddRange(entry)
                    Next

                    For Each c As String In entries
                        If CSV_count Mod 2 = 0 Then
                            c = c.Replace("T", " at ")
                            c = c.Replace("Z", "")
                            line_split.Add(c)
                        ElseIf CSV_count Mod 2 <> 0 Then
                            line_split.Add(c)
                        End If
                    Next
                    DA.SetDataList(0, line_split)
                Else
                    Dim entries As New List(Of String)
                    Dim streams As New DataTree(Of String)
                    Dim ordinal_index As Integer = 0
                    Dim path As New GH_Path(ordinal_index)

                    Lines = toParse.Split(vbLf)
                    For Each l As String In Lines
                        Dim entry() = l.Split(","c)
                        entries.AddRange(entry)
                    Next

                    ' Fields are taken three per line. At 0 the branch gets "Feed:" plus the first
                    ' field, at 1 it gets the third field, and at 2 the next branch opens. Lines
                    ' "temp,t1,21.5" and "hum,t2,40" give {0} Feed:temp, 21.5 and {1} Feed:hum,
                    ' 40. A line with other than three fields shifts every later group. A trailing
                    ' newline leaves a last branch holding only "Feed:", and a last group of two
                    ' fields gives only its "Feed:" item.
                    Dim ID_Switch As Integer = 0

                    For i As Integer = 0 To entries.Count - 1
                        If ID_Switch = 0 Then
                            streams.Add("Feed:" & entries.Item(i), path)
                        ElseIf ID_Switch = 1 AndAlso i + 1 < entries.Count Then
                            streams.Add(entries.Item(i + 1), path)
                        ElseIf ID_Switch >= 2 Then
                            ID_Switch = -1
                            ordinal_index = ordinal_index + 1
                            path = New GH_Path(ordinal_index)
                        End If

                        ID_Switch = ID_Switch + 1
                    Next
                    ' Unlike the other CSV cases, this sets output 0 as a tree, one branch per
                    ' group.
                    DA.SetDataTree(0, streams)
                End If

            End If
        End If


        '##########
        '## XML - EXTENDED MARKUP LANGUAGE
        '##########


        If XML Then
            If Not Right(feed, 3) = "xml" Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "URL extension does not match the specified feed type (ie. XML)")
                Exit Sub
            End If
            If Right(feed, 3) = "xml" Then

                ''-------------------------------------
                '' QUERY FOR LATEST VALUES FROM XML FEED
                ''-------------------------------------
                Dim xmlDoc As New XmlDocument()
                ' With no resolver, external DTDs or entities the response references are not
                ' fetched while loading.
                xmlDoc.XmlResolver = Nothing
                Try
                    xmlDoc.Load(New StringReader(toParse))
                Catch e As XmlException
                    ' A feed that is not XML gives its parse error and no outputs.
                    Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, e.Message)
                    Exit Sub
                End Try

                Dim xmlDataNodeList As XmlNodeList = xmlDoc.GetElementsByTagName("data")

                Dim ID As New List(Of String)
                Dim Tag As New List(Of String)
                Dim Min As New List(Of String)
                Dim Max As New List(Of String)
                Dim Value As New List(Of String)
                Dim Unit As New List(Of String)

                ' Each data element adds its id attribute to ID, but a child list grows only when
                ' a child of that exact name exists, so the lists line up with ID only when every
                ' element has each child once; all tag children go into one flat Tag list.
                For Each dataNode As XmlNode In xmlDataNodeList
                    Dim id_value = dataNode.Attributes.GetNamedItem("id").Value

                    ID.Add(id_value)
                    Dim xmlList As XmlNodeList = dataNode.ChildNodes
                    For Each xmlelem As XmlNode In xmlList
                        ' Datastream Tags
                        Select Case xmlelem.Name
                            Case "tag"
                                Tag.Add(xmlelem.InnerText)
                            Case "current_value"
                                Value.Add(xmlelem.InnerText)
                            Case "max_value"
                                Max.Add(xmlelem.InnerText)
                            Case "min_value"
                                Min.Add(xmlelem.InnerText)
                            Case "unit"
                                Unit.Add(xmlelem.InnerText)
                        End Select

                    Next

                Next


                ''------------------------
                '' SET DATALIST TO OUTPUTS
                ''------------------------
                DA.SetDataList(1, ID)
                ' Output slots 0 to 6 here match flag slots 1 to 7: Msg, ID, T, Mn, Mx, V, U.
                DA.SetDataList(2, Tag)
                DA.SetDataList(3, Min)
                DA.SetDataList(4, Max)
                DA.SetDataList(5, Value)
                DA.SetDataList(6, Unit)

                ''----------------------------------
                '' SET TITLE MESSAGE BASED ON FEED TYPE
                ''-----------------------------------
                If feed.Contains("datastreams") Then
                    ' Datastream URLs give only the connection time; other feeds name the first
                    ' title element in the message.
                    DA.SetData(0, "Connected on " & nowdate & " at " & nowtime)
                Else
                    Dim Feed_Title_collection As XmlNodeList = xmlDoc.GetElementsByTagName("title")
                    Dim Feed_Title_single As String = Feed_Title_collection.Item(0).InnerText

                    DA.SetData(0, "Connected to the " & Feed_Title_single & " feed on " & nowdate & " at " & nowtime & ".")
                End If

            End If
        End If

        '##########
        '## JSON - JAVASCRIPT OBJECT NOTATION
        '##########
        If JSON Then
            If Not (Right(feed, 4) = "json") Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "URL extension does not match the specified feed type (ie. JSON)")
                Exit Sub
            End If
            If Right(feed, 4) = "json" Then
                ' Members are mapped to JSON_objects properties by name; the loop below calls
                ' ToString on current_value, max_value, min_value and unit.label of every stream,
                ' so each stream's JSON needs them.
                Dim serializer As New JavaScriptSerializer()
                Dim json_data As JSON_objects = serializer.Deserialize(Of JSON_objects)(toParse)


                Dim tempValue As New List(Of String)()
                Dim tempMin As New List(Of String)()
                Dim tempMax As New List(Of String)()
                Dim tempUnit As New List(Of String)()
                Dim tempID As New List(Of String)()
                Dim tempTags As New List(Of String)()
                Dim tempLoc As New List(Of String)()
                Dim tempTitle As New List(Of String)()

                ' Each stream adds one ID, value, minimum, maximum and unit in JSON order, while
                ' the tags of all streams are flattened into one list.
                For Each dataStream As DataStreamAttributes In json_data.datastreams
                    tempValue.Add(dataStream.current_value.ToString())
                    tempMax.Add(dataStream.max_value.ToString())
                    tempMin.Add(dataStream.min_value.ToString())
                    tempUnit.Add(dataStream.unit.label.ToString())
                    tempID.Add(dataStream.id)
                    For Each tag As String In dataStream.tags
                        tempTags.Add(tag.ToString())
                    Next
                Next

                tempTitle.Add("Connected to the " & json_data.title.ToString() & " feed on " & nowdate & " at " & nowtime & ".")
                tempTitle.Add("Description: " & json_data.description.ToString())

                tempLoc.Add("Latitude: " & json_data.location.lat.ToString())
                tempLoc.Add("Longitude: " & json_data.location.lon.ToString())
                tempLoc.Add("Elevation: " & json_data.location.ele.ToString())
                tempLoc.Add("Disposition: " & json_data.location.disposition.ToString())
                tempLoc.Add("Domain: " & json_data.location.domain.ToString())
                tempLoc.Add("Name: " & json_data.location.name.ToString())

                ' Slots 0 to 7 match flag slots 8 to 15: Msg, Loc, ID, T, Mn, Mx, V, U.
                DA.SetDataList(0, tempTitle)
                DA.SetDataList(1, tempLoc)
                DA.SetDataList(2, tempID)
                DA.SetDataList(3, tempTags)
                DA.SetDataList(4, tempMin)
                DA.SetDataList(5, tempMax)
                DA.SetDataList(6, tempValue)
                DA.SetDataList(7, tempUnit)

            End If
        End If
    End Sub


    ''' <summary>
    ''' Saves each flag by index under State, then parameter data, then the three mode booleans;
    ''' Read takes them back in the same order.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        For i As Integer = 0 To Me.States.Length - 1
            writer.SetBoolean("State", i, Me.States(i))
        Next


        Me.Params.WriteAllParameterData(writer)

        writer.SetBoolean("bxml", Me.m_XML)
        writer.SetBoolean("bcsv", Me.m_CSV)
        writer.SetBoolean("bjson", Me.m_JSON)

        Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' The loop length comes from the flags this instance already built, and a missing State
        ' entry reads as False; the mode booleans below use GetBoolean with no such fallback.
        For i As Integer = 0 To Me.States.Length - 1
            Dim state As Boolean = False
            reader.TryGetBoolean("State", i, state)

            Me.States(i) = state
        Next


        Me.Params.ReadAllParameterData(reader)
        Me.m_XML = reader.GetBoolean("bxml")
        Me.m_CSV = reader.GetBoolean("bcsv")
        Me.m_JSON = reader.GetBoolean("bjson")
        Return MyBase.Read(reader)
    End Function


End Class
End Namespace
