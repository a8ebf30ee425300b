Imports ISH.XMLStructure
Imports ISH.LogHandler


''' <summary>
''' Dialog that copies the areas, responsible offices and cost centres of the SYBERA person with
''' the ID passed to the constructor to a person of the personnel records who has none yet.
''' </summary>
Public Class FCopyPerson

    Private m_ds As ISHDataSource

    Private m_PersId As String

    Sub New(ByVal ds As ISHDataSource, ByVal PersId As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        m_ds = ds
        m_PersId = PersId
    End Sub

    ''' <summary>
    ''' Shows whom the dialog copies and offers every person of the personnel records as target,
    ''' with none chosen.
    ''' </summary>
    Private Sub FCopyPerson_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            Dim src As DataTable = m_ds.RunQuery("SELECT pers.IPA_PNR, RTrim(fms.IDENT) AS IDENT FROM T_SYBERA_PERSONEN pers INNER JOIN T_FMS_PERSON fms ON pers.IPA_PNR=fms.PNR AND pers.IPA_DVERNR=fms.DVERNR WHERE pers.ID=@id", m_ds.GetNewParameter("id", m_PersId))
            If src.Rows.Count > 0 Then
                lblSource.Text = src.Rows(0)("IPA_PNR") & " - " & src.Rows(0)("IDENT")
            End If

            Dim dt As DataTable = m_ds.RunQuery("SELECT PNR, DVERNR, RTrim(IDENT) AS IDENT, ORGBEZ FROM T_FMS_PERSON ORDER BY IDENT")
            dt.Columns.Add("TEXT", GetType(String), "PNR + ' - ' + IDENT")
            cboTarget.DisplayMember = "TEXT"
            cboTarget.DataSource = dt.DefaultView
            cboTarget.SelectedIndex = -1
        Catch ex As Exception
            ShowError(GetType(FCopyPerson), "Fehler beim Laden der Personen " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The target gets a new person row and copies of the source's area and office assignments
    ''' and cost centres, all in one transaction. A target that already is a SYBERA person is
    ''' refused.
    ''' </summary>
    Private Sub cmdCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCopy.Click
        Dim target As DataRowView = cboTarget.SelectedItem
        If target Is Nothing Then
            MsgBox("Bitte wählen Sie eine Person aus!", MsgBoxStyle.Exclamation, "Person kopieren...")
            Exit Sub
        End If
        Try
            Dim dtExisting As DataTable = m_ds.RunQuery("SELECT IPA_PNR FROM T_SYBERA_PERSONEN WHERE IPA_PNR=@pnr AND IPA_DVERNR=@dvernr", m_ds.GetNewParameter("pnr", target("PNR")), m_ds.GetNewParameter("dvernr", target("DVERNR")))
            If dtExisting.Rows.Count > 0 Then
                MsgBox("Dieser Person sind bereits Berechtigungen zugewiesen!" & vbNewLine & "Bitte nehmen Sie die Änderungen bei dieser Person vor.", MsgBoxStyle.Exclamation, "Person kopieren...")
                Exit Sub
            End If

            m_ds.BeginTransaction()
            Dim newID As Integer = GetLastId("ID", "T_SYBERA_PERSONEN", m_ds)
            m_ds.ExcecuteNonQuery("INSERT INTO T_SYBERA_PERSONEN (ID,IPA_PNR,IPA_DVERNR,IPA_ORGBEZ) VALUES (@id,@pnr,@dvernr,@orgbez)", m_ds.GetNewParameter("id", newID), m_ds.GetNewParameter("pnr", target("PNR")), m_ds.GetNewParameter("dvernr", target("DVERNR")), m_ds.GetNewParameter("orgbez", Trim(target("ORGBEZ").ToString)))

            For Each row As DataRow In m_ds.RunQuery("SELECT BER_ID FROM T_SYBERA_ZUW_BEREICHE WHERE PERS_ID=@persid", m_ds.GetNewParameter("persid", m_PersId)).Rows
                m_ds.ExcecuteNonQuery("INSERT INTO T_SYBERA_ZUW_BEREICHE (ID,BER_ID,PERS_ID) VALUES (@id,@berid,@persid)", m_ds.GetNewParameter("id", GetLastId("ID", "T_SYBERA_ZUW_BEREICHE", m_ds)), m_ds.GetNewParameter("berid", row("BER_ID")), m_ds.GetNewParameter("persid", newID))
            Next

            ' Offices belong to one person, so each one is copied as a new row with a new link.
            For Each row As DataRow In m_ds.RunQuery("SELECT dst.ORGBEZ FROM T_SYBERA_ZUW_DIENSTSTELLEN dstzw INNER JOIN T_SYBERA_DIENSTSTELLEN dst ON dstzw.DSTNRK_ID=dst.ID WHERE dstzw.PERS_ID=@persid", m_ds.GetNewParameter("persid", m_PersId)).Rows
                Dim dstID As Integer = GetLastId("ID", "T_SYBERA_DIENSTSTELLEN", m_ds)
                m_ds.ExcecuteNonQuery("INSERT INTO T_SYBERA_DIENSTSTELLEN (ID,ORGBEZ) VALUES (@id,@orgbez)", m_ds.GetNewParameter("id", dstID), m_ds.GetNewParameter("orgbez", row("ORGBEZ")))
                m_ds.ExcecuteNonQuery("INSERT INTO T_SYBERA_ZUW_DIENSTSTELLEN (ID,DSTNRK_ID,PERS_ID) VALUES (@id,@dstid,@persid)", m_ds.GetNewParameter("id", GetLastId("ID", "T_SYBERA_ZUW_DIENSTSTELLEN", m_ds)), m_ds.GetNewParameter("dstid", dstID), m_ds.GetNewParameter("persid", newID))
            Next

            m_ds.ExcecuteNonQuery("INSERT INTO T_SYBERA_ZUW_PERS_KOSTEN (REFPERSID,KOSTEN_ID) SELECT @newid, KOSTEN_ID FROM T_SYBERA_ZUW_PERS_KOSTEN WHERE REFPERSID=@persid", m_ds.GetNewParameter("newid", newID), m_ds.GetNewParameter("persid", m_PersId))
            m_ds.CommitTransaction()

            MsgBox("Person wurde erfolgreich kopiert!", MsgBoxStyle.Information, "Person kopieren...")
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            m_ds.RollbackTransaction()
            ShowError(GetType(FCopyPerson), "Fehler beim Kopieren der Person " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

End Class
