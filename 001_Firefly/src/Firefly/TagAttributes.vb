' Holds one tag string in a settable property, with no other logic.
Namespace Firefly
Public Class TagAttributes
    Public Property tag() As String
        Get
            Return m_tag
        End Get
        Set(value As String)
            m_tag = value
        End Set
    End Property
    Private m_tag As String
End Class
End Namespace
