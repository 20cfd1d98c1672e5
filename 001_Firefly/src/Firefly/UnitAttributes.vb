' Holds a stream's unit as three strings filled from the JSON unit object by member name; the read
' component outputs only label, one per stream, in its unit list.
Namespace Firefly
Public Class UnitAttributes
    Public Property type() As String
        Get
            Return m_type
        End Get
        Set(value As String)
            m_type = value
        End Set
    End Property
    Private m_type As String
    Public Property label() As String
        Get
            Return m_label
        End Get
        Set(value As String)
            m_label = value
        End Set
    End Property
    Private m_label As String
    Public Property symbol() As String
        Get
            Return m_symbol
        End Get
        Set(value As String)
            m_symbol = value
        End Set
    End Property
    Private m_symbol As String
End Class
End Namespace
