' Stand-in for the host's document server library (DocServerLib). The document server itself is not
' rebuilt: a job is an XML file written to its job folder, and a job the server has verified
' shows up in its verify folder.
Imports System.Xml.Serialization

Namespace DocServerLib

    Public Class DocServer

        Public Shared Property SettingDocServerPath As String = ISH.PropertyService.Get("RKVView.Documents.DocServerPath", Path.Combine(Path.GetTempPath(), "DocServer"))

        Public Shared Property SettingDocServerVerifyPath As String = ISH.PropertyService.Get("RKVView.Documents.DocServerVerifyPath", Path.Combine(Path.GetTempPath(), "DocServer", "Verify"))

    End Class

    Public Class DocJob

        Public Sub New()
        End Sub

        Public Sub New(ByVal jobType As String, ByVal source As String, ByVal target As String, ByVal workingFileName As String, ByVal overwrite As Boolean, ByVal info As String)
            Me.JobType = jobType
            Me.Source = source
            Me.Target = target
            JobWorkingFileName = workingFileName
            Me.Overwrite = overwrite
            Me.Info = info
        End Sub

        Public Property JobType As String
        Public Property Source As String
        Public Property Target As String
        Public Property Overwrite As Boolean
        Public Property Info As String

        Public Property JobFileName As String = Guid.NewGuid().ToString() & ".xml"

        Public Property JobWorkingFileName As String

        Public Property JobStatus As String = "New"

        Public Sub ToXML(ByVal folder As String)
            Directory.CreateDirectory(folder)
            Using stream As FileStream = File.Create(Path.Combine(folder, JobFileName))
                Dim serializer As New XmlSerializer(GetType(DocJob))
                serializer.Serialize(stream, Me)
            End Using
        End Sub

        Public Shared Function FromXML(ByVal file As String) As DocJob
            Using stream As FileStream = IO.File.OpenRead(file)
                Dim serializer As New XmlSerializer(GetType(DocJob))
                Return CType(serializer.Deserialize(stream), DocJob)
            End Using
        End Function

    End Class

End Namespace
