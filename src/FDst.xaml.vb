' Shows the Dienststellen assigned to one person and lets the user add or delete assignments. On
' load it fills the combo box with distinct non-blank ORGBEZ values from T_FMS_PERSON, then fills
' the list with the person's assigned Dienststellen. Add and delete write straight to the database
' and then call FillDST again, so the list shows what is stored. Save and Close both just close
' with DialogResult True.
Imports ISH.XMLStructure
Imports ISH.LogHandler
Imports ISH.PlugInLib
Imports System.Data


Public Class FDst

    Private m_ds As ISHDataSource

    Private m_PersId As Integer

    Private m_ReadOnly As Boolean = True

    Sub New(ByVal ds As ISHDataSource, ByVal PersId As Integer, ByVal [ReadOnly] As Boolean)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = ds
        ' The person ID filters every query and is written into new assignments, so it has to be
        ' set before Loaded fires.
        m_PersId = PersId
        m_ReadOnly = [ReadOnly]
    End Sub

    Private Sub FDst_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        FillOrgBez()
        FillDST()
    End Sub

    Private Sub FillOrgBez()
        Try
            ' RTrim with Len > 0 leaves out both empty and all-blank ORGBEZ values. If the query
            ' fails, the combo box stays empty and no error is shown.
            Dim dt As DataTable = m_ds.RunQuery("SELECT DISTINCT RTrim(ORGBEZ) AS OBEZ FROM T_FMS_PERSON WHERE Len(RTrim(ORGBEZ)) > 0 ORDER BY RTrim(ORGBEZ)")
            cmbORGBEZ.DisplayMemberPath = "OBEZ"
            cmbORGBEZ.ItemsSource = dt.DefaultView
        Catch ex As Exception
            'Hier passiert nichts
        End Try
    End Sub

    Private Sub FillDST()
        Try
            Dim sql As String = "select dst.* from t_sybera_zuw_dienststellen as dstzw" & vbCrLf
            ' The person filter sits in the ON clause. For an inner join this gives the same rows
            ' as a WHERE clause.
            sql &= "inner join t_sybera_dienststellen as dst on @persid = dstzw.pers_id and dstzw.dstnrk_id=dst.id"

            Dim dt As DataTable = m_ds.RunQuery(sql, {m_ds.GetNewParameter("persid", m_PersId)})
            lstDst.DisplayMemberPath = "ORGBEZ"
            lstDst.ItemsSource = dt.DefaultView
        Catch ex As Exception
            ShowError(GetType(FDst), "Fehler beim Laden der Dienststelle " & vbCrLf & ex.Message, ex)
        End Try

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' The new ID is the highest ID plus one. On an empty table isnull returns 1, so the
            ' first ID handed out is 2.
            Dim max_id As Integer? = DirectCast(m_ds.GetValue("SELECT isnull(Max(ID),1) FROM T_SYBERA_DIENSTSTELLEN"), Integer?)
            If Not max_id.HasValue Then max_id = 0
            max_id += 1
            m_ds.ExcecuteNonQuery("INSERT INTO T_SYBERA_DIENSTSTELLEN (ID,ORGBEZ) VALUES (@id,@orgbez)", {m_ds.GetNewParameter("id", max_id), m_ds.GetNewParameter("orgbez", cmbORGBEZ.Text)})

            Dim max_id_zuw As Integer? = DirectCast(m_ds.GetValue("SELECT Max(ID) FROM T_SYBERA_ZUW_DIENSTSTELLEN"), Integer?)
            If Not max_id_zuw.HasValue Then max_id_zuw = 0
            max_id_zuw += 1
            ' Links the Dienststelle just inserted (max_id) to this person.
            m_ds.ExcecuteNonQuery("INSERT INTO T_SYBERA_ZUW_DIENSTSTELLEN (ID,DSTNRK_ID,PERS_ID) VALUES (@id,@dstid,@persid)", {m_ds.GetNewParameter("id", max_id_zuw), m_ds.GetNewParameter("dstid", max_id), m_ds.GetNewParameter("persid", m_PersId)})

            FillDST()
            MsgBox("Hinzufügen der Dienstelle war erfolgreich!", vbInformation + vbOKOnly, "Hinzufügen...")
        Catch ex As Exception
            ShowError(GetType(FDst), "Fehler beim Hinzufügen der Dienststelle " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Nothing is written here, because add and delete have already saved their changes.
            MsgBox("Die Änderungen wurden erfolgreich gespeichert!", vbInformation + vbOKOnly, "Speichern...")
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            ShowError(GetType(FDst), "Fehler beim Ändern der Dienststelle " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' If nothing is selected, dv is Nothing, and reading dv("ID") throws into the handler
            ' below.
            Dim dv As DataRowView = lstDst.SelectedItem
            ' The assignment row refers to the Dienststelle through DSTNRK_ID. It is removed
            ' first, so no assignment is left pointing at a deleted row.
            m_ds.RunQuery("DELETE FROM T_SYBERA_ZUW_DIENSTSTELLEN WHERE DSTNRK_ID=@dstid AND PERS_ID=@persid", {m_ds.GetNewParameter("dstid", dv("ID")), m_ds.GetNewParameter("persid", m_PersId)})
            m_ds.RunQuery("DELETE FROM T_SYBERA_DIENSTSTELLEN WHERE ID=@dstid", {m_ds.GetNewParameter("dstid", dv("ID"))})
            FillDST()
            MsgBox("Dienststellenzuweisung erfolgreich gelöscht!", vbInformation + vbOKOnly, "Löschen...")
        Catch ex As Exception
            ShowError(GetType(FDst), "Fehler beim Löschen der Dienststelle " & vbCrLf & ex.Message, ex)
        End Try
    End Sub


End Class
