' Top-level shape of a feed's JSON, filled by JavaScriptSerializer.Deserialize in the read
' component. JSON member names are matched to these property names, so renaming a property stops
' that member from being read. Nested objects go to LocationAttributes and to a list of
' DataStreamAttributes. Of these properties the component reads title, description, location and
' datastreams; title and description become the two lines of its message output.
Namespace Firefly
Public Class JSON_objects
    Public Property title() As String
        Get
            Return m_title
        End Get
        Set(value As String)
            m_title = value
        End Set
    End Property
    Private m_title As String
    Public Property description() As String
        Get
            Return m_description
        End Get
        Set(value As String)
            m_description = value
        End Set
    End Property
    Private m_description As String
    Public Property feed() As String
        Get
            Return m_feed
        End Get
        Set(value As String)
            m_feed = value
        End Set
    End Property
    Private m_feed As String
    Public Property status() As String
        Get
            Return m_status
        End Get
        Set(value As String)
            m_status = value
        End Set
    End Property
    Private m_status As String
    Public Property website() As String
        Get
            Return m_website
        End Get
        Set(value As String)
            m_website = value
        End Set
    End Property
    Private m_website As String
    Public Property updated() As String
        Get
            Return m_updated
        End Get
        Set(value As String)
            m_updated = value
        End Set
    End Property
    Private m_updated As String
    Public Property version() As String
        Get
            Return m_version
        End Get
        Set(value As String)
            m_version = value
        End Set
    End Property
    Private m_version As String
    Public Property creator() As String
        Get
            Return m_creator
        End Get
        Set(value As String)
            m_creator = value
        End Set
    End Property
    Private m_creator As String
    ''' <summary>
    ''' The component turns lat, lon, ele, disposition, domain and name of this object into six
    ''' labelled strings for its location output.
    ''' </summary>
    Public Property location() As LocationAttributes
        Get
            Return m_location
        End Get
        Set(value As LocationAttributes)
            m_location = value
        End Set
    End Property
    Private m_location As LocationAttributes
    ''' <summary>
    ''' Each element yields one entry in the ID, value, minimum, maximum and unit outputs, in the
    ''' order the JSON lists the streams.
    ''' </summary>
    Public Property datastreams() As List(Of DataStreamAttributes)
        Get
            Return m_datastreams
        End Get
        Set(value As List(Of DataStreamAttributes))
            m_datastreams = value
        End Set
    End Property
    Private m_datastreams As List(Of DataStreamAttributes)
End Class
End Namespace
