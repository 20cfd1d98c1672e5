' Describes one datastream as JavaScriptSerializer builds it from a feed's JSON datastreams array.
' Each property is matched to the JSON member of the same name, and a member absent from the JSON
' leaves its property Nothing. The read component takes current_value, max_value, min_value, id,
' tags and unit.label from each stream, so renaming any of these changes what it can read.
Namespace Firefly
Public Class DataStreamAttributes
    Public Property at() As String
        Get
            Return m_at
        End Get
        Set(value As String)
            m_at = value
        End Set
    End Property
    Private m_at As String
    ''' <summary>
    ''' The read component appends the tags of every stream to one flat output list, so which tag
    ''' belongs to which stream is not kept.
    ''' </summary>
    Public Property tags() As List(Of String)
        Get
            Return m_tags
        End Get
        Set(value As List(Of String))
            m_tags = value
        End Set
    End Property
    Private m_tags As List(Of String)
    Public Property current_value() As String
        Get
            Return m_current_value
        End Get
        Set(value As String)
            m_current_value = value
        End Set
    End Property
    Private m_current_value As String
    Public Property datapoints() As DataPointAttributes
        Get
            Return m_datapoints
        End Get
        Set(value As DataPointAttributes)
            m_datapoints = value
        End Set
    End Property
    Private m_datapoints As DataPointAttributes
    Public Property id() As String
        Get
            Return m_id
        End Get
        Set(value As String)
            m_id = value
        End Set
    End Property
    Private m_id As String
    Public Property max_value() As String
        Get
            Return m_max_value
        End Get
        Set(value As String)
            m_max_value = value
        End Set
    End Property
    Private m_max_value As String
    Public Property min_value() As String
        Get
            Return m_min_value
        End Get
        Set(value As String)
            m_min_value = value
        End Set
    End Property
    Private m_min_value As String
    Public Property unit() As UnitAttributes
        Get
            Return m_unit
        End Get
        Set(value As UnitAttributes)
            m_unit = value
        End Set
    End Property
    Private m_unit As UnitAttributes
End Class
End Namespace
