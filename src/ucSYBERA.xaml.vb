' A WPF user control that lists persons from the SYBERA person tables, joined with person master
' data, phone directory data, area assignments and office assignments. The user can search the
' list, view the selected person in the attached ucDetail control, and use the context menu to
' refresh master data, delete or copy a person, print the current list, or replace the members of
' an area. Typing in the search box only records a timestamp, and a timer starts FillList once
' input has paused. FillList rebuilds the DataView that the list, the detail control and the
' report handler all read. The shared data source m_ds runs every query and owns the transactions
' used by the delete and area-assignment handlers.
Imports ISH.BLL
Imports ISH
Imports ISH.XMLStructure
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports LROOESecure


Public Class ucSYBERA

    Private m_ds As ISHDataSource
    ''' <summary>
    ''' A Windows Forms timer raises Tick through the UI thread's message loop, so OnTimer can call
    ''' FillList and update controls directly.
    ''' </summary>
    Private m_timer As Forms.Timer = New Forms.Timer()
	''' <summary>
	''' Nothing means no search is pending. Each keystroke sets a new time, which pushes the search
	''' back again.
	''' </summary>
	Private m_LastKeyTime As DateTime? = Nothing

	Private m_Detail As ucDetail
	Private m_SecPol As LROOESecurityPolicy

    ''' <summary>
    ''' Adds two setters to the list's item style. Both bind to the item container itself, so a
    ''' converter computes the background and the tooltip separately for each shown row. The timer
    ''' starts here and keeps ticking for the life of the control.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, Detail As ucDetail)
        InitializeComponent()
		Dim bind As System.Windows.Data.Binding = New System.Windows.Data.Binding()
		bind.Converter = New BackgroundConvertor()
		bind.RelativeSource = New RelativeSource(RelativeSourceMode.Self)

		lstPersons.ItemContainerStyle.Setters.Add(New Setter(Controls.Control.BackgroundProperty, bind))
		' A new Binding object is created for the tooltip setter, so it gets its own converter
		' instead of changing the one already given to the background setter.
		bind = New System.Windows.Data.Binding()
		bind.Converter = New ToolTipConverter()
		bind.RelativeSource = New RelativeSource(RelativeSourceMode.Self)

		lstPersons.ItemContainerStyle.Setters.Add(New Setter(FrameworkElement.ToolTipProperty, bind))
		m_ds = ds
		m_Detail = Detail
		' With 250 ms ticks and a 200 ms quiet time in OnTimer, a search starts between about 200
		' and 450 ms after the last keystroke.
		m_timer.Interval = 250
		m_timer.Enabled = True
		AddHandler m_timer.Tick, AddressOf OnTimer
		' When the detail control asks for an update, the list is refilled with the current search
		' text.
		AddHandler Detail.RequestUpdate, AddressOf OnRequestUpdate
    End Sub

    ''' <summary>
    ''' Rights are applied before the list is filled. Without read rights, FillList still runs, but
    ''' the list stays hidden. The area names fill the area selector of the administration menu in
    ''' alphabetical order.
    ''' </summary>
    Private Sub ucSYBERA_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

		ApplyRights()

		FillList()
		Try
			Dim sQuery As String = "select Name from T_SYBERA_BEREICHE order by Name"
			Dim dt As DataTable = m_ds.RunQuery(sQuery)
			For Each dr As DataRow In dt.Rows
				btSYBERAVerwaltung_Bereiche.Items.Add(dr.Item("Name"))
			Next
		Catch ex As Exception
			MsgBox("Fehler beim Auslesen der Bereiche " & ex.ToString)
		End Try


	End Sub

	''' <summary>
	''' With read and write rights, nothing is restricted. With read only, the list loses its
	''' context menu and m_Detail.RW is set to True. RW always receives the inverse of AllowWrite.
	''' Without read rights, search is disabled and only a notice is shown.
	''' </summary>
	Private Sub ApplyRights()
		m_SecPol = LROOESecurityProvider.GetInheritedSecPolicy(SYBERAMain.ProvidedName)
		If m_SecPol.AllowRead Then
			If Not m_SecPol.AllowWrite Then
				lstPersons.ContextMenu = Nothing
			End If
			m_Detail.RW = Not m_SecPol.AllowWrite
		Else
			txtSearch.IsEnabled = False
			lstPersons.Visibility = Visibility.Hidden
			lblRights.Content = "Sie haben leider nicht die nötigen Rechte!"
		End If
	End Sub

    ''' <summary>
    ''' Loads all persons, collapses them to one row per PNR and DVERNR, filters and sorts them in a
    ''' DataView, and binds that view to the list. An empty FilterText shows every person.
    ''' </summary>
    Private Sub FillList(Optional FilterText As String = "")

        Try
			' The joins give one row per person for each pair of area and office assignment. Diff
			' is 1 when the stored IPA_ORGBEZ differs from the trimmed master ORGBEZ.
			' Kostenstellen concatenates cost IDs through FOR XML PATH(''), each followed by a
			' comma, for example "K1,K2,".
			Dim sQuery As String = "select t_sybera_personen.*, t_fms_person.DSTNRK as DSTNRK,rtrim(t_fms_person.ident) as IDENT, rtrim(t_fms_person.orgbez) as orgbez," & vbCrLf
			sQuery = sQuery & "case when t_sybera_personen.ipa_orgbez <> rtrim(t_fms_person.orgbez) THEN 1 ELSE 0 end as Diff," & vbCrLf
			sQuery = sQuery & "t_sybera_bereiche.name as bereich, t_sybera_dienststellen.orgbez as ZUDST" & vbCrLf
			sQuery = sQuery & ",t_fms_person.ABWBIS,t_fms_person.AUSDAT,t_fms_person.PENSDT,t_fms_person.perstype," & vbCrLf
			sQuery = sQuery & "tel.hauptnrbez + ' / ' + tel.Klappe as HauptNr, tel.hauptnrbez + ' / ' + tel.fax as Fax ," & vbCrLf
			sQuery = sQuery & "tel.Handy, tel.Zimmer,tel. Adresse, tel.Email," & vbCrLf
			sQuery = sQuery & "(select KOSTEN_ID +  ',' as [text()] from T_SYBERA_ZUW_PERS_KOSTEN zuw where zuw.refpersid = T_SYBERA_PERSONEN.ID  FOR XML path('')) as Kostenstellen" & vbCrLf
			sQuery = sQuery & "from t_sybera_personen" & vbCrLf
			sQuery = sQuery & "inner join t_fms_person on t_sybera_personen.ipa_pnr=t_fms_person.pnr and t_sybera_personen.ipa_dvernr=t_fms_person.dvernr" & vbCrLf
			sQuery = sQuery & "left join t_sybera_zuw_bereiche on t_sybera_personen.id = t_sybera_zuw_bereiche.pers_id" & vbCrLf
			sQuery = sQuery & "left join t_sybera_bereiche on t_sybera_zuw_bereiche.ber_id=t_sybera_bereiche.id" & vbCrLf
			sQuery = sQuery & "left join t_sybera_zuw_dienststellen on t_sybera_personen.id = t_sybera_zuw_dienststellen.pers_id" & vbCrLf
			sQuery = sQuery & "left join t_sybera_dienststellen on t_sybera_zuw_dienststellen.dstnrk_id=t_sybera_dienststellen.id" & vbCrLf
			' Phone entries match when their numeric id, left-padded with zeros to seven
			' characters, equals the PNR. For example, id 4711 becomes "0004711".
			sQuery = sQuery & "left join T_telvz_vwMitarbeiterErw as tel on t_sybera_personen.ipa_pnr = Right('0000000' + convert(nvarchar,tel.id),7)"
			sQuery = sQuery & "order by t_sybera_personen.ipa_pnr,t_sybera_personen.ipa_dvernr,t_sybera_bereiche.name" & vbCrLf
			Dim dt As DataTable = m_ds.RunQuery(sQuery)
			' If the query returns no rows, the earlier binding and count stay as they were.
			If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
				' PNRDV is a computed string column. Clone keeps it in newDT, so the search filter
				' below also matches "PNR-DVERNR" text.
				dt.Columns.Add("PNRDV", GetType(System.String), "IPA_PNR + '-' + IPA_DVERNR")
                ' Clone copies only the schema, so newDT starts empty and receives just one row
                ' per group.
                Dim newDT As DataTable = dt.Clone()
                ' Es wird alles nach Pers Nummer und Dvernr gruppiert und dann in die Liste der Bereiche geaggregated
                ' die query ermittelt alle Records zu einer Person mehrfach -> ist im moment performanter als sub select bleibt so
                ' Rows are grouped per person (PNR + DVERNR), and the area names and responsible
                ' offices are joined into one comma list each. Substring(1) drops the leading
                ' comma, so areas A and B give ",A,B" → "A,B".
                Dim grouped = dt.Rows.Cast(Of Object).GroupBy(Function(row) row("ipa_pnr") & row("ipa_dvernr"), Function(pnrdv, e) New With {pnrdv, .Group = e}).Select(Function(e) New With {.rows = e.Group, e.pnrdv, .bereiche = e.Group.Aggregate(New StringBuilder(),
                         Function(current As StringBuilder, row As DataRow) current.AppendFormat(",{0}", row("bereich"))).ToString.Substring(1), .dienst = e.Group.Aggregate(New StringBuilder(),
                         Function(current As StringBuilder, row As DataRow) current.AppendFormat(",{0}", row("ZUDST"))).ToString.Substring(1)})
                ' Each group becomes one row. All values are taken from the group's first row, and
                ' only the area and office lists come from the whole group.
                For Each item In grouped
                    Dim newRow As DataRow = newDT.NewRow()
                    newRow.ItemArray = CType(item.rows(0), DataRow).ItemArray
                    ' Duplicates come from the join. Two offices with the same area A give "A,A",
                    ' and Distinct turns that into "A". A null area appends an empty entry, so
                    ' ",A," becomes "A," after Substring. TrimEnd then drops the trailing comma.
                    newRow("bereich") = String.Join(",", item.bereiche.Split(","c).Distinct()).TrimEnd(","c)
                    newRow("zudst") = String.Join(",", item.dienst.Split(","c).Distinct()).TrimEnd(","c)
                    newDT.Rows.Add(newRow)
                Next
                ' erlaubt suche über alle felder
                Dim filter As String = ""
                ' String columns use a LIKE match with wildcards on both sides; quotes are doubled
                ' and brackets and wildcards in the text put in brackets. Numeric columns are
                ' compared only when the text is numeric.
                If Not FilterText = String.Empty Then
                    Dim LikeText As String = Utils.EscapeLike(FilterText)
                    For Each col As DataColumn In newDT.Columns
                        If col.DataType Is GetType(String) Then
                            ' Every string column is searched, including PNRDV and the aggregated
                            ' area list.
                            filter &= col.ColumnName & " Like '*" & LikeText & "*' OR "
                        ElseIf IsNumeric(FilterText) Then
                            ' Numeric columns need an exact match. The text "12" matches ID = 12,
                            ' and any string containing "12".
                            filter &= col.ColumnName & " = " & FilterText & " OR "
                        End If
                    Next
                    ' Removes the last "OR " but keeps the space before it. For example, "A Like
                    ' '*x*' OR " becomes "A Like '*x*' ".
                    filter = filter.Substring(0, filter.Length - 3)
                End If
                ' CurrentRows hides rows marked as deleted, so mnuDelete_Click's Row.Delete
                ' removes the person from the list without a reload.
                Dim dv As DataView = New DataView(newDT, filter, "IPA_ORGBEZ, IDENT", DataViewRowState.CurrentRows)

                Dim b As System.Windows.Data.Binding = New System.Windows.Data.Binding()
				b.Source = dv
				' Each fill replaces the ItemsSource. Setting index 0 raises SelectionChanged,
				' which loads the first person into the detail control.
				lstPersons.SetBinding(ItemsControl.ItemsSourceProperty, b)

				If lstPersons.Items.Count > 0 Then
					lstPersons.SelectedIndex = 0
					lstPersons.ScrollIntoView(lstPersons.SelectedItem)
				End If

				' The count is taken from the filtered view, not from all loaded persons.
				tbCount.Text = "Anzahl der Elemente: " & CStr(dv.Count)

			End If
		Catch ex As Exception
			LogHandler.ShowError(GetType(ucSYBERA), "Fehler beim Laden der Personen " & vbNewLine & ex.Message, ex)
		End Try

	End Sub

    ''' <summary>
    ''' Passes the selected row view and the data source to the detail control. An empty selection
    ''' clears it. Errors here are ignored, and the list keeps working.
    ''' </summary>
    Private Sub lstPersons_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lstPersons.SelectionChanged
        Try
            If e.AddedItems.Count > 0 Then
                Dim dv As System.Data.DataRowView
                dv = CType(e.AddedItems(0), System.Data.DataRowView)
                m_Detail.LoadElement(dv, m_ds)
            Else
                m_Detail.ClearElement()
            End If
        Catch ex As Exception
            'Nix zu tun
        End Try
    End Sub

    ''' <summary>
    ''' Only records the time. OnTimer runs the search after the pause.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
		m_LastKeyTime = Now
    End Sub

	Private Sub cmdStartSearch_Click(sender As Object, e As RoutedEventArgs) Handles cmdStartSearch.Click
		FillList(txtSearch.Text)
	End Sub

	''' <summary>
	''' Example: a key pressed at 0 ms and ticks at 150, 400 and 650 ms. The 400 ms tick sees 400 ms
	''' have passed, clears the time and searches once. The 650 ms tick then does nothing.
	''' </summary>
	Private Sub OnTimer(sender As Object, e As EventArgs)
		If m_LastKeyTime.HasValue Then
			If (Now - m_LastKeyTime.Value).TotalMilliseconds >= 200 Then
				m_LastKeyTime = Nothing
				FillList(txtSearch.Text)
			End If

		End If
    End Sub

    ''' <summary>
    ''' A right click opens the search popup. Closing the popup with its button runs the search
    ''' again.
    ''' </summary>
    Private Sub cmdStartSearch_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdStartSearch.MouseDown
        If e.RightButton = MouseButtonState.Pressed Then
            popSearch.IsOpen = True
        End If
    End Sub

    Private Sub cmdClosePop_Click(sender As Object, e As RoutedEventArgs)
        popSearch.IsOpen = False
        FillList(txtSearch.Text)
    End Sub

    ''' <summary>
    ''' Reloads IDENT, ORGBEZ and DSTNRK for the selected person from the master table into the list
    ''' row, then stores ORGBEZ and DSTNRK in T_SYBERA_PERSONEN. If no master record matches,
    ''' nothing changes and no message appears.
    ''' </summary>
    Private Sub mnuRefreshIPA_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dv As DataRowView = CType(lstPersons.SelectedItem, DataRowView)
            ' SqlLiteral quotes both keys, for example PNR='0001234'.
            Dim dt As DataTable = m_ds.RunQuery("SELECT * FROM T_FMS_PERSON WHERE PNR=" & SqlLiteral(dv.Item("IPA_PNR")) & " AND DVERNR=" & SqlLiteral(dv.Item("IPA_DVERNR")))
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                dv.Item("IDENT") = Trim(CType(dr.Item("IDENT"), String))
                dv.Item("IPA_ORGBEZ") = Trim(CType(dr.Item("ORGBEZ"), String))
                dv.Item("DSTNRK") = Trim(CType(dr.Item("DSTNRK"), String))
                ' AcceptChanges leaves the row unmodified in the view. The Diff column keeps its
                ' old value until the next FillList.
                dv.Row.AcceptChanges()

                ' VB array bounds are inclusive, so (2) holds three parameters, 0 through 2.
                Dim updParams(2) As DbParameter
                updParams(0) = m_ds.GetNewParameter("orgbez", dv.Item("IPA_ORGBEZ"))
                updParams(1) = m_ds.GetNewParameter("dstnrk", dv.Item("DSTNRK"))
                updParams(2) = m_ds.GetNewParameter("id", dv.Item("ID"))
                m_ds.ExcecuteNonQuery("UPDATE T_SYBERA_PERSONEN SET IPA_ORGBEZ=@orgbez, IPA_DSTNRK=@dstnrk WHERE ID=@id", updParams)
                MsgBox("Person wurde erfolgreich aktualisiert!", MsgBoxStyle.Information, "Personaldaten aktualisieren...")
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucSYBERA), "Fehler beim Aktualisieren der Person " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub mnuDelete_Click(sender As Object, e As RoutedEventArgs)
        Try
            If MsgBox("Wollen Sie diese Person wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Person löschen...") = MsgBoxResult.Yes Then
                ' The selected row is read only after the user confirms.
                Dim dv As DataRowView = CType(lstPersons.SelectedItem, DataRowView)

                ' The offices must be deleted before their link rows, because the subquery finds
                ' them through T_SYBERA_ZUW_DIENSTSTELLEN. The person row goes last.
                ' All four run in one transaction, which the Catch rolls back.
                m_ds.BeginTransaction()
                m_ds.RunQuery("DELETE FROM T_SYBERA_DIENSTSTELLEN WHERE ID IN ( SELECT DSTNRK_ID FROM T_SYBERA_ZUW_DIENSTSTELLEN WHERE PERS_ID=" & dv.Item("ID") & ")")
                m_ds.RunQuery("DELETE FROM T_SYBERA_ZUW_DIENSTSTELLEN WHERE PERS_ID=" & dv.Item("ID"))
                m_ds.RunQuery("DELETE FROM T_SYBERA_ZUW_BEREICHE WHERE PERS_ID=" & dv.Item("ID"))
                m_ds.RunQuery("DELETE FROM T_SYBERA_PERSONEN WHERE ID=" & dv.Item("ID"))
                m_ds.CommitTransaction()

                ' The list row is marked deleted only after the commit, and the view's CurrentRows
                ' filter then hides it.
                dv.Row.Delete()
                MsgBox("Person wurde erfolgreich gelöscht!", MsgBoxStyle.Information, "Person löschen...")
            End If
        Catch ex As Exception
            m_ds.RollbackTransaction()
            LogHandler.ShowError(GetType(ucSYBERA), "Fehler beim Löschen der Person " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the copy dialog modally for the selected person's ID, then refills the list, whatever
    ''' the dialog's result. Errors, such as having no selection, are ignored.
    ''' </summary>
    Private Sub mnuCopy_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dv As DataRowView = CType(lstPersons.SelectedItem, DataRowView)
            Dim f As FCopyPerson = New FCopyPerson(m_ds, CType(dv.Item("ID"), String))
            f.StartPosition = Forms.FormStartPosition.CenterParent
            f.ShowDialog()

            FillList(txtSearch.Text)
        Catch ex As Exception
            'Nichts tun...
        End Try
    End Sub

    Private Sub OnRequestUpdate(sender As Object, e As EventArgs)
        FillList(txtSearch.Text)
    End Sub

    ''' <summary>
    ''' Wraps the value in single quotes and doubles any inside it, so O'Neil becomes 'O''Neil'.
    ''' Nothing becomes ''.
    ''' </summary>
    Private Shared Function SqlLiteral(value As Object) As String
        Return "'" & Convert.ToString(value).Replace("'", "''") & "'"
    End Function

#Region "Print"

    ''' <summary>
    ''' Opens the report window on screen with the "Übersicht" report, then locks the report choice
    ''' and status controls. The data handler is attached before RunReport, so the report can
    ''' receive the list's rows.
    ''' </summary>
    Private Sub cmdPrintList_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim PfadReports As String = PlugInLib.PlugInManager.ReportsPath
            Dim currUser As String = LROOESecurityProvider.CurrentUser.Name
            Dim f As New BLL.LROOE.FReports(PfadReports, "SYBERA", {"000000-000"}, m_ds.Connection, "", currUser, BLL.LROOE.ReportWindowStyle.AnwenderEntscheidung, BLL.LROOE.EnumReportAusgabe.Screen)
            AddHandler f.UpdateReportDataSetEvent, AddressOf OnUpdateReportDataSet
            f.Show()
            f.SelectedReport = "Übersicht"
            f.RunReport()
            f.SetEnabledReportsAuswahl(False)
            f.SetEnabledStatusAll(False)
        Catch ex As Exception
            MsgBox("Fehler beim öffnen des Berichts." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    ''' <summary>
    ''' Gives the report a flat table built from the list's current DataView. The report therefore
    ''' shows the same filtered, sorted persons in the same order as the list. If the list has no
    ''' DataView yet, e.UpdatedData is left unchanged.
    ''' </summary>
    Private Sub OnUpdateReportDataSet(sender As System.Object, e As ISH.BLL.LROOE.UpdateReportDataSetEventArgs)
        If lstPersons.ItemsSource IsNot Nothing AndAlso TypeOf lstPersons.ItemsSource Is DataView Then
            Dim dv As DataView = CType(lstPersons.ItemsSource, DataView)
            Dim dt As DataTable = New DataTable()
            dt.Columns.Add("PNR", GetType(String))
            dt.Columns.Add("NAME", GetType(String))
            dt.Columns.Add("DSTNRK", GetType(String))
            dt.Columns.Add("DIENSTSTELLE", GetType(String))
            dt.Columns.Add("DIENSTSTELLE_ZU", GetType(String))
            dt.Columns.Add("DIENSTSTELLE_GEM", GetType(String))
            dt.Columns.Add("BEREICH", GetType(String))
            dt.Columns.Add("TELNR", GetType(String))
            dt.Columns.Add("HANDY", GetType(String))
            dt.Columns.Add("EMAIL", GetType(String))
            For Each dr As DataRowView In dv
                Dim newRow As DataRow = dt.NewRow()
                newRow("PNR") = dr.Item("IPA_PNR")
                newRow("NAME") = dr.Item("IDENT")
                newRow("DSTNRK") = dr.Item("IPA_DSTNRK")
                newRow("DIENSTSTELLE") = dr.Item("IPA_ORGBEZ")
                newRow("DIENSTSTELLE_ZU") = dr.Item("DST_ZUSATZ")
                newRow("DIENSTSTELLE_GEM") = dr.Item("DST_GEMELDET")
                newRow("BEREICH") = dr.Item("BEREICH")
                newRow("TELNR") = dr.Item("HAUPTNR")
                newRow("HANDY") = dr.Item("HANDY")
                newRow("EMAIL") = dr.Item("EMAIL")
                dt.Rows.Add(newRow)
            Next
            e.UpdatedData = dt
        End If
    End Sub

#End Region

#Region "SYBERA Verwaltung"

    ''' <summary>
    ''' A plain click opens the button's context menu, where the area selector and its edit action
    ''' are.
    ''' </summary>
    Private Sub Verwaltung_Click(sender As Object, e As RoutedEventArgs)
        Me.btSYBERAVerwaltung.ContextMenu.IsOpen = True
	End Sub

    ''' <summary>
    ''' Replaces the members of the chosen area. It reads the area's current members as the
    ''' selector's starting list. After OK, it deletes all links of the area and inserts one link
    ''' for each chosen master record, creating missing SYBERA person rows along the way. Every
    ''' write happens in one transaction.
    ''' </summary>
    Private Sub btSYBERAVerwaltungBearbeiten_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim selectedValue = btSYBERAVerwaltung_Bereiche.SelectedValue

			Dim BereichID As String = ""
			' A LIKE without wildcards matches the area name as a whole. If several areas match,
			' the loop keeps the last ID and its member query.
			Dim SQL = "Select ID from t_sybera_bereiche" & vbCrLf & "                    where name like " & SqlLiteral(selectedValue)
			Dim rows As DataTable = m_ds.RunQuery(SQL)
			For Each row As DataRow In rows.Rows
				BereichID = CStr(row("ID"))
				SQL = "select pers.IPA_PNR, ps.IDENT  from T_SYBERA_ZUW_BEREICHE ber" & vbCrLf &
				      "                left join T_SYBERA_PERSONEN PERS on PERS.id = ber.PERS_ID" & vbCrLf &
				      vbTab & vbTab & vbTab & vbTab & "left join T_FMS_Person ps on ps.PNR = PERS.IPA_PNR and ps.DVERNR = PERS.IPA_DVERNR" & vbCrLf &
				      "                where BER_ID = " & BereichID
			Next
			' Current member PNRs are joined with semicolons, for example "0001234;0005678", which
			' is the form the selector receives and returns.
			Dim pnrstring As String = ""
			Dim dt As DataTable = m_ds.RunQuery(SQL)
			For Each row In dt.Rows
				If pnrstring <> "" Then
					pnrstring = pnrstring & ";" & row("IPA_pnr")
				Else
					pnrstring = pnrstring & row("IPA_pnr")
				End If
            Next

            Dim selector As BLL.Persons.PersonSelector = New BLL.Persons.PersonSelector(pnrstring, 100, m_ds, ISH.BLL.Persons.PersonSelector.FormContent.AlleAnzeigen, ISH.BLL.Persons.PersonSelector.FormInitialState.Suchen, ISH.BLL.Persons.PersonSelector.ExternalActions.API, Nothing)
            If selector.ShowSelector(Nothing) = Forms.DialogResult.OK Then
                Dim pnrs() As String
                ' Each returned PNR is quoted for the IN list, so "1;2" becomes '1','2'.
                pnrs = selector.PNRs.Split(";"c)
                Dim pnrstringlist As String = ""
				For index As Integer = 0 To pnrs.Length - 1
					If pnrstringlist <> "" Then
						pnrstringlist = pnrstringlist + "," + SqlLiteral(pnrs(index))
					Else
						pnrstringlist = pnrstringlist + SqlLiteral(pnrs(index))
					End If
                Next
				' From here on, every write shares one transaction, which the Catch rolls back.
				m_ds.BeginTransaction()
				' Deleting all old links first means the chosen set replaces the membership
				' instead of adding to it.
				SQL = "Delete T_SYBERA_ZUW_BEREICHE where ber_id = @berid"
				Dim delParams(0) As DbParameter
				delParams(0) = m_ds.GetNewParameter("berid", BereichID)
				m_ds.ExcecuteNonQuery(SQL, delParams)
                ' Link IDs are numbered by hand from the current maximum. With a maximum of 41,
                ' the new links get 42, 43 and so on. An empty table yields null, so numbering
                ' starts at 1.
                SQL = "Select max(ID) as ID from T_SYBERA_ZUW_BEREICHE"
                Dim dtbereichid As DataTable = m_ds.RunQuery(SQL)
                Dim i As Integer = 0
                For Each row As DataRow In dtbereichid.Rows
                    If Not IsDBNull(row("ID")) Then i = CInt(row("ID"))
                Next
                i = i + 1
                SQL = "select ID,pers.PNR,dvernr,orgbez from T_FMS_Person pers" & vbCrLf
                ' The left join returns persons not yet in T_SYBERA_PERSONEN with an empty ID, so
                ' they are created below.
                SQL = SQL & "Left join T_SYBERA_PERSONEN sybera on sybera.IPA_PNR = pers.PNR and sybera.IPA_DVERNR = pers.DVERNR" & vbCrLf
                ' Rows come from the master table, so a PNR with several DVERNR values gives
                ' several rows, and each row gets its own link.
                SQL = SQL & ("where pers.pnr in (" & pnrstringlist & ")")

                Dim dtpers As DataTable = m_ds.RunQuery(SQL)
                For Each row As System.Data.DataRow In dtpers.Rows
                    ' Persons without a SYBERA row get one here. The new ID is written back into
                    ' the row so the link insert below can use it.
                    If (IsDBNull(row.Item("ID")) OrElse row.Item("ID").ToString() = String.Empty) Then
                        Dim personid As String = CStr(Utils.GetLastId("ID", "T_SYBERA_PERSONEN", m_ds))
                        SQL = "INSERT INTO T_SYBERA_PERSONEN (ID,IPA_PNR,IPA_DVERNR,IPA_ORGBEZ) VALUES (@id,@pnr,@dvernr,@orgbez)"
                        Dim params(3) As DbParameter
                        params(0) = m_ds.GetNewParameter("id", personid)
                        params(1) = m_ds.GetNewParameter("pnr", row.Item("pnr"))
                        params(2) = m_ds.GetNewParameter("dvernr", row("dvernr"))
                        ' ORGBEZ is trimmed, matching the rtrim in FillList's comparison, so a new
                        ' person starts with Diff 0.
                        params(3) = m_ds.GetNewParameter("orgbez", Trim(CStr(row("ORGBEZ"))))
                        m_ds.ExcecuteNonQuery(SQL, params)
                        row.Item("ID") = personid
                    End If
                    SQL = "Insert Into T_SYBERA_ZUW_BEREICHE(ID,Ber_ID,Pers_ID) VALUES(@id,@berid,@persid)"
                    Dim zuwParams(2) As DbParameter
                    zuwParams(0) = m_ds.GetNewParameter("id", CStr(i))
                    zuwParams(1) = m_ds.GetNewParameter("berid", BereichID)
                    zuwParams(2) = m_ds.GetNewParameter("persid", row.Item("ID"))
                    m_ds.ExcecuteNonQuery(SQL, zuwParams)
                    i = i + 1
                Next
                m_ds.CommitTransaction()
            End If
        Catch ex As Exception
            m_ds.RollbackTransaction()
            LogHandler.ShowError(GetType(ucSYBERA), ("Fehler beim Zuweisen der Person " & vbNewLine & ex.Message), ex)
		End Try

	End Sub

#End Region

End Class
