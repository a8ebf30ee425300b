' Stand-in for the host's common services (ISH): error messages, settings and user folders.
Imports System.Configuration

Namespace ISH

    Public Class LogHandler

        Public Shared Sub ShowError(ByVal source As Type, ByVal message As String, ByVal ex As Exception)
            MessageBox.Show(message, source.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

    End Class

    ''' <summary>
    ''' The host's settings: the appSettings value of the key, else the default.
    ''' </summary>
    Public Class PropertyService

        Public Shared Function [Get](Of T)(ByVal key As String, ByVal defaultValue As T) As T
            Dim value As String = ConfigurationManager.AppSettings(key)
            If value Is Nothing Then Return defaultValue
            Return CType(Convert.ChangeType(value, GetType(T)), T)
        End Function

    End Class

End Namespace

Namespace ISH.Utilites

    Public Class Info

        Public Shared ReadOnly Property MyDocuments As String
            Get
                Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End Get
        End Property

    End Class

End Namespace
