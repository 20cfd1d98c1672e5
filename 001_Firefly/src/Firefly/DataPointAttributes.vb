' Holds two strings, at and value, with no logic; JavaScriptSerializer fills them when a stream's
' JSON carries a datapoints object with matching member names.
Namespace Firefly
Public Class DataPointAttributes
    Public Property at() As String
        Get
            Return m_at
        End Get
        Set(value As String)
            m_at = value
        End Set
    End Property
    Private m_at As String
    Public Property value() As String
        Get
            Return m_value
        End Get
        Set(newValue As String)
            m_value = newValue
        End Set
    End Property
    Private m_value As String
End Class
End Namespace
