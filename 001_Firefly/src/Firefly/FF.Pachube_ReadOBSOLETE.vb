Namespace Firefly
''' <summary>
''' Obsolete feed reader, hidden from the toolbar. The last three characters of the URL decide the
''' parser: "csv" splits on commas and "xml" walks the data elements. Any other ending gives no
''' output.
''' </summary>
Public Class Pachube_Read_OBSOLETE
    Inherits Grasshopper.Kernel.GH_Component
    ' This is the simple CSV splitter function that function returns the values after the 
    ' file has been parsed.
    Private SplitValues() As String

    'Initialize the class
    Public Sub New()
        MyBase.New("Pachube Read OBSOLETE", "Pachube Read OBSOLETE", "Read a file from a Pachube feed", "Firefly", "Networking")
    End Sub

    'This region overrides the typical component layout
#Region "Boilerplate"
    'Provides a Unique ID for the component which is used to replace the placeholder component when the GHX is loaded in Grasshopper
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' This GUID must never change, or saved definitions can no longer find this component
            ' when they load.
            Return New Guid("{4BF49845-13ED-4A08-9A8D-9CACAF62F1D0}")
        End Get
    End Property

    'Places the icon in the toolbar
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Pachube_Read
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            ' A hidden exposure keeps the component off the toolbar, but files that already use it
            ' still load it.
            Return Grasshopper.Kernel.GH_Exposure.hidden
        End Get
    End Property

#End Region

    ' Register all input parameters.
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddTextParameter("Feed URL", "F", "Pachube web address of feed.", Grasshopper.Kernel.GH_ParamAccess.item)
        pManager.AddTextParameter("API Key", "A", "Users API Key", Grasshopper.Kernel.GH_ParamAccess.item)
    End Sub

    ' Register all output parameters.
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddTextParameter("CSV Output", "C", "Returns the CSV output from a given csv pachube feed.", Grasshopper.Kernel.GH_ParamAccess.item)
        pManager.AddTextParameter("Feed Message", "M", "Returns the title and timestamp for the retreival of the pachube feed", Grasshopper.Kernel.GH_ParamAccess.item)
        pManager.AddTextParameter("XML ID", "ID", "Returns the XML ID of each element in a pachube feed", Grasshopper.Kernel.GH_ParamAccess.item)
        pManager.AddTextParameter("XML Tag", "T", "Returns the XML Tag of each element in a pachube feed", Grasshopper.Kernel.GH_ParamAccess.item)
        pManager.AddTextParameter("XML Minimum Value", "Mn", "Returns the minimum value of each element in an XML pachube feed", Grasshopper.Kernel.GH_ParamAccess.item)
        pManager.AddTextParameter("XML Maximum Value", "Mx", "Returns the maximum value of each element in an XML pachube feed", Grasshopper.Kernel.GH_ParamAccess.item)
        pManager.AddTextParameter("XML Current Value", "V", "Returns the current value of each element in an XML pachube feed", Grasshopper.Kernel.GH_ParamAccess.item)
        pManager.AddTextParameter("XML Units", "U", "Returns the units of each element in an XML pachube feed", Grasshopper.Kernel.GH_ParamAccess.item)
    End Sub

    ' This is the method that actually does the work.
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim FeedURL As String = Nothing
        DA.GetData(0, FeedURL)

        Dim APIKey As String = Nothing
        DA.GetData(1, APIKey)

        ' feed.csv returns a time sorted array of the last 5 times that a feed was updated
        ' The code below allows a user to pass the most recent update from Pachube to an output

        ' Date and time both come from the same value, so the message describes a single instant.
        Dim dateTime As DateTime = Date.Now
        Dim time As String = dateTime.ToLongTimeString
        Dim strdate As String = dateTime.ToLongDateString

        ' Automatically send Pachube api key with every request
        Dim CSVpoll As String
        Using myclient As New System.Net.WebClient()
            ' The key travels as a request header. Every request made through this client carries it.
            myclient.Headers.Add("X-PachubeApiKey", APIKey)
            ' The download runs before the extension is checked, so a URL with any other ending is
            ' still fetched.
            CSVpoll = myclient.DownloadString(FeedURL)
        End Using

        ' The comparison is case-sensitive and uses only the last three characters, so "feed.CSV"
        ' matches neither branch.
        If (Right(FeedURL, 3) <> "csv") And (Right(FeedURL, 3) <> "xml") Then Exit Sub

        If Right(FeedURL, 3) = "csv" Then

            ' The split is a plain comma split with no quote handling: 1,"a,b" yields three
            ' pieces.
            SplitValues = CSVpoll.Split(","c)
            DA.SetDataList(0, SplitValues)

            DA.SetData(1, "Connected on " & strdate & " at " & time)
        ElseIf (Right(FeedURL, 3) = "xml") Then

            ''' parse the XML document
            Dim doc As New System.Xml.XmlDocument()
            ' With no resolver, external DTDs and entities referenced by the feed are not fetched.
            doc.XmlResolver = Nothing
            Try
                doc.Load(New System.IO.StringReader(CSVpoll))
            Catch exp As System.Xml.XmlException
                ' A feed that is not XML gives its parse error and no outputs.
                Me.AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Error, exp.Message)
                Exit Sub
            End Try

            ' This line accesses the child nodes of a 'data' tag. There is an assumpstion here that the source code is correctly formatted.
            Dim xmlnodes As System.Xml.XmlNodeList = doc.GetElementsByTagName("data")

            ' Initialize all the lists ! 
            Dim IDList, TagList, Value_MinList, Value_MaxList, CurrentList, UnitsList As New List(Of String)

            '''''''''''''''''''''''''''''''
            ' Start stepping through the XML nodes

            For Each Node As System.Xml.XmlNode In xmlnodes
                ' Each data element must carry an id attribute.
                Dim CurrentTag As String = Node.Attributes.GetNamedItem("id").Value
                IDList.Add(CurrentTag)
                Dim childnodes As System.Xml.XmlNodeList = Node.ChildNodes

                ' Each list grows only when its tag is present. If a stream lacks, say, min_value,
                ' the lists differ in length and index i no longer refers to the same stream
                ' across outputs.
                For Each childnode As System.Xml.XmlNode In childnodes
                    Select Case childnode.Name
                        Case "tag"
                            TagList.Add(childnode.InnerText)
                        Case "current_value"
                            CurrentList.Add(childnode.InnerText)
                        Case "max_value"
                            Value_MaxList.Add(childnode.InnerText)
                        Case "min_value"
                            Value_MinList.Add(childnode.InnerText)
                        Case "unit"
                            UnitsList.Add(childnode.InnerText)
                    End Select
                Next
            Next

            DA.SetDataList(2, IDList)
            DA.SetDataList(3, TagList)
            DA.SetDataList(4, Value_MinList)
            DA.SetDataList(5, Value_MaxList)
            DA.SetDataList(6, CurrentList)
            DA.SetDataList(7, UnitsList)

            '''''''''''''''''''''
            ' Check how much data is stored in the XML file
            If FeedURL.Contains("datastreams") Then

                DA.SetData(1, "Connected on " & strdate & " at " & time)

            Else

                '''''''
                ' this part of the code retrieves the title of the pachube feed
                Dim nodeList As System.Xml.XmlNodeList = doc.GetElementsByTagName("title")
                Dim pachubename As String = nodeList.Item(0).InnerText
                DA.SetData(1, "Connected to the " & pachubename & " feed on " & strdate & " at " & time)

            End If

        End If


    End Sub

End Class
End Namespace
