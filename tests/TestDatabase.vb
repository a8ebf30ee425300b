Imports System.IO
Imports ISH.XMLStructure
Imports Mono.Data.Sqlite

''' <summary>
''' An in-memory SQLite database made from the shipped schema files, behind the host's data source.
''' </summary>
Public Class TestDatabase
    Implements IDisposable

    ''' <summary>
    ''' An in-memory SQLite database lives only as long as its connection, so each instance starts
    ''' from the schema alone.
    ''' </summary>
    Private ReadOnly m_Connection As New SqliteConnection("Data Source=:memory:")

    ''' <summary>
    ''' Declared after the connection because field initialisers run in order.
    ''' </summary>
    Public ReadOnly DataSource As New ISHDataSource(m_Connection)

    Public Sub New()
        m_Connection.Open()
        ' The schema files are read from the test output folder.
        For Each file As String In {"SYBERA.sql", "HostTables.sql"}
            Execute(IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)))
        Next
    End Sub

    Public Sub Execute(ByVal sql As String)
        DataSource.ExcecuteNonQuery(sql)
    End Sub

    Public Function Count(ByVal table As String, Optional ByVal where As String = "1=1") As Integer
        ' Table and condition are pasted into the SQL, and CInt narrows SQLite's 64-bit count.
        Return CInt(DataSource.GetValue("SELECT Count(*) FROM " & table & " WHERE " & where))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Connection.Dispose()
    End Sub

End Class
