Imports ISH.XMLStructure
Imports ISH.LogHandler
Imports ISH.BLL
Imports ISH.BLL.LROOE
Imports ISH.Crypto
Imports ISH.PlugInLib
Imports System.Data
Imports System.IO
Imports WeifenLuo.WinFormsUI.Docking

<PlugInInfoAttribute("SYBERAManagement", True, "", False, "", True)> _
<SecurityInfo(New String() {SYBERAMain.ProvidedName})> _
Public Class SYBERAMain
    Inherits AbstractPlugInUC

    'The datasource instance
    Private m_datasource As ISH.XMLStructure.ISHDataSource

    'Current LROOE Security Policie instance
    Private m_SecPolicy As LROOESecurityPolicy

    'Current UserID
    Private m_UID As Integer = -1

    'Internally used flag to store if Events currentzly are handled
    Private m_EnableEvents As Boolean = True

    Public Const ProvidedName As String = "SYBERAManagement"

    'Public Custruktor
    Public Sub New()

        'Do not remove this call!
        InitializeComponent()
        'add control initialization after InitializeComponent()

        'If User gets logged on, the current user ID is stored locally for Performance reasons
        If Not LROOESecurityProvider.CurrentUser Is Nothing Then
            m_UID = LROOESecurityProvider.CurrentUser.ID
        End If

        'Get the inherited security policy from the LROOESecurityProvider
        m_SecPolicy = LROOESecurityProvider.GetInheritedSecPolicy(ProvidedName)

        ' The hosted WPF content is drawn on a transparent background.
        m_HwndTarget = New System.Windows.Interop.HwndTarget(host.Handle)
        m_HwndTarget.BackgroundColor = System.Windows.Media.Colors.Transparent
    End Sub


    Private Sub InitializeControlState()
        Me.SuspendLayout()

        'Make the user control looking nice
        Me.BackColor = Color.White

        Me.ContainerFormMenu.Visible = False
        ' The container form must stay 10 pixels wider and 30 pixels taller than the control's own
        ' minimum.
        Me.ContainerForm.MinimumSize = New System.Drawing.Size((Me.MinimumSize.Width + 10), (Me.MinimumSize.Height + 30))
        'Hier läuft es schief, was bedeutet bei verwendung anderer ImageListen, da das Bild im Stream disposed wurde
        Me.ContainerForm.Icon = Icon.FromHandle(My.Resources.PlugInIcon.GetHicon)

        Me.ResumeLayout()
    End Sub


#Region "Main load handling"

    Dim m_PlugInManager As PlugInManager


    Private m_DockContentHandler As DockContent

    Private m_HwndTarget As System.Windows.Interop.HwndTarget


    Public Const DOC_CAT As Integer = 2070

    Public Const Doc_WID As Integer = 1

    Private m_ReportWindows As New Dictionary(Of Guid, FReports)


