' Stand-in for the host's document library (ISH.BLL.Documents): the documents of a key within a
' category and word are files whose paths are stored in t_doc_ext.
Imports ISH.PlugInLib
Imports ISH.XMLStructure

Namespace ISH.BLL.Documents

    Public Class DocumentHelper

        ''' <summary>
        ''' The value of the given column of the document, the file path for "Pfad".
        ''' </summary>
        Public Shared Function GetImageFromDatabaseDocument(ByVal ds As ISHDataSource, ByVal docId As Integer, ByVal column As String) As String
            Return CStr(ds.RunQuery("SELECT " & column & " FROM t_doc_ext WHERE DOCID=@docid", ds.GetNewParameter("docid", docId)).Rows(0)(0))
        End Function

    End Class

    ''' <summary>
    ''' The document dialog: lists the documents of (category, wid, key), adds an image file as a
    ''' new one and removes the selected one.
    ''' </summary>
    Public Class FDoc
        Inherits Form

        Private ReadOnly m_ds As ISHDataSource
        Private ReadOnly m_Category As Integer
        Private ReadOnly m_Wid As Integer
        Private ReadOnly m_Key As String
        Private ReadOnly lstDocs As New ListBox With {.Dock = DockStyle.Fill, .DisplayMember = "PFAD", .ValueMember = "DOCID"}
        Private ReadOnly cmdAdd As New Button With {.Text = "Hinzufügen...", .Dock = DockStyle.Left, .AutoSize = True}
        Private ReadOnly cmdRemove As New Button With {.Text = "Entfernen", .Dock = DockStyle.Left, .AutoSize = True}

        Public Sub New(ByVal ds As ISHDataSource, ByVal pluginManager As PlugInManager, ByVal category As Integer, ByVal wid As Integer, ByVal key As String, ByVal modal As Boolean)
            m_ds = ds
            m_Category = category
            m_Wid = wid
            m_Key = key
            Text = "Dokumente"
            Size = New Size(500, 300)
            Dim panButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
            panButtons.Controls.AddRange(New Control() {cmdRemove, cmdAdd})
            Controls.Add(lstDocs)
            Controls.Add(panButtons)
            AddHandler cmdAdd.Click, AddressOf cmdAdd_Click
            AddHandler cmdRemove.Click, AddressOf cmdRemove_Click
            FillList()
        End Sub

        Public Property DocServerPath As String

        Public Property DocServerVerifyPath As String

        Public Property DocServerTimeOut As Integer

        Public Property DocServerUse As Boolean

        Public Property UseDatabaseForDocuments As Boolean

        Public Property ShowAddLink As Boolean
            Get
                Return cmdAdd.Visible
            End Get
            Set(ByVal value As Boolean)
                cmdAdd.Visible = value
            End Set
        End Property

        Public Property ShowEntfernenColumn As Boolean
            Get
                Return cmdRemove.Visible
            End Get
            Set(ByVal value As Boolean)
                cmdRemove.Visible = value
            End Set
        End Property

        Private Sub FillList()
            lstDocs.DataSource = m_ds.RunQuery("SELECT DOCID, PFAD FROM t_doc_ext WHERE CATEGORYID=@cat AND WID=@wid AND RKV_ID=@key",
                                               m_ds.GetNewParameter("cat", m_Category), m_ds.GetNewParameter("wid", m_Wid), m_ds.GetNewParameter("key", m_Key))
        End Sub

        Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
            Using dlg As New OpenFileDialog With {.Filter = "Bilder|*.jpg;*.jpeg;*.png;*.bmp;*.gif"}
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    Dim id As Object = m_ds.GetValue("SELECT Max(DOCID) FROM t_doc_ext")
                    m_ds.ExcecuteNonQuery("INSERT INTO t_doc_ext (DOCID,CATEGORYID,WID,RKV_ID,PFAD) VALUES (@id,@cat,@wid,@key,@path)",
                                          m_ds.GetNewParameter("id", If(id Is Nothing, 1, CInt(id) + 1)), m_ds.GetNewParameter("cat", m_Category),
                                          m_ds.GetNewParameter("wid", m_Wid), m_ds.GetNewParameter("key", m_Key), m_ds.GetNewParameter("path", dlg.FileName))
                    FillList()
                End If
            End Using
        End Sub

        Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As EventArgs)
            If lstDocs.SelectedValue IsNot Nothing Then
                m_ds.ExcecuteNonQuery("DELETE FROM t_doc_ext WHERE DOCID=@id", m_ds.GetNewParameter("id", lstDocs.SelectedValue))
                FillList()
            End If
        End Sub

    End Class

End Namespace
