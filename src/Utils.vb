Public Class Utils
    Shared Function GetLastId(ByVal Field As String, ByVal Table As String, ByVal ds As ISH.XMLStructure.ISHDataSource) As Integer
        Dim lid As Object

        lid = ds.GetValue("SELECT Max(" & Field & ") FROM " & Table)
        ' An empty table or any non-numeric result starts numbering at one.
        If IsNumeric(lid) Then
            Return lid + 1
        Else
            Return 1
        End If

    End Function

    ''' <summary>
    ''' Text for a DataView LIKE filter: single quotes are doubled, and brackets and wildcards are
    ''' put in brackets, so they match themselves.
    ''' </summary>
    Shared Function EscapeLike(ByVal Text As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(Text.Replace("'", "''"), "[\[\]*%]", "[$0]")
    End Function
End Class
