' Stand-in for the host's library ISH.BLL: the signed-in user and rights, the parameterised
' insert, and the registration of document categories.
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class LROOEUser

        Public Sub New(ByVal id As Integer, ByVal name As String)
            Me.ID = id
            Me.Name = name
        End Sub

        Public ReadOnly Property ID As Integer

        Public ReadOnly Property Name As String

    End Class

    Public Class LROOESecurityPolicy

        Public Property AllowRead As Boolean

        Public Property AllowWrite As Boolean

    End Class

    ''' <summary>
    ''' The sign-in service: the host signs in the user and grants the policies; a policy that was
    ''' not granted allows nothing.
    ''' </summary>
    Public Class LROOESecurityProvider

        Public Shared Property CurrentUser As LROOEUser

        Public Shared ReadOnly Property Policies As New Dictionary(Of String, LROOESecurityPolicy)

        Public Shared Function GetInheritedSecPolicy(ByVal name As String) As LROOESecurityPolicy
            Dim policy As LROOESecurityPolicy = Nothing
            If Policies.TryGetValue(name, policy) Then Return policy
            Return New LROOESecurityPolicy()
        End Function

    End Class

    ''' <summary>
    ''' Builds and runs "INSERT INTO table (a,b) VALUES (@a,@b)" from the added values.
    ''' </summary>
    Public Class InsertUpateManager

        Private ReadOnly m_ds As ISHDataSource
        Private ReadOnly m_Table As String
        Private ReadOnly m_Values As New List(Of KeyValuePair(Of String, Object))

        Public Sub New(ByVal ds As ISHDataSource, ByVal table As String)
            m_ds = ds
            m_Table = table
        End Sub

        Public Sub AddDataParameter(ByVal name As String, ByVal value As Object)
            m_Values.Add(New KeyValuePair(Of String, Object)(name, value))
        End Sub

        Public Sub PerformInsert()
            Dim names As String = String.Join(",", m_Values.Select(Function(v) v.Key))
            Dim params As String = String.Join(",", m_Values.Select(Function(v) "@" & v.Key))
            m_ds.ExcecuteNonQuery("INSERT INTO " & m_Table & " (" & names & ") VALUES (" & params & ")",
                                  m_Values.Select(Function(v) m_ds.GetNewParameter(v.Key, v.Value)).ToArray())
        End Sub

    End Class

    ''' <summary>
    ''' Registers a plug-in's document category and its words with the host (T_DOC_CATEGORY,
    ''' T_DOC_WORD), once.
    ''' </summary>
    Public Class FMDocuments

        Public Shared Sub CreateCategory(ByVal ds As ISHDataSource, ByVal categoryId As Integer, ByVal plugIn As String, ByVal name As String, ByVal policy As String)
            If ds.RunQuery("SELECT ID FROM T_DOC_CATEGORY WHERE ID=@id", ds.GetNewParameter("id", categoryId)).Rows.Count = 0 Then
                ds.ExcecuteNonQuery("INSERT INTO T_DOC_CATEGORY (ID,PLUGIN,NAME,POLICY) VALUES (@id,@plugin,@name,@policy)",
                                    ds.GetNewParameter("id", categoryId), ds.GetNewParameter("plugin", plugIn), ds.GetNewParameter("name", name), ds.GetNewParameter("policy", policy))
            End If
        End Sub

        Public Shared Sub CreateWord(ByVal ds As ISHDataSource, ByVal categoryId As Integer, ByVal wid As Integer, ByVal name As String)
            If ds.RunQuery("SELECT WID FROM T_DOC_WORD WHERE CATEGORYID=@cat AND WID=@wid", ds.GetNewParameter("cat", categoryId), ds.GetNewParameter("wid", wid)).Rows.Count = 0 Then
                ds.ExcecuteNonQuery("INSERT INTO T_DOC_WORD (CATEGORYID,WID,NAME) VALUES (@cat,@wid,@name)",
                                    ds.GetNewParameter("cat", categoryId), ds.GetNewParameter("wid", wid), ds.GetNewParameter("name", name))
            End If
        End Sub

    End Class

End Namespace
