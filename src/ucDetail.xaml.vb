Imports System.Windows.Threading
Imports System.ComponentModel
Imports ISH.BLL.Persons
Imports Secure.Interface
Imports System.Windows.Media.Imaging
Imports System.IO
Imports ISH.BLL.LROOE
Imports ISH.BLL.Documents
Imports ISH.BLL
Imports ISH.BLL.Dstnrk
Imports ISH.Escalation
Imports WeifenLuo.WinFormsUI.Docking
Public Class ucDetail

    Public Event NewPersonBegin(ByVal sender As Object, ByVal e As EventArgs)
    Public Event NewPersonEnd(ByVal sender As Object, ByVal e As NewPersonEventArgs)
    Public Event RequestUpdate(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Starts True, so until the host sets RW to False, imgChangePers_MouseUp ignores clicks and
    ''' FBereiche and FDst open with the read-only flag.
    ''' </summary>
    Private m_ReadOnly As Boolean = True
    ''' <summary>
    ''' Reads and writes the read-only flag itself. Setting True disables cmdBereiche, cmdZuDST,
    ''' cmdNewPers and cmdLoadNewUnter, and setting False enables them.
    ''' </summary>
    Public Property RW() As Boolean
        Get
            Return m_ReadOnly
        End Get
        Set(ByVal Value As Boolean)
            m_ReadOnly = Value
            Me.cmdBereiche.IsEnabled = Not Value
            Me.cmdZuDST.IsEnabled = Not Value
            Me.cmdNewPers.IsEnabled = Not Value
            Me.cmdLoadNewUnter.IsEnabled = Not Value
        End Set
    End Property

    ''' <summary>
    ''' The person being shown. Its ID, IPA_PNR and IPA_DVERNR feed every query below, and
    ''' UpdateElement and imgChangePers_MouseUp overwrite its underlying DataRow in place.
    ''' </summary>
    Private m_Row As DataRowView
    Private m_ds As ISH.XMLStructure.ISHDataSource

    ''' <summary>
    ''' Filled from the person selector and written by SavePersChanges. LoadElementTick clears both,
    ''' so cmdSavePers_Click does nothing until a person has been picked for the current row.
    ''' </summary>
    Private m_SelectedPNR As String
    Private m_SelectedDVERNR As String

    ''' <summary>
    ''' Holds the PNR and DVERNR the row had before the first person change since the last load.
    ''' LoadElementTick resets them.
    ''' </summary>
    Private m_OldPNR As String
    Private m_OldDVERNR As String

    ''' <summary>
    ''' Worker for the document-server signature request. DoWork polls for the job, ProgressChanged
    ''' moves prgDoc, and RunWorkerCompleted shows the image or an error.
    ''' </summary>
    Private m_bg As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' A WinForms timer that delays and coalesces loading. LoadElement restarts it, so several
    ''' quick calls lead to a single LoadElementTick.
    ''' </summary>
    Private m_Timer As New System.Windows.Forms.Timer
    Private m_PlugInManager As ISH.PlugInLib.PlugInManager

    ''' <summary>
    ''' Wires the worker and timer handlers once per control instance.
    ''' </summary>
    Public Sub New(ByVal pluginManager As ISH.PlugInLib.PlugInManager)
        ' Dieser Aufruf ist erforderlich.
        Me.InitializeComponent()

        m_PlugInManager = pluginManager

        m_bg.WorkerSupportsCancellation = True
        AddHandler m_bg.DoWork, AddressOf Me.DocumentOpenAsync
        AddHandler m_bg.ProgressChanged, AddressOf Me.DocumentReportProgress
        AddHandler m_bg.RunWorkerCompleted, AddressOf Me.DocumentOpenCompleted

        ' The interval is in milliseconds. It starts disabled, so no tick fires before LoadElement
        ' has stored a row.
        m_Timer.Interval = 400
        m_Timer.Enabled = False
        AddHandler m_Timer.Tick, AddressOf Me.LoadElementTick
    End Sub

    ''' <summary>
    ''' Stores the row and data source and fills both cost-center views at once. The grid binding,
    ''' signature and contact data wait for the timer tick. Its own exceptions are swallowed, and
    ''' both Kostenstelle loaders catch and report their own errors.
    ''' </summary>
    Public Sub LoadElement(ByVal drv As DataRowView, ByVal ds As ISH.XMLStructure.ISHDataSource)
        Try
            m_Row = drv
            m_ds = ds
            Me.LoadComboKostenstelle()
            LoadKostenstelle()
            ' Stop followed by Start restarts the countdown from zero. For example, three calls
            ' 100 ms apart produce one tick 400 ms after the third call.
            m_Timer.Stop()
            m_Timer.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unbinds both grids and clears the signature image and error text. m_Row and the cost-center
    ''' lists are left as they are.
    ''' </summary>
    Public Sub ClearElement()
        Me.grdContact.DataContext = Nothing
        Me.grdPers.DataContext = Nothing
        imgUnterschrift.Source = Nothing
        Me.lblImgError.Text = ""
    End Sub

    ''' <summary>
    ''' Stopping first makes the tick fire once per LoadElement. After that, the person grid is
    ''' bound, the change state is reset, and the signature, contact data and assigned cost centers
    ''' are loaded synchronously on the UI thread.
    ''' </summary>
    Private Sub LoadElementTick(ByVal sender As Object, ByVal e As EventArgs)
        m_Timer.Stop()

        Me.grdPers.DataContext = m_Row
        Me.UpdateLayout()

        ' With these cleared, cmdSavePers_Click finds no pending selection, and
        ' imgChangePers_MouseUp records the row's current PNR as the old one on its first change.
        m_OldPNR = String.Empty
        m_OldDVERNR = String.Empty

        m_SelectedPNR = String.Empty
        m_SelectedDVERNR = String.Empty


        OpenDocument()

        LoadContactData()

        LoadKostenstelle()

    End Sub

    ''' <summary>
    ''' Reloads the person after a change. The joins yield one row for every combination of area and
    ''' service office, and these are merged into one row per PNR and DVERNR with comma-separated
    ''' bereich and ZUDST lists. The first merged row is then copied into m_Row.
    ''' </summary>
    Private Sub UpdateElement()
        Try
            Dim SQL As String


            SQL = "select t_sybera_personen.*, t_sybera_personen.IPA_DSTNRK as DSTNRK,rtrim(t_fms_person.ident) as IDENT, rtrim(t_fms_person.orgbez) as orgbez,"
            SQL &= vbNewLine
            ' Diff is 1 when the stored org name differs from the trimmed org name in
            ' t_fms_person.
            SQL &= "case when t_sybera_personen.ipa_orgbez <> rtrim(t_fms_person.orgbez) THEN 1 ELSE 0 end as Diff,"
            SQL &= vbNewLine
            SQL &= "t_sybera_bereiche.name as bereich, t_sybera_dienststellen.orgbez as ZUDST"
            SQL &= vbNewLine
            SQL &= ",t_fms_person.ABWBIS,t_fms_person.AUSDAT,t_fms_person.PENSDT,t_fms_person.perstype"
            SQL &= vbNewLine
            SQL &= "from t_sybera_personen"
            SQL &= vbNewLine
            ' Inner join: if no t_fms_person row matches PNR and DVERNR, the query returns nothing
            ' and m_Row stays unchanged.
            SQL &= "inner join t_fms_person on t_sybera_personen.ipa_pnr=t_fms_person.pnr and t_sybera_personen.ipa_dvernr=t_fms_person.dvernr"
            SQL &= vbNewLine

            ' Each left join multiplies rows. For example, 2 areas and 3 service offices give 6
            ' rows, which the loop below folds back together.
            SQL &= "left join t_sybera_zuw_bereiche on t_sybera_personen.id = t_sybera_zuw_bereiche.pers_id"
            SQL &= vbNewLine
            SQL &= "left join t_sybera_bereiche on t_sybera_zuw_bereiche.ber_id=t_sybera_bereiche.id"
            SQL &= vbNewLine
            SQL &= "left join t_sybera_zuw_dienststellen on t_sybera_personen.id = t_sybera_zuw_dienststellen.pers_id"
            SQL &= vbNewLine
            SQL &= "left join t_sybera_dienststellen on t_sybera_zuw_dienststellen.dstnrk_id=t_sybera_dienststellen.id"
            SQL &= vbNewLine

            SQL &= "where t_sybera_personen.id=@id"
            SQL &= vbNewLine
            ' Rows of the same PNR and DVERNR must be adjacent, because the loop detects a group
            ' boundary only by comparing each row with the previous group key.
            SQL &= "order by t_sybera_personen.ipa_pnr,t_sybera_personen.ipa_dvernr,t_sybera_bereiche.name"
            SQL &= vbNewLine


            Dim dt As DataTable = m_ds.RunQuery(SQL, New Common.DbParameter() {m_ds.GetNewParameter("id", m_Row("ID"))})

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' Expression column added before Clone so dtTemp has the same schema. It is
                ' removed again before the copy into m_Row.
                dt.Columns.Add("PNRDV", GetType(String), "IPA_PNR + '-' + IPA_DVERNR")

                ' Same columns as dt, no rows. It receives one merged row per group.
                Dim dtTemp As DataTable = dt.Clone
                ' The group key joins PNR and DVERNR with no separator. itemOld keeps the values
                ' of the group's first row as the template for the merged row.
                Dim pnrdvOld As String = dt.Rows(0).Item("IPA_PNR") & dt.Rows(0).Item("IPA_DVERNR")
                Dim itemOld As Object() = dt.Rows(0).ItemArray
                Dim bereich As String = ""
                Dim zudst As String = ""

                For Each row As DataRow In dt.Rows
                    Dim pnrdv As String = row("IPA_PNR") & row("IPA_DVERNR")

                    ' Inside a group, every row except the last only adds to the lists.
                    If pnrdv = pnrdvOld AndAlso Not row.Equals(dt.Rows(dt.Rows.Count - 1)) Then
                        ' The leading ", " on the list and the trailing "," on the value make this
                        ' a whole-entry match. With bereich "A, B, ", the value "B" finds ", B,"
                        ' and is skipped, while "AB" would not falsely match "B".
                        If Not (", " & bereich).Contains(", " & row("bereich") & ",") Then
                            bereich &= row("bereich") & ", "
                        End If
                        ' Empty ZUDST values are never added, so a person without service offices
                        ' ends with an empty list and keeps the template's ZUDST.
                        If row("zudst").ToString.Length > 0 AndAlso Not (", " & zudst).Contains(", " & row("ZUDST") & ",") Then
                            zudst &= row("ZUDST") & ", "
                        End If
                    Else
                        ' The last row is added to the current lists before the merged row is
                        ' written.
                        If row.Equals(dt.Rows(dt.Rows.Count - 1)) Then
                            If Not (", " & bereich).Contains(", " & row("bereich") & ",") Then
                                bereich &= row("bereich") & ", "
                            End If
                            If row("zudst").ToString.Length > 0 AndAlso Not (", " & zudst).Contains(", " & row("ZUDST") & ",") Then
                                zudst &= row("ZUDST") & ", "
                            End If
                        End If
                        ' The merged row takes the template values and then replaces bereich and
                        ' ZUDST with the joined lists, trimming the final ", ". For example, "A,
                        ' B, " becomes "A, B".
                        Dim r As DataRow = dtTemp.NewRow
                        r.ItemArray = itemOld

                        If bereich.Length > 0 Then
                            r("bereich") = bereich.Substring(0, bereich.Length - 2)
                        End If
                        If zudst.Length > 0 Then
                            r("ZUDST") = zudst.Substring(0, zudst.Length - 2)
                        End If

                        dtTemp.Rows.Add(r)
                        ' The current row opens the next group: it becomes the template, and its
                        ' own area and office seed the new lists.
                        pnrdvOld = pnrdv
                        itemOld = row.ItemArray
                        bereich = ""
                        zudst = ""
                        If Not bereich.Contains(row("bereich") & ",") Then
                            bereich &= row("bereich") & ", "
                        End If
                        If row("zudst").ToString.Length > 0 AndAlso Not zudst.Contains(row("ZUDST") & ",") Then
                            zudst &= row("ZUDST") & ", "
                        End If

                    End If
                Next

                dtTemp.Columns.Remove("PNRDV")
                ' Only the first merged row is copied into m_Row. AcceptChanges on the whole table
                ' marks every row of that table as unchanged, so the reload does not show up as
                ' pending edits.
                m_Row.Row.ItemArray = dtTemp.Rows(0).ItemArray
                m_Row.Row.Table.AcceptChanges()
            End If
        Catch ex As Exception
            ' On failure the error is shown and m_Row keeps its previous values.
            ISH.LogHandler.ShowError(GetType(ucDetail), "Fehler beim Laden der Person " & vbNewLine & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the contact grid from the first staff-directory row whose id matches the PNR. The
    ''' HauptNr and Fax columns join the main-number label with the extension or fax using +, so on
    ''' SQL Server's default settings a NULL part makes the whole column NULL.
    ''' </summary>
    Private Sub LoadContactData()
        Try
            Dim SQL As String = "select hauptnrbez + ' / ' + Klappe as HauptNr, hauptnrbez + ' / ' + fax as Fax ," & vbNewLine
            SQL &= "Handy, Zimmer, Adresse, Email" & vbNewLine
            SQL &= "from T_telvz_vwMitarbeiterErw" & vbNewLine
            ' The numeric id is left-padded to 7 characters. For example, id 4711 gives
            ' '00000004711', and Right(…, 7) gives '0004711', so it only matches a PNR stored in
            ' that zero-padded form.
            SQL &= "where Right('0000000' + convert(nvarchar,id),7)=@pnr" & vbNewLine
            Dim dt As DataTable = m_ds.RunQuery(SQL, New Common.DbParameter() {m_ds.GetNewParameter("pnr", m_Row("IPA_PNR"))})

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                grdContact.DataContext = dt.DefaultView.Item(0)
            Else
                ' No match clears the contact grid, and a query error below clears it too, so
                ' contact data from the previous person never stays shown.
                grdContact.DataContext = Nothing
            End If
        Catch ex As Exception
            grdContact.DataContext = Nothing
            ISH.LogHandler.ShowError(GetType(ucDetail), "Fehler beim Laden der Kontaktdaten " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists every cost center by name, with a "name (ID)" display column, as the choices for
    ''' assigning.
    ''' </summary>
    Private Sub LoadComboKostenstelle()
        Try
            Dim SQL As String
            SQL = "select *, name + ' (' + ID + ')' as NameMitID from t_kosten order by name"
            Dim dtKostenstelle = m_ds.RunQuery(SQL)
            cbKostenstelle.ItemsSource = dtKostenstelle.DefaultView
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ucDetail), "Fehler beim Laden der Kostenstelle " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the cost centers assigned to the current person ID. The left join keeps assignments
    ''' whose cost center is missing in t_kosten, and for those NameMitID is NULL. LoadElement,
    ''' LoadElementTick and both assignment changes call it.
    ''' </summary>
    Private Sub LoadKostenstelle()
        Try
            Dim SQL As String
            SQL = "select kpers.*, kost.name + ' (' + kost.ID + ')' as NameMitID from T_SYBERA_ZUW_PERS_KOSTEN  kpers" & vbNewLine
            SQL &= "Left join t_kosten kost on kost.id = kpers.KOSTEN_ID where kpers.refpersid=@refpersid" & vbNewLine
            SQL &= "order by kost.name" & vbNewLine
            Dim dtKostenstelle = m_ds.RunQuery(SQL, New Common.DbParameter() {m_ds.GetNewParameter("refpersid", m_Row("id"))})
            dgKostenstellen.ItemsSource = dtKostenstelle.DefaultView
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ucDetail), "Fehler beim Laden der Kostenstelle " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the selected cost center to the person. It first checks for an existing pair so the
    ''' same assignment is never inserted twice. The assigned list is reloaded whether or not a row
    ''' was inserted.
    ''' </summary>
    Private Sub KostenstelleZuweisen()
        Try
            If cbKostenstelle.SelectedValue <> String.Empty Then
                Dim SQL As String
                SQL = "select * from T_SYBERA_ZUW_PERS_KOSTEN" & vbNewLine
                SQL &= "where refpersid =@refpersid" & vbNewLine
                SQL &= "and kosten_id=@kosten_id"
                Dim db = m_ds.RunQuery(SQL, New Common.DbParameter() {m_ds.GetNewParameter("refpersid", m_Row("id")), m_ds.GetNewParameter("kosten_id", cbKostenstelle.SelectedValue)})
                If db.Rows.Count = 0 Then
                    Dim iUp As New InsertUpateManager(m_ds, "T_SYBERA_ZUW_PERS_KOSTEN")
                    iUp.AddDataParameter("kosten_id", cbKostenstelle.SelectedValue)
                    iUp.AddDataParameter("refpersid", m_Row("ID"))
                    iUp.PerformInsert()
                    MsgBox("Die Kostenstelle wurde erfolgreich hinzugefügt", MsgBoxStyle.Information)
                Else
                    MsgBox("Die Kostenstelle wurde bereits hinzugefügt!", MsgBoxStyle.Information)
                End If
                LoadKostenstelle()
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ucDetail), "Fehler beim Speichern der Daten " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' After a Yes confirmation, deletes the assignment matching the person ID and the kosten_id
    ''' read from the grid's selected value, then reloads the list. Errors are reported as a save
    ''' error.
    ''' </summary>
    Private Sub DeleteKostenstelleZuweisung()
        Try
            If MsgBox("Wollen Sie die Zuweisung wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim SQL As String
                SQL = "delete from T_SYBERA_ZUW_PERS_KOSTEN" & vbNewLine
                SQL &= "where refpersid =@refpersid" & vbNewLine
                SQL &= "and kosten_id=@kosten_id"
                m_ds.ExcecuteNonQuery(SQL, New Common.DbParameter() {m_ds.GetNewParameter("refpersid", m_Row("id")), m_ds.GetNewParameter("kosten_id", dgKostenstellen.SelectedValue("kosten_id"))})
                MsgBox("Die Kostenstellenzuweisung wurde erfolgreich entfernt", MsgBoxStyle.Information)


                LoadKostenstelle()
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ucDetail), "Fehler beim Speichern der Daten " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first stored document with the configured category and WID whose rkv_id is the
    ''' PNR, resolves its path, and loads it as the signature image. With no document the image is
    ''' cleared. Any failure is swallowed, for example a path that is not an absolute URI, in which
    ''' case the previous image stays.
    ''' </summary>
    Private Sub OpenDocument()
        Try
            Dim SQL As String = "select * from t_doc_ext where categoryid=" & SYBERAMain.DOC_CAT & " and wid=" & SYBERAMain.Doc_WID & " and rkv_id=@rkv_id"

            Dim dtDoc As DataTable = m_ds.RunQuery(SQL, New Common.DbParameter() {m_ds.GetNewParameter("rkv_id", m_Row("ipa_pnr"))})
            Dim row As DataRow = Nothing
            If dtDoc IsNot Nothing AndAlso dtDoc.Rows.Count > 0 Then
                row = dtDoc.Rows(0)
            End If

            If Not row Is Nothing Then
                Dim path As String = DocumentHelper.GetImageFromDatabaseDocument(m_ds, CInt(row("docid")), "Pfad")
                Dim b As New BitmapImage(New Uri(path, UriKind.Absolute))
                imgUnterschrift.Source = b
            Else
                imgUnterschrift.Source = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It writes a CopySource job for "&lt;PNR&gt;.jpg" from the
    ''' signature folder into the document-server job folder, then polls the verify folder every 400
    ''' ms for the job file. e.Result is an Integer poll count on timeout and the DocJob otherwise,
    ''' and DocumentOpenCompleted branches on that type.
    ''' </summary>
    Private Sub DocumentOpenAsync(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Try
            Dim tempImgPath As String = Path.Combine(ISH.Utilites.Info.MyDocuments, "RKV-View\Temp")
            If Not Directory.Exists(tempImgPath) Then
                Directory.CreateDirectory(tempImgPath)
            End If

            ' The signature folder comes from settings, and the second argument is the fallback
            ' when the setting is absent.
            Dim srcImgPath As String = ISH.PropertyService.Get(Of String)("RKVView.SYBERA.SignatureFolder", "D:\DOC\IMG")

            Dim dsv As String = DocServerLib.DocServer.SettingDocServerVerifyPath
            Dim dsj As String = DocServerLib.DocServer.SettingDocServerPath

            Dim srcFullFileName As String = Path.Combine(srcImgPath, m_Row("IPA_PNR") & ".jpg")

            Dim dj As New DocServerLib.DocJob("CopySource", srcFullFileName, "", m_Row("IPA_PNR") & ".jpg", True, "")
            dj.ToXML(dsj)

            Dim loopCount As Integer = 0
            ' prgDoc belongs to the UI thread, so progress goes through its Dispatcher. Invoke
            ' blocks until DocumentReportProgress has run there, and the poll count is the value
            ' shown.
            Dim x As New System.ComponentModel.ProgressChangedEventHandler(AddressOf Me.DocumentReportProgress)

            Do Until File.Exists(Path.Combine(dsv, dj.JobFileName))
                Threading.Thread.Sleep(400)
                loopCount += 1

                If m_bg.CancellationPending Then
                    Exit Do
                End If

                Dim zp As New ProgressChangedEventArgs(loopCount, Nothing)
                prgDoc.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, x, Me, zp)
                ' After 40 polls of 400 ms, roughly 16 seconds, the count is stored as the result
                ' to signal a timeout.
                If loopCount >= 40 Then
                    e.Result = loopCount
                    Exit Do
                End If
            Loop

            ' A Nothing result here means the job file appeared or cancellation was requested, and
            ' in both cases the job is handed on.
            If e.Result Is Nothing Then
                e.Result = dj
            End If
            ' Any exception is swallowed and leaves e.Result as Nothing. The completed handler
            ' then matches neither type and only hides the progress bar.
            Return
        Catch ex As Threading.ThreadAbortException

        Catch ex As Exception

        Finally
            ' Marking the work as cancelled makes the completed handler skip all image handling.
            If m_bg.CancellationPending Then
                e.Cancel = True
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Sets prgDoc to the reported value. Any exception from the progress bar is ignored.
    ''' </summary>
    Private Sub DocumentReportProgress(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Try
            prgDoc.Value = e.ProgressPercentage
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. It checks Cancelled before reading e.Result, because
    ''' RunWorkerCompletedEventArgs.Result throws when the work was cancelled.
    ''' </summary>
    Private Sub DocumentOpenCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Try
            prgDoc.Visibility = Windows.Visibility.Hidden
            If e.Cancelled = False Then
                If TypeOf (e.Result) Is Integer Then
                    ' The worker stores an Integer only once the count reaches 40, so this test
                    ' holds for every timeout result.
                    If e.Result >= 20 Then
                        lblImgError.Visibility = Windows.Visibility.Visible
                        lblImgError.Text = "Der Dokumentenserver hat leider nicht in der Vorgegebenen Zeit reagiert! Der Vorgang wurde abgebrochen."
                        boImage.Visibility = Windows.Visibility.Hidden
                        sldSize.Visibility = Windows.Visibility.Hidden
                        lblNoImage.Visibility = Windows.Visibility.Visible
                    End If
                ElseIf TypeOf (e.Result) Is DocServerLib.DocJob Then

                    Dim dsj As String = DocServerLib.DocServer.SettingDocServerPath
                    Dim dsv As String = DocServerLib.DocServer.SettingDocServerVerifyPath

                    Dim dj As DocServerLib.DocJob = CType(e.Result, DocServerLib.DocJob)

                    If File.Exists(Path.Combine(dsv, dj.JobFileName)) Then
                        ' The job file in the verify folder is read back. Any status other than
                        ' "Ready" hides the image, border and slider and shows the labels.
                        If DocServerLib.DocJob.FromXML(Path.Combine(dsv, dj.JobFileName)).JobStatus <> "Ready" Then
                            lblImgError.Visibility = Windows.Visibility.Visible
                            lblNoImage.Visibility = Windows.Visibility.Visible
                            boImage.Visibility = Windows.Visibility.Hidden
                            sldSize.Visibility = Windows.Visibility.Hidden
                            imgUnterschrift.Visibility = Windows.Visibility.Hidden

                        Else
                            ' The server leaves the copied file under its working file name in the
                            ' job folder. It is moved into the local temp folder as "<PNR>.jpg".
                            Dim srcImgFilename As String = Path.Combine(dsj, dj.JobWorkingFileName)
                            Dim tempImgPath As String = Path.Combine(ISH.Utilites.Info.MyDocuments, "RKV-View\Temp")
                            Dim tempImgFullFilename As String = Path.Combine(tempImgPath, m_Row("IPA_PNR") & ".jpg")
                            imgUnterschrift.Source = Nothing

                            If File.Exists(srcImgFilename) Then
                                Dim bi As BitmapImage
                                ' Every .jpg in the temp folder is removed first, each in its own
                                ' Try so one locked file does not stop the rest. The target name
                                ' is also cleared, because File.Move throws when the destination
                                ' exists.
                                For Each f As String In Directory.GetFiles(tempImgPath, "*.jpg")
                                    Try
                                        File.Delete(f)
                                        If File.Exists(tempImgFullFilename) Then
                                            File.Delete(tempImgFullFilename)
                                        End If
                                    Catch ex As Exception

                                    End Try

                                Next

                                File.Move(srcImgFilename, tempImgFullFilename)

                                Try
                                    ' The file is read fully into memory and decoded from a
                                    ' stream, and ReadAllBytes closes the file, so the temp file
                                    ' can be deleted right after display.
                                    Dim bytes As Byte() = File.ReadAllBytes(tempImgFullFilename)
                                    Dim ms = New MemoryStream(bytes)
                                    bi = New BitmapImage
                                    bi.BeginInit()
                                    bi.StreamSource = ms
                                    bi.EndInit()
                                Catch ex As Exception
                                    ' An undecodable file leaves no image, although the border and
                                    ' slider below are still made visible.
                                    bi = Nothing
                                End Try

                                imgUnterschrift.Source = bi

                                boImage.Visibility = Windows.Visibility.Visible
                                sldSize.Visibility = Windows.Visibility.Visible
                                imgUnterschrift.Visibility = Windows.Visibility.Visible

                                File.Delete(tempImgFullFilename)
                            End If

                        End If
                    Else
                        ' Reached when the job file is no longer in the verify folder when the
                        ' result is processed.
                        MsgBox("Auftrag konnte leider nicht verifizeirt werden! Der Vorgang wurde abgebrochen.", MsgBoxStyle.Exclamation, "")
                    End If

                End If
            End If

        Catch ex As Exception
            ' Errors such as a failing File.Move end up here.
            MsgBox("Fehler beim Verarbeiten der Anforderung!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        End Try


    End Sub

    ''' <summary>
    ''' Replaces the person behind the current row. DVERNR is always 1. The new PNR is refused if
    ''' T_SYBERA_PERSONEN already has it, and otherwise the PNR, DVERNR, IDENT and ORGBEZ read from
    ''' T_FMS_PERSON are written into m_Row and saved.
    ''' </summary>
    Private Sub imgChangePers_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If m_ReadOnly Then
            Exit Sub
        End If

        If m_Row Is Nothing Then Exit Sub

        ' The current PNR is passed with a trailing ";", the same form the selector returns in
        ' PNRs.
        Dim ps As New PersonSelector(m_Row("IPA_PNR") & ";", 1, m_ds, PersonSelector.FormContent.PersData, PersonSelector.FormInitialState.none, PersonSelector.ExternalActions.btnOK, Nothing)

        If ps.ShowSelector(Nothing) = Windows.Forms.DialogResult.OK Then
            If ps.PNRs.Length > 0 Then
                ' Drops the final character of the ";"-terminated result. For example, "0004711;"
                ' becomes "0004711".
                m_SelectedPNR = ps.PNRs.Substring(0, ps.PNRs.Length - 1)
                m_SelectedDVERNR = 1

                ' Only the first change after a load records the old values, so they stay the
                ' row's values from before any change.
                If m_OldPNR = String.Empty Then
                    m_OldPNR = m_Row.Item("IPA_PNR")
                    m_OldDVERNR = m_Row.Item("IPA_DVERNR")
                End If

                ' Choosing the same PNR again changes nothing and saves nothing.
                If m_SelectedPNR <> m_Row("IPA_PNR") Then
                    Dim dtExisting As DataTable = m_ds.RunQuery("SELECT IPA_PNR FROM T_SYBERA_PERSONEN WHERE IPA_PNR=@pnr AND IPA_DVERNR=@dvernr", New Common.DbParameter() {m_ds.GetNewParameter("pnr", m_SelectedPNR), m_ds.GetNewParameter("dvernr", m_SelectedDVERNR)})
                    If dtExisting IsNot Nothing AndAlso dtExisting.Rows.Count > 0 Then
                        MsgBox("Dieser Person sind bereits Berechtigungen zugewiesen!" & vbNewLine & "Bitte nehmen Sie die Änderungen bei dieser Person vor.", MsgBoxStyle.Exclamation, "Person ändern...")
                        Exit Sub
                    End If

                    Dim dt As DataTable = m_ds.RunQuery("SELECT * FROM T_FMS_PERSON WHERE PNR=@pnr AND DVERNR=@dvernr", New Common.DbParameter() {m_ds.GetNewParameter("pnr", m_SelectedPNR), m_ds.GetNewParameter("dvernr", m_SelectedDVERNR)})

                    m_Row.Row.Item("IPA_PNR") = dt.Rows(0).Item("PNR")
                    m_Row.Row.Item("IPA_DVERNR") = dt.Rows(0).Item("DVERNR")
                    m_Row.Row.Item("IDENT") = dt.Rows(0).Item("IDENT").ToString.Trim
                    m_Row.Row.Item("IPA_ORGBEZ") = dt.Rows(0).Item("ORGBEZ").ToString.Trim
                    SavePersChanges()
                End If
            End If
        End If
    End Sub

    Private Sub cmdSavePers_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Without a person chosen through imgChangePers there is nothing to save.
        If m_SelectedPNR <> String.Empty Then SavePersChanges()
    End Sub

    ''' <summary>
    ''' Writes the selected PNR and DVERNR and their trimmed ORGBEZ onto the person with m_Row's ID.
    ''' A missing or NULL ORGBEZ is stored as an empty string. UpdateElement then reloads m_Row from
    ''' the database, replacing the values set in imgChangePers_MouseUp.
    ''' </summary>
    Private Sub SavePersChanges()
        Try
            Dim ipaOrgBez As String

            ipaOrgBez = Nothing
            Dim dtOrg As DataTable = m_ds.RunQuery("SELECT RTrim(ORGBEZ) FROM T_FMS_PERSON WHERE PNR=@pnr AND DVERNR=@dvernr", New Common.DbParameter() {m_ds.GetNewParameter("pnr", m_SelectedPNR), m_ds.GetNewParameter("dvernr", m_SelectedDVERNR)})
            If dtOrg IsNot Nothing AndAlso dtOrg.Rows.Count > 0 AndAlso Not IsDBNull(dtOrg.Rows(0).Item(0)) Then
                ipaOrgBez = dtOrg.Rows(0).Item(0).ToString
            End If

            Dim SQL As String = "UPDATE T_SYBERA_PERSONEN SET IPA_PNR=@pnr, IPA_DVERNR=@dvernr" & vbNewLine
            SQL &= ", IPA_ORGBEZ=@orgbez" & vbNewLine
            SQL &= "WHERE ID=@id"

            m_ds.ExcecuteNonQuery(SQL, New Common.DbParameter() {m_ds.GetNewParameter("pnr", m_SelectedPNR), m_ds.GetNewParameter("dvernr", m_SelectedDVERNR), m_ds.GetNewParameter("orgbez", If(ipaOrgBez, String.Empty)), m_ds.GetNewParameter("id", m_Row("ID"))})
            MsgBox("Personenänderung wurde erfolgreich gespeichert!", MsgBoxStyle.Information, "Speichern...")

            'aktuellen Datensatz einlesen
            UpdateElement()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ucDetail), "Fehler beim Speichern der Daten " & vbNewLine & ex.Message, ex)
            ' The row shows the stored person again, not the change that was not saved.
            UpdateElement()
        End Try
    End Sub

    ''' <summary>
    ''' Opens the area assignment for this person ID. A True dialog result reloads the row so the
    ''' merged bereich list is current, and the host is told to refresh only when the dialog asks
    ''' for it.
    ''' </summary>
    Private Sub cmdBereiche_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim b As New FBereiche(m_ds, m_Row("ID"), m_ReadOnly)
        If b.ShowDialog Then
            UpdateElement()
            If b.RequestUpdate Then
                RaiseEvent RequestUpdate(Me, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the service-office assignment and reloads the row on a True result, so the merged
    ''' ZUDST list is current.
    ''' </summary>
    Private Sub cmdZuDST_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dlg As New FDst(m_ds, m_Row("ID"), m_ReadOnly)
        If dlg.ShowDialog Then
            UpdateElement()
        End If
    End Sub

    ''' <summary>
    ''' Checked shows the signature at natural size, and unchecked fits it into the control. An
    ''' indeterminate state makes IsChecked.Value throw, which is ignored.
    ''' </summary>
    Private Sub chkImgSize_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkImgSize.Click
        Try
            imgUnterschrift.Stretch = If(chkImgSize.IsChecked.Value, Windows.Media.Stretch.None, Windows.Media.Stretch.Uniform)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the document dialog for the signature category and the current PNR. Document-server
    ''' settings come from the property service, and the second argument of each Get is its
    ''' fallback. The dialog is disposed once it closes, and any error is swallowed.
    ''' </summary>
    Private Sub cmdLoadNewUnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLoadNewUnter.Click
        Try
            Dim d As New FDoc(m_ds, m_PlugInManager, SYBERAMain.DOC_CAT, SYBERAMain.Doc_WID, m_Row("IPA_PNR"), True)
            d.DocServerPath = ISH.PropertyService.Get(Of String)("RKVView.Documents.DocServerPath", "L:\RKVView_Dokumente")
            d.DocServerVerifyPath = ISH.PropertyService.Get(Of String)("RKVView.Documents.DocServerVerifyPath", "L:\RKVView_Dokumente\Verify")
            d.DocServerTimeOut = ISH.PropertyService.Get(Of Integer)("RKVView.Documents.Timeout", 120)
            d.DocServerUse = ISH.PropertyService.Get(Of Boolean)("RKVView.Documents.UseDocServer", True)
            d.ShowAddLink = True

            d.ShowEntfernenColumn = True
            d.UseDatabaseForDocuments = True

            d.ShowDialog()
            d.Dispose()
            d = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates a new T_SYBERA_PERSONEN entry for a person picked in an empty selector, with DVERNR
    ''' 1 and the trimmed ORGBEZ from T_FMS_PERSON. A PNR that is already present is refused.
    ''' RequestUpdate lets the host reload its list. m_SelectedPNR stays set afterwards, and
    ''' cmdSavePers_Click reads it.
    ''' </summary>
    Private Sub cmdNewPers_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim ps As New PersonSelector("", 1, m_ds, PersonSelector.FormContent.PersData, PersonSelector.FormInitialState.none, PersonSelector.ExternalActions.btnOK, Nothing)

            If ps.ShowSelector(Nothing) = Windows.Forms.DialogResult.OK Then
                If ps.PNRs.Length > 0 Then
                    m_SelectedPNR = ps.PNRs.Substring(0, ps.PNRs.Length - 1)
                    m_SelectedDVERNR = 1

                    Dim dtExisting As DataTable = m_ds.RunQuery("SELECT IPA_PNR FROM T_SYBERA_PERSONEN WHERE IPA_PNR=@pnr AND IPA_DVERNR=@dvernr", New Common.DbParameter() {m_ds.GetNewParameter("pnr", m_SelectedPNR), m_ds.GetNewParameter("dvernr", m_SelectedDVERNR)})
                    If dtExisting IsNot Nothing AndAlso dtExisting.Rows.Count > 0 Then
                        MsgBox("Dieser Person sind bereits Berechtigungen zugewiesen!" & vbNewLine & "Bitte nehmen Sie die Änderungen bei dieser Person vor.", MsgBoxStyle.Exclamation, "Person ändern...")
                        Exit Sub
                    End If

                    Dim dr As DataRow = m_ds.RunQuery("SELECT * FROM T_FMS_PERSON WHERE PNR=@pnr AND DVERNR=@dvernr", New Common.DbParameter() {m_ds.GetNewParameter("pnr", m_SelectedPNR), m_ds.GetNewParameter("dvernr", m_SelectedDVERNR)}).Rows(0)
                    Dim newID As String
                    Dim SQL As String

                    ' The ID for the new row comes from Utils.GetLastId on T_SYBERA_PERSONEN.
                    newID = Utils.GetLastId("ID", "T_SYBERA_PERSONEN", m_ds)

                    SQL = "INSERT INTO T_SYBERA_PERSONEN (ID,IPA_PNR,IPA_DVERNR,IPA_ORGBEZ) VALUES (@id,@pnr,@dvernr,@orgbez)"

                    ' p(3) declares four elements, indices 0 to 3, one for each INSERT parameter.
                    Dim p(3) As Common.DbParameter
                    p(0) = m_ds.GetNewParameter("id", newID)
                    p(1) = m_ds.GetNewParameter("pnr", m_SelectedPNR)
                    p(2) = m_ds.GetNewParameter("dvernr", m_SelectedDVERNR)
                    p(3) = m_ds.GetNewParameter("orgbez", Trim(dr("ORGBEZ")))

                    m_ds.ExcecuteNonQuery(SQL, p)
                    MsgBox("Person wurde erfolgreich angelegt!", MsgBoxStyle.Information, "Person anlegen...")
                    RaiseEvent RequestUpdate(Me, EventArgs.Empty)
                End If
            End If
        Catch ex As Exception
            MsgBox("Fehler beim anlegen der neuen Person!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    Private Sub cmdSaveNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub cmdCancelNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

End Class
