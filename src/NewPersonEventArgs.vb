''' <summary>
''' Event data that stores a DialogResult from its constructor and returns it, typed as Object,
''' through a read-only property.
''' </summary>
Public Class NewPersonEventArgs
    Inherits System.EventArgs

    Public Sub New(ByVal res As DialogResult)
        m_result = res
    End Sub

    Private m_result As DialogResult
    Public ReadOnly Property Result() As Object
        Get
            Return m_result
        End Get
    End Property
End Class
