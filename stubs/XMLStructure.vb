' Stand-in for the host's library ISH.XMLStructure: the project's data sources over an
' ADO.NET connection that the host hands in.
Namespace ISH.XMLStructure

    Public Class ISHDataSource

        Private m_Transaction As DbTransaction

        Public Sub New(ByVal connection As DbConnection)
            Me.Connection = connection
        End Sub

        Public ReadOnly Property Connection As DbConnection

        ''' <summary>
        ''' Runs any statement, DELETEs included, and returns the rows it yields.
        ''' </summary>
        Public Function RunQuery(ByVal sql As String, ByVal ParamArray parameters() As DbParameter) As DataTable
            Dim table As New DataTable()
            Using cmd As DbCommand = CreateCommand(sql, parameters), reader As DbDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    table.Columns.Add(reader.GetName(i), reader.GetFieldType(i))
                Next
                Dim values(reader.FieldCount - 1) As Object
                While reader.Read()
                    reader.GetValues(values)
                    table.Rows.Add(values)
                End While
            End Using
            table.AcceptChanges()
            Return table
        End Function

        ''' <summary>
        ''' The first column of the first row, or Nothing for NULL or no row.
        ''' </summary>
        Public Function GetValue(ByVal sql As String) As Object
            Using cmd As DbCommand = CreateCommand(sql, Nothing)
                Dim value As Object = cmd.ExecuteScalar()
                Return If(IsDBNull(value), Nothing, value)
            End Using
        End Function

        Public Function ExcecuteNonQuery(ByVal sql As String, ByVal ParamArray parameters() As DbParameter) As Integer
            Using cmd As DbCommand = CreateCommand(sql, parameters)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The parameter @name; Nothing is stored as NULL.
        ''' </summary>
        Public Function GetNewParameter(ByVal name As String, ByVal value As Object) As DbParameter
            Using cmd As DbCommand = Connection.CreateCommand()
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = "@" & name
                p.Value = If(value, DBNull.Value)
                Return p
            End Using
        End Function

        Public Sub BeginTransaction()
            OpenConnection()
            m_Transaction = Connection.BeginTransaction()
        End Sub

        Public Sub CommitTransaction()
            m_Transaction.Commit()
            m_Transaction = Nothing
        End Sub

        ''' <summary>
        ''' Does nothing when no transaction is pending.
        ''' </summary>
        Public Sub RollbackTransaction()
            If m_Transaction IsNot Nothing Then
                m_Transaction.Rollback()
                m_Transaction = Nothing
            End If
        End Sub

        Private Sub OpenConnection()
            If Connection.State <> ConnectionState.Open Then Connection.Open()
        End Sub

        ''' <summary>
        ''' Every command joins the pending transaction.
        ''' </summary>
        Private Function CreateCommand(ByVal sql As String, ByVal parameters() As DbParameter) As DbCommand
            OpenConnection()
            Dim cmd As DbCommand = Connection.CreateCommand()
            cmd.CommandText = sql
            cmd.Transaction = m_Transaction
            If parameters IsNot Nothing Then cmd.Parameters.AddRange(parameters)
            Return cmd
        End Function

    End Class

    ''' <summary>
    ''' The host's open project with the data sources registered under their names.
    ''' </summary>
    Public Class XMLProject

        Public Shared Property ActiveProject As XMLProject

        Public ReadOnly Property DataSources As New Dictionary(Of String, ISHDataSource)(StringComparer.OrdinalIgnoreCase)

        Public Function GetDataSource(ByVal name As String) As ISHDataSource
            Return DataSources(name)
        End Function

    End Class

End Namespace
