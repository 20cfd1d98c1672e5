' Holds a feed's location as strings, copied by JavaScriptSerializer from the JSON location object
' by member name. The read component prints lat as Latitude, lon as Longitude and ele as
' Elevation, then disposition, domain and name, each with its own label and in that order;
' exposure is filled by the deserializer but not printed. All seven properties are plain String
' storage with no checks, so an absent member leaves its property Nothing.
Namespace Firefly
Public Class LocationAttributes
    Public Property disposition() As String
        Get
            Return m_disposition
        End Get
        Set(value As String)
            m_disposition = value
        End Set
    End Property
    Private m_disposition As String
    Public Property ele() As String
        Get
            Return m_ele
        End Get
        Set(value As String)
            m_ele = value
        End Set
    End Property
    Private m_ele As String
    Public Property name() As String
        Get
            Return m_name
        End Get
        Set(value As String)
            m_name = value
        End Set
    End Property
    Private m_name As String
    Public Property lat() As String
        Get
            Return m_lat
        End Get
        Set(value As String)
            m_lat = value
        End Set
    End Property
    Private m_lat As String
    Public Property exposure() As String
        Get
            Return m_exposure
        End Get
        Set(value As String)
            m_exposure = value
        End Set
    End Property
    Private m_exposure As String
    Public Property lon() As String
        Get
            Return m_lon
        End Get
        Set(value As String)
            m_lon = value
        End Set
    End Property
    Private m_lon As String
    Public Property domain() As String
        Get
            Return m_domain
        End Get
        Set(value As String)
            m_domain = value
        End Set
    End Property
    Private m_domain As String
End Class
End Namespace
