' A WPF dialog that lists every area from T_SYBERA_BEREICHE with a tick for whether the person
' m_PersId is assigned to it, and saves changed ticks as inserts and deletes in
' T_SYBERA_ZUW_BEREICHE. The same window also adds, renames and deletes areas, merges marked
' source areas into a target, and removes duplicate assignment rows. Every load goes through
' FillBerliste into m_BerTable, and the search box rebinds the list to a filtered view of that
' same table, so each action that changes the database reloads and then reapplies the filter.
' Ticks and merge marks live only in m_BerTable until a save or merge writes them.
Imports System.Windows
Imports System.Windows.Data
Imports ISH.XMLStructure

Public Class FBereiche

    ''' <summary>
    ''' Data source used for every query, insert, update and transaction in the dialog.
    ''' </summary>
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Person whose assignments are shown by FillBerliste and written by cmdSave_Click.
    ''' </summary>
    Private m_PersId As Integer
    ''' <summary>
    ''' Table behind the list, holding unsaved tick changes and the DEST/SRC merge marks; each
    ''' reload that returns rows replaces it.
    ''' </summary>
    Private m_BerTable As DataTable
    ''' <summary>
    ''' Set after a rename, merge, cleanup or full delete, and exposed read-only through
    ''' RequestUpdate; adding, single delete and saving ticks leave it unchanged.
    ''' </summary>
    Private m_RequestUpdate As Boolean = False
    ''' <summary>
    ''' Holds the row last handled by cmdSetDest_Click.
    ''' </summary>
    Private m_DestRow As DataRowView

    Public ReadOnly Property RequestUpdate As Boolean
        Get
            Return m_RequestUpdate
        End Get
    End Property

    ''' <summary>
    ''' With ReadOnly set, expWorkPanel is collapsed; it always starts closed.
    ''' </summary>
    Sub New(ds As ISHDataSource, PersId As Integer, [ReadOnly] As Boolean)
        InitializeComponent()

        m_ds = ds
        m_PersId = PersId

        Me.expWorkPanel.IsExpanded = False
        Me.expWorkPanel.Visibility = IIf([ReadOnly], Visibility.Collapsed, Visibility.Visible)
    End Sub

    Private Sub FBereiche_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        Dim BG As New System.Windows.Data.Binding()
        BG.Converter = New BereichBackgroundConvertor()
        BG.RelativeSource = New RelativeSource(RelativeSourceMode.Self)

        ' The Background setter binds to the ListViewItem itself, so BereichBackgroundConvertor
        ' can colour each container as it is created, including rows that were scrolled out of
        ' view when their marks changed.
        lstBereiche.ItemContainerStyle.Setters.Add(New Setter(Controls.Control.BackgroundProperty, BG))
        FillBerliste()
    End Sub

    Private Sub FillBerliste()
        Try
            Dim sql As String
            ' The left join yields one row per area: BerId and BerName always, id and pers_id only
            ' when the person holds the area, and Checked as 1 or 0 from that match.
            sql = "select ber.id as BerId,berzw.id, berzw.pers_id, ber.name as BerName, case when berzw.pers_id is null then 0 else 1 end as Checked from t_sybera_bereiche as ber" & vbNewLine
            sql &= "left join t_sybera_zuw_bereiche as berzw on @persid=berzw.pers_id and ber.id=berzw.ber_id" & vbNewLine
            sql &= "order by" & vbNewLine
            ' The prefix puts assigned and unassigned areas into separate groups in the sort
            ' order, each ordered by name.
            sql &= "case when berzw.pers_id is null then '' else '___' end + ber.name"
            Dim Data As DataTable = m_ds.RunQuery(sql, m_ds.GetNewParameter("persid", m_PersId))
            ' DEST and SRC are client-only merge marks; new columns start as DBNull, which is why
            ' every reader checks IsDBNull first.
            Data.Columns.Add("DEST", GetType(Boolean))
            Data.Columns.Add("SRC", GetType(Boolean))
            ' A reload that returns no rows leaves the previous table and binding in place.
            If (Data IsNot Nothing AndAlso Data.Rows.Count > 0) Then
                ' Ticks not saved yet are carried over to the reloaded row of the same area.
                If m_BerTable IsNot Nothing Then
                    For Each Row As DataRow In m_BerTable.Select("", "", DataViewRowState.ModifiedCurrent)
                        ' Rows can also be modified by merge marks alone, so only rows whose
                        ' Checked value differs from the loaded one are carried over.
                        If Row("Checked", DataRowVersion.Original) <> Row("Checked") Then
                            For Each Reloaded As DataRow In Data.Select("BerId=" & Row("BerId"))
                                Reloaded("Checked") = Row("Checked")
                            Next
                        End If
                    Next
                End If
                m_BerTable = Data
                Dim Se As New System.Windows.Data.Binding()
                Se.Source = Data
                ' Binding to the whole table drops any search filter, which is why callers call
                ' txtSearch_TextChanged afterwards.
                Me.lstBereiche.SetBinding(Controls.ItemsControl.ItemsSourceProperty, Se)
            End If
        Catch ex As Exception
            MsgBox("Fehler beim laden der Bereiche!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Bereiche verwalten...")
        End Try

    End Sub

    ''' <summary>
    ''' The DataView wraps m_BerTable, so ticking in a filtered list edits the same rows that
    ''' cmdSave_Click reads; an empty search gives the pattern '**', which shows all rows. Errors
    ''' are swallowed without a message.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs)
        Try
            If (m_BerTable IsNot Nothing) Then
                ' Single quotes are doubled, and brackets and wildcards are put in brackets, for
                ' DataView filter syntax, and the match is a substring match.
                Dim DV As New DataView(m_BerTable, "BerName Like '*" & EscapeLike(txtSearch.Text) & "*'", "", DataViewRowState.CurrentRows)
                Dim Se As New System.Windows.Data.Binding()
                Se.Source = DV
                Me.lstBereiche.SetBinding(Controls.ItemsControl.ItemsSourceProperty, Se)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdSave_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            If (m_BerTable IsNot Nothing) Then
                ' GetChanges returns Nothing when no row was edited; in that case nothing is
                ' written, but the success message and closing still follow.
                Dim Changes As DataTable = m_BerTable.GetChanges()
                If Changes IsNot Nothing Then
                    ' All ticks are written in one transaction, which the Catch rolls back.
                    m_ds.BeginTransaction()
                    ' Rows from GetChanges keep their Original version, so the loaded tick can be
                    ' compared with the current one; rows changed only in DEST or SRC match
                    ' neither branch and write nothing.
                    For Each Row As DataRow In Changes.Rows
                        If Row("Checked", DataRowVersion.Original) <> 0 And Row("Checked") = 0 Then
                            ' Untick deletes by the assignment row's own ID, which the load query
                            ' returned as id.
                            m_ds.ExcecuteNonQuery("DELETE FROM T_SYBERA_ZUW_BEREICHE WHERE ID=" & Row("ID"))
                        ElseIf Row("Checked", DataRowVersion.Original) = 0 And Row("Checked") <> 0 Then
                            ' Max is read again for every new tick, so several inserts in one save
                            ' get consecutive IDs, e.g. Max 41 gives 42 and then 43; when no value
                            ' comes back, numbering starts at 1.
                            Dim NextId As Nullable(Of Integer) = m_ds.GetValue("SELECT Max(ID) FROM T_SYBERA_ZUW_BEREICHE")
                            If Not NextId.HasValue Then NextId = 0
                            NextId += 1
                            m_ds.ExcecuteNonQuery("INSERT INTO T_SYBERA_ZUW_BEREICHE (ID,BER_ID,PERS_ID) VALUES (" & NextId & "," & Row("BerId") & "," & m_PersId & ")")
                        End If
                    Next
                    m_ds.CommitTransaction()
                End If
            End If
            MsgBox("Die Änderungen wurden erfolgreich gespeichert!", MsgBoxStyle.Information, "Speichern...")
            ' Setting DialogResult tells the opener the save went through.
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            m_ds.RollbackTransaction()
            MsgBox("Fehler beim speichern der Bereiche!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Speichern...")
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The question is asked only when unsaved changes exist; rows touched only by DEST/SRC
        ' marks also count as changes.
        If (m_BerTable IsNot Nothing AndAlso m_BerTable.GetChanges() IsNot Nothing) AndAlso MsgBox("Wollen Sie die Änderungen speichern bevor Sie das Formular schliessen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Speichern...") = MsgBoxResult.Yes Then
            cmdSave_Click(Me, Nothing)
        End If
        Me.Close()
    End Sub

    Private Sub cmdAddBereich_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' The placeholder text counts as no input.
            If (txtNewName.Text <> String.Empty AndAlso txtNewName.Text <> "Bitte Namen eingeben...") Then
                Dim NewId As Integer = GetLastId("ID", "T_SYBERA_BEREICHE", m_ds)
                Dim sql As String = "INSERT INTO T_SYBERA_BEREICHE (ID,NAME) VALUES (" & NewId & ",@name)"
                ' The name goes in as a parameter; the ID is joined into the SQL text.
                m_ds.ExcecuteNonQuery(sql, m_ds.GetNewParameter("name", txtNewName.Text))
                MsgBox("Bereich wurde erfolgreich angelegt.", MsgBoxStyle.Information, "Bereich anlegen...")
                FillBerliste()
                ' Reapplies the current search text to the table FillBerliste just loaded.
                txtSearch_TextChanged(Me, Nothing)
                txtNewName.Text = ""
            Else
                MsgBox("Bitte geben Sie einen Namen ein!", MsgBoxStyle.Exclamation, "Bereich anlegen...")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Fehler beim anlegen des Bereichs!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Bereich anlegen...")
        End Try
    End Sub

    Private Sub txtNewName_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' This string must match the XAML Text, the text restored in LostFocus and the check in
        ' cmdAddBereich_Click.
        If (txtNewName.Text = "Bitte Namen eingeben...") Then
            txtNewName.Text = ""
        End If
    End Sub

    Private Sub txtNewName_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles txtNewName.LostFocus
        ' Only an exactly empty box gets the placeholder back; whitespace stays as typed.
        If (txtNewName.Text = "") Then
            txtNewName.Text = "Bitte Namen eingeben..."
        End If
    End Sub

    Private Sub mnuRename_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Exactly one selected row is needed; zero selected rows also lead to the message.
        If lstBereiche.SelectedItems.Count = 1 Then
            Dim drv As DataRowView = lstBereiche.SelectedItems(0)
            Dim dlg As New FRename()
            dlg.Value = drv("BerName").ToString()
            Dim Result As Boolean? = dlg.ShowDialog()
            ' A dialog closed without a result (Nothing) or with an empty name changes nothing;
            ' only a True result renames.
            If (Result Is Nothing OrElse Result) Then
                If (dlg.Value.Trim() = String.Empty) Then
                    Exit Sub
                End If
                If (Result) Then
                    ' The row view is updated first, and its value is then passed as the parameter
                    ' for the database update.
                    drv("BerName") = dlg.Value
                    m_ds.ExcecuteNonQuery("UPDATE T_SYBERA_BEREICHE SET Name=@name WHERE ID=" & drv("BERID"), m_ds.GetNewParameter("name", drv("BerName")))
                    MsgBox("Bereich wurde erfolgreich umbenannt.", MsgBoxStyle.Information, "Bereiche verwalten...")
                    m_RequestUpdate = True
                    FillBerliste()
                    txtSearch_TextChanged(Me, Nothing)
                End If
            End If
        Else
            MsgBox("Bitte wählen Sie nur einen Bereich aus.", MsgBoxStyle.Information, "Bereiche verwalten...")
        End If
    End Sub

    Private Sub mnuDelete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Only the first selected row is considered, even when several are selected.
            Dim drv As DataRowView = lstBereiche.SelectedItem
            ' The count covers assignments of all persons, not only m_PersId, so an area in use by
            ' anyone is kept.
            Dim usage As Integer = m_ds.GetValue("SELECT Count(BER_ID) FROM T_SYBERA_ZUW_BEREICHE WHERE BER_ID=" & drv("BerId"))
            If (usage = 0) Then
                If (MsgBox("Wollen Sie diesen Bereich wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Bereich löschen...") = MsgBoxResult.Yes) Then
                    m_ds.ExcecuteNonQuery("DELETE FROM T_SYBERA_BEREICHE WHERE id=" & drv("BerId"))
                    MsgBox("Bereich wurde erfolgreich gelöscht!", MsgBoxStyle.Information, "Bereich löschen...")
                    FillBerliste()
                    txtSearch_TextChanged(Me, Nothing)
                End If
            Else
                MsgBox("Dieser Bereich kann leider nicht gelöscht werden, da er noch verwendet wird!", MsgBoxStyle.Exclamation, "Bereich löschen...")
            End If
        Catch ex As Exception
            MsgBox("Fehler beim löschen des Bereichs!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Bereich löschen...")
        End Try
    End Sub

    Private Sub cmdDoFixUp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            If (m_BerTable IsNot Nothing) Then
                Dim SrcBer As String = ""
                Dim DestBer As String = ""
                ' Source IDs are collected as a comma list, e.g. rows 3 and 7 give "3,7," and then
                ' "3,7" after TrimEnd; if several rows carry DEST, the last one in table order is
                ' the target.
                For Each row As DataRow In m_BerTable.Rows
                    If (Not IsDBNull(row("DEST")) AndAlso row("DEST") = True) Then
                        DestBer = row("BERID")
                    End If

                    If (Not IsDBNull(row("SRC")) AndAlso row("SRC") = True) Then
                        SrcBer &= row("BERID") & ","
                    End If
                Next

                If (DestBer <> String.Empty AndAlso SrcBer <> String.Empty) Then
                    ' Assignments are moved to the target before the source areas are deleted, so
                    ' no assignment is left pointing at a deleted area; a person who held both a
                    ' source and the target ends up with two rows for the target, which
                    ' cmdCleanBer_Click reports.
                    Dim sql As String = "UPDATE T_SYBERA_ZUW_BEREICHE SET BER_ID=" & DestBer & " WHERE BER_ID IN (" & SrcBer.TrimEnd(",") & ")"
                    m_ds.BeginTransaction()
                    m_ds.ExcecuteNonQuery(sql)
                    sql = "DELETE FROM T_SYBERA_BEREICHE WHERE ID IN (" & SrcBer.TrimEnd(",") & ")"
                    m_ds.ExcecuteNonQuery(sql)
                    m_ds.CommitTransaction()
                    FillBerliste()
                    txtSearch_TextChanged(Me, Nothing)
                    m_RequestUpdate = True
                Else
                    MsgBox("Es wurden leider kein Ziel oder Quellen gewählt!", MsgBoxStyle.Exclamation, "Bereiche zusammenführen...")
                End If
            End If
        Catch ex As Exception
            m_ds.RollbackTransaction()
            MsgBox("Fehler beim zusammenführen der Bereiche!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Bereiche zusammenführen...")
        End Try
    End Sub

    Private Sub cmdSetSrc_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Together with cmdSetDest_Click refusing source rows, the DEST check below keeps any row
        ' from being both source and target.
        If (lstBereiche.SelectedItems.Count > 0) Then
            For Each itm In lstBereiche.SelectedItems
                If (TypeOf itm Is DataRowView) Then
                    Dim drv As DataRowView = itm
                    Dim SrcLvi As Controls.ListViewItem = lstBereiche.ItemContainerGenerator.ContainerFromItem(itm)
                    ' Rows marked as target are skipped. Other rows toggle their source mark and
                    ' colour; a row scrolled out of view has no container and takes its colour
                    ' from BereichBackgroundConvertor when it is shown.
                    If (IsDBNull(drv("DEST")) OrElse drv("DEST") = False) Then
                        If (IsDBNull(drv("SRC")) OrElse drv("SRC") = False) Then
                            If SrcLvi IsNot Nothing Then SrcLvi.Background = Media.Brushes.LightGreen
                            drv("SRC") = True
                        Else
                            If SrcLvi IsNot Nothing Then SrcLvi.Background = Media.Brushes.White
                            drv("SRC") = False
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub cmdSetDest_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Marking a new target does not clear DEST on a previously marked row.
        If (lstBereiche.SelectedItems.Count = 1) Then
            m_DestRow = lstBereiche.SelectedItems(0)
            If (Not IsDBNull(m_DestRow("SRC")) AndAlso m_DestRow("SRC") = True) Then
                MsgBox("Eine Quelle kann nicht gleichzeit ein Ziel sein! Bitte wählen Sie ein anderes Ziel.", MsgBoxStyle.Exclamation, "Bereiche zusammenführen...")
                Exit Sub
            End If
            Dim SetLvi As Controls.ListViewItem = lstBereiche.ItemContainerGenerator.ContainerFromItem(m_DestRow)
            If (Not IsDBNull(m_DestRow("DEST")) AndAlso m_DestRow("DEST") = True) Then
                If SetLvi IsNot Nothing Then SetLvi.Background = Media.Brushes.White
                m_DestRow("DEST") = False
            Else
                If SetLvi IsNot Nothing Then SetLvi.Background = Media.Brushes.LightCoral
                m_DestRow("DEST") = True
            End If
        Else
            MsgBox("Bitte wählen Sie nur ein Ziel aus!", MsgBoxStyle.Exclamation, "Bereiche zusammenführen...")
            Exit Sub
        End If
    End Sub

    Private Sub cmdCleanBer_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try

            ' The inner subquery selects person/area pairs with more than one assignment row; the
            ' outer query joins person data for display, and count(ber.name) per group is the
            ' number of duplicate rows.
            Dim sql As String = "select count(ber.name) as anz, ber.name, ber.id, pers.ipa_pnr, t_fms_person.ident from T_SYBERA_ZUW_BEREICHE as berzuw" & vbNewLine
            sql &= "inner join t_sybera_bereiche as ber  on ber.id=berzuw.ber_id" & vbNewLine
            sql &= "inner join t_sybera_personen as pers on berzuw.pers_id=pers.id" & vbNewLine
            sql &= "inner join t_fms_person on pers.ipa_pnr=t_fms_person.pnr and pers.ipa_dvernr=t_fms_person.dvernr" & vbNewLine
            sql &= " inner join" & vbNewLine
            sql &= "(" & vbNewLine
            sql &= Chr(9) & Chr(9) & "select ber_id,pers_id from t_sybera_zuw_bereiche group by ber_id,pers_id having count(ber_id)>1" & vbNewLine
            sql &= ") as xx on xx.ber_id=berzuw.ber_id and xx.pers_id=berzuw.pers_id" & vbNewLine
            sql &= "group by ber.id, ber.name, pers.ipa_pnr, t_fms_person.ident" & vbNewLine
            sql &= "order by t_fms_person.ident" & vbNewLine
            Dim Data As DataTable = m_ds.RunQuery(sql)
            If (Data IsNot Nothing AndAlso Data.Rows.Count > 0) Then
                Dim BText As String = ""
                For Each Row As DataRow In Data.Rows
                    BText &= String.Format("Bereich {0}, zugewiesen {1} mal, Person {2}, BereichsID {3}", Row("name"), Row("anz"), Row("ident").ToString().Trim(), Row("id")) & vbNewLine
                Next
                If (MsgBox("Wollen Sie diese mehrfachzuweisungen bereinigen?" & vbNewLine & BText, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Bereinigen...") = MsgBoxResult.Yes) Then

                    ' The second query returns every duplicate assignment row with its group size
                    ' anz, ordered so that each pair's rows are contiguous.
                    sql = "select berzuw.*, xx.anz from t_sybera_zuw_bereiche as berzuw" & vbNewLine
                    sql &= "inner Join" & vbNewLine
                    sql &= "(" & vbNewLine
                    sql &= "  select count(ber_id) as anz,ber_id, pers_id from t_sybera_zuw_bereiche group by ber_id,pers_id having count(ber_id)>1" & vbNewLine
                    sql &= ") as xx on xx.ber_id=berzuw.ber_id and xx.pers_id=berzuw.pers_id" & vbNewLine
                    sql &= "order by xx.ber_id,xx.pers_id" & vbNewLine

                    Data = m_ds.RunQuery(sql)
                    ' Within each group all rows but the last are deleted. For example, with anz 3
                    ' starting at z 0, rows 0 and 1 are deleted and row 2 is kept; then z becomes
                    ' 2 and the Next step moves it to 3, the start of the next group. These
                    ' deletes run without a transaction.
                    For z As Integer = 0 To Data.Rows.Count - 1
                        Dim Row As DataRow = Data.Rows(z)
                        For t As Integer = 1 To Row("anz") - 1
                            m_ds.ExcecuteNonQuery("delete from t_sybera_zuw_bereiche where id=" & Data.Rows(z + t - 1)("id"))
                        Next
                        z += (Row("anz") - 1)
                    Next

                    MsgBox("Bereiche wurden erfolgreich bereinigt!", MsgBoxStyle.Information, "Bereinigen...")
                    FillBerliste()
                    txtSearch_TextChanged(Me, Nothing)
                    m_RequestUpdate = True

                End If

            Else
                MsgBox("Es wurden keine Bereiche gefunden die mehrfach zugewiesen sind.", MsgBoxStyle.Information, "Bereiche bereinigen...")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Fehler beim bereinigen der Bereiche!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    ''' <summary>
    ''' Each area loses its assignment rows first and then its own row; nothing here runs in a
    ''' transaction, so a failure part way leaves earlier areas deleted.
    ''' </summary>
    Private Sub cmdDeleteBerFull_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            If (lstBereiche.SelectedItems.Count > 0) Then
                If (MsgBox("Wollen Sie diese Bereiche wirklich vollständig löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Bereiche löschen...") = MsgBoxResult.Yes) Then
                    For Each itm In lstBereiche.SelectedItems
                        If (TypeOf itm Is DataRowView) Then
                            Dim drv As DataRowView = itm
                            m_ds.ExcecuteNonQuery("DELETE FROM T_SYBERA_ZUW_BEREICHE WHERE BER_ID=" & drv("BerId"))
                            m_ds.ExcecuteNonQuery("DELETE FROM T_SYBERA_BEREICHE WHERE ID=" & drv("BerId"))
                        End If
                    Next
                    MsgBox("Bereiche wurden erfolgreich gelöscht.", MsgBoxStyle.Information, "Bereiche löschen...")
                    FillBerliste()
                    txtSearch_TextChanged(Me, Nothing)
                    m_RequestUpdate = True
                End If
            Else
                MsgBox("Bitte wählen Sie einen oder mehrere Bereiche aus.", MsgBoxStyle.Information, "Bereiche löschen...")
            End If
        Catch ex As Exception
            MsgBox("Fehler beim löschen der Bereiche!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Bereiche löschen...")
        End Try
    End Sub

End Class