#Region "Initialisieren"

    ''' <summary>
    ''' An error during loading is shown, and the host then stays empty.
    ''' </summary>
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            ' Die Datenquelle des Projekts holen
            m_datasource = XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)

            LoadHeader()

            'Prepare the Dialog for layout aufrufen
            InitializeControlState()

            'Kategorie aufrufen
            FMDocuments.CreateCategory(m_datasource, DOC_CAT, ProvidedName, "ANFORDERUNGSMANAGEMENT", ProvidedName)

            'Wort aufrufen
            FMDocuments.CreateWord(m_datasource, DOC_CAT, Doc_WID, "ANFORDERUNGSMANAGEMENT")

            m_PlugInManager = Me.PlugInManager

            Dim detailView = New ucDetail(m_PlugInManager)
            Dim syberaView = New ucSYBERA(m_datasource, detailView)
            ' NaN size lets the WPF view stretch to fill the host instead of keeping a fixed size.
            syberaView.Height = Double.NaN
            syberaView.Width = Double.NaN
            host.Child = syberaView
            ' The detail view is shared: the request view gets it in its constructor and also
            ' shows it in its expander.
            syberaView.expDetails.Content = detailView
            syberaView.expDetails.IsExpanded = True
            detailView.Width = Double.NaN

            host.Cursor = Cursors.Arrow

        Catch ex As Exception
            ShowError(GetType(SYBERAMain), "Fehler beim Laden des Plug-Ins " & vbNewLine & ex.Message, ex)
        End Try

    End Sub
#End Region

#End Region

    Private Sub ApplyRights()


    End Sub


    Private Sub LoadHeader()
        Dim MyHeader = New ISH.PlugInLib.ucHeader()
        Me.panTop.Controls.Add(MyHeader)
        MyHeader.Title = "Anforderungsberechtigung"
        MyHeader.ShowReports = True
        MyHeader.ShowHelp = True

        AddHandler MyHeader.ReportClicked, AddressOf cmdReports_Click
        AddHandler MyHeader.HelpClicked, AddressOf cmdHelp_Click
        MyHeader.Dock = DockStyle.Fill
    End Sub

    Private Function GetCurrentIds() As String

    End Function

    Private Sub cmdReports_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim Objects As String() = New String() {"000000-000-000"}
            Dim SelectedObjects As String = ""
            Dim ReportStartUpPath As String = ISH.PlugInLib.PlugInManager.ReportsPath
            ' Each click opens a new report window; several can be open at once.
            Dim rf As FReports = New LROOE.FReports(ReportStartUpPath, "SYBERA", Objects, m_datasource.Connection, SelectedObjects, LROOESecurityProvider.CurrentUser.Name, LROOE.ReportWindowStyle.MDIFormActive, LROOE.EnumReportAusgabe.Standard)
            rf.Filter = FReports.FilterScope.Extended
            AddHandler rf.FormClosing, AddressOf ReportFormClosing
            AddHandler rf.ArrangeReportWindows, AddressOf ArrangeReportWindows
            AddHandler rf.MinimizeReportWindows, AddressOf MinimizeWindows
            AddHandler rf.RestoreReportWindows, AddressOf RestoreWindows
            AddHandler rf.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
            ' Reportfenster registrieren
            m_ReportWindows.Add(rf.ID, rf)
            rf.StartPosition = FormStartPosition.CenterScreen

            rf.Show()

        Catch ex As Exception
            ' Falls irgendwie doch noch eine Fehler auftreten sollte, sorgt dieser
            ' für das Abfangen und eliminiert weitere Fehlerauswirkungen
            ShowError(GetType(SYBERAMain), "Fehler beim Öffnen der Berichte " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    Private Sub UpdateReportDataSet(sender As Object, e As UpdateReportDataSetEventArgs)
        ' Only the booking report is changed; the name is compared case-insensitively.
        If e.ReportName.ToLower() = "buchungsaufstellung" Then

            ' Decryption works on a copy, so the data passed in keeps its encrypted values.
            e.UpdatedData = e.Data.Copy

            ' The key is 32 bytes derived from fixed inputs and Base64-encoded, so every call
            ' yields the same key.
            Dim key = Convert.ToBase64String(ISH.Crypto.PasswordDeriveBytes.DeriveBytes(32, "<password>", "<salt>"))
            For Each dr As DataRow In e.UpdatedData.Rows
                dr("projekt") = AESCrypto.Decrypt(CStr(dr("projekt")), key)
                dr("proj_beschr") = AESCrypto.Decrypt(CStr(dr("proj_beschr")), key)
                dr("Teilprodukt") = AESCrypto.Decrypt(CStr(dr("Teilprodukt")), key)
                dr("Auftragstyp") = AESCrypto.Decrypt(CStr(dr("Auftragstyp")), key)
                dr("Beschreibung") = AESCrypto.Decrypt(CStr(dr("Beschreibung")), key)

            Next
            ' Accepting the changes keeps the decrypted values from showing as pending edits.
            e.UpdatedData.AcceptChanges()

        End If
    End Sub

    Private Sub ReportFormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
        Try
            Dim RptWindow As FReports = DirectCast(sender, FReports)
            Dim WindowID As Guid = RptWindow.ID
            If m_ReportWindows.ContainsKey(WindowID) Then
                ' Windows marked IGNORE are being closed by CloseAllReportWindows, which clears
                ' the dictionary itself; removing them here would change it while it is enumerated
                ' and throw.
                If RptWindow.Tag <> "IGNORE" Then
                    m_ReportWindows.Remove(WindowID)
                End If
            End If
        Catch ex As Exception
            ' Falls irgendwie doch noch eine Fehler auftreten sollte, sorgt dieser
            ' für das Abfangen und eliminiert weitere Fehlerauswirkungen
        End Try
    End Sub


    ''' <summary>
    ''' Alle geöffneten Reportfenster schließen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CloseAllReportWindows()

        Try
            ' Für alle Einträge anhand der Liste der Objektschlüssel ausführen
            For Each r As FReports In m_ReportWindows.Values
                ' Set before Close so the FormClosing handler leaves the dictionary alone during
                ' this loop.
                r.Tag = "IGNORE"
                r.Close()
                r.Dispose()
            Next

            ' Objektliste löschen
            m_ReportWindows.Clear()

        Catch ex As Exception
            ' Falls irgendwie doch noch eine Fehler auftreten sollte, sorgt dieser
            ' für das Abfangen und eliminiert weitere Fehlerauswirkungen
        End Try

    End Sub


    ''' <summary>
    ''' Anhand der gerade aktivierten Dokumentnummer die Reportfenster dem Dokument anpassen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateReportWindows()

        Dim Objects() As String = New String() {"000000-000-000"}
        Dim SelectedObjects As String = ""
        Dim Aufids As String = GetCurrentIds()

        ' Every open report window gets the same object list and ID parameter.
        For Each r As FReports In m_ReportWindows.Values
            r.SelectedObjects = SelectedObjects
            r.ObjectList = Objects
            r.SQLParameters("@aufids") = Aufids
        Next
    End Sub

    ''' <summary>
    ''' Reportfenster anordnen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ArrangeReportWindows(ByVal sender As Object, ByVal e As EventArgs)

        Dim s As Screen = Screen.FromHandle(DirectCast(sender, FReports).Handle)
        Dim w As Integer
        Dim rc As Integer = 0

        ' Integer assignment rounds the quotient, e.g. a 1920-pixel working area with 3 windows
        ' gives 640 each, and 1000 with 3 gives 333.
        w = s.WorkingArea.Width / m_ReportWindows.Count

        ' Windows are placed side by side from the working area's top left corner, each as tall
        ' as the working area.
        For Each f As Form In m_ReportWindows.Values
            ' A window must be normal before its location and size take effect.
            f.WindowState = FormWindowState.Normal
            f.Location = New Point(s.WorkingArea.Left + w * rc, s.WorkingArea.Top)
            f.Size = New Size(w, s.WorkingArea.Height)
            rc += 1
        Next

    End Sub

    ''' <summary>
    ''' Alle Reportfenster minimieren
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MinimizeWindows(ByVal sender As Object, ByVal e As EventArgs)

        For Each f As Form In m_ReportWindows.Values
            f.WindowState = FormWindowState.Minimized
        Next

    End Sub

    ''' <summary>
    ''' Alle Reportfenster wiederherstellen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub RestoreWindows(ByVal sender As Object, ByVal e As EventArgs)

        For Each f As Form In m_ReportWindows.Values
            f.WindowState = FormWindowState.Normal
        Next

    End Sub

#Region "Hilfe"

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        ISH.PlugInLib.PlugInManager.ShowHelp(Me, "ms-its:hilfesystem.chm::/Anforderungsmanagement.chm::/Anforderungsmanagement.htm#Ueberschrift")
    End Sub

#End Region

End Class
