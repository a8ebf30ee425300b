' Stand-in for the host's report window (ISH.BLL.LROOE.FReports). A report renderer is not rebuilt:
' the reports of a group are the *.sql files in ReportsPath\group, and running one shows its rows
' in a grid, after the caller may have replaced them through UpdateReportDataSetEvent.
Namespace ISH.BLL.LROOE

    Public Enum ReportWindowStyle
        MDIFormActive
        AnwenderEntscheidung
    End Enum

    Public Enum EnumReportAusgabe
        Standard
        Screen
    End Enum

    Public Class UpdateReportDataSetEventArgs
        Inherits EventArgs

        Public Sub New(ByVal reportName As String, ByVal data As DataTable)
            Me.ReportName = reportName
            Me.Data = data
        End Sub

        Public ReadOnly Property ReportName As String

        Public ReadOnly Property Data As DataTable

        Public Property UpdatedData As DataTable

    End Class

    Public Class FReports
        Inherits Form

        Public Enum FilterScope
            Standard
            Extended
        End Enum

        Public Event ArrangeReportWindows As EventHandler
        Public Event MinimizeReportWindows As EventHandler
        Public Event RestoreReportWindows As EventHandler
        Public Event UpdateReportDataSetEvent(ByVal sender As Object, ByVal e As UpdateReportDataSetEventArgs)

        Private ReadOnly m_Folder As String
        Private ReadOnly m_Connection As DbConnection
        Private ReadOnly cboReports As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly grdData As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True}
        Private ReadOnly panStatus As New FlowLayoutPanel With {.Dock = DockStyle.Right, .AutoSize = True}

        Public Sub New(ByVal reportsPath As String, ByVal group As String, ByVal objects As String(), ByVal connection As DbConnection, ByVal selectedObjects As String, ByVal user As String, ByVal style As ReportWindowStyle, ByVal output As EnumReportAusgabe)
            m_Folder = Path.Combine(If(reportsPath, ""), group)
            m_Connection = connection
            ObjectList = objects
            Me.SelectedObjects = selectedObjects
            Text = "Berichte - " & group & " (" & user & ")"
            Size = New Size(800, 500)
            If Directory.Exists(m_Folder) Then
                cboReports.Items.AddRange(Directory.GetFiles(m_Folder, "*.sql").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToArray())
            End If
            panStatus.Controls.Add(NewButton("Anordnen", Sub() RaiseEvent ArrangeReportWindows(Me, EventArgs.Empty)))
            panStatus.Controls.Add(NewButton("Minimieren", Sub() RaiseEvent MinimizeReportWindows(Me, EventArgs.Empty)))
            panStatus.Controls.Add(NewButton("Wiederherstellen", Sub() RaiseEvent RestoreReportWindows(Me, EventArgs.Empty)))
            Dim panTop As New Panel With {.Dock = DockStyle.Top, .Height = 30}
            panTop.Controls.AddRange(New Control() {cboReports, NewButton("Anzeigen", Sub() RunReport()), panStatus})
            Controls.Add(grdData)
            Controls.Add(panTop)
        End Sub

        Private Shared Function NewButton(ByVal text As String, ByVal click As Action) As Button
            Dim cmd As New Button With {.Text = text, .AutoSize = True, .Dock = DockStyle.Right}
            AddHandler cmd.Click, Sub() click()
            Return cmd
        End Function

        Public ReadOnly Property ID As Guid = Guid.NewGuid()

        Public Property Filter As FilterScope

        Public Property SelectedObjects As String

        Public Property ObjectList As String()

        Public ReadOnly Property SQLParameters As New Dictionary(Of String, Object)

        Public Property SelectedReport As String
            Get
                Return cboReports.Text
            End Get
            Set(ByVal value As String)
                If Not cboReports.Items.Contains(value) Then cboReports.Items.Add(value)
                cboReports.SelectedItem = value
            End Set
        End Property

        ''' <summary>
        ''' Reads the report's rows (none when it has no query file), lets the caller replace them
        ''' and shows the result.
        ''' </summary>
        Public Sub RunReport()
            Dim data As New DataTable(SelectedReport)
            Dim file As String = Path.Combine(m_Folder, SelectedReport & ".sql")
            If IO.File.Exists(file) Then
                Using cmd As DbCommand = m_Connection.CreateCommand()
                    cmd.CommandText = IO.File.ReadAllText(file)
                    For Each p In SQLParameters
                        Dim param As DbParameter = cmd.CreateParameter()
                        param.ParameterName = p.Key
                        param.Value = If(p.Value, DBNull.Value)
                        cmd.Parameters.Add(param)
                    Next
                    If m_Connection.State <> ConnectionState.Open Then m_Connection.Open()
                    Using reader As DbDataReader = cmd.ExecuteReader()
                        data.Load(reader)
                    End Using
                End Using
            End If
            Dim e As New UpdateReportDataSetEventArgs(SelectedReport, data)
            RaiseEvent UpdateReportDataSetEvent(Me, e)
            grdData.DataSource = If(e.UpdatedData, e.Data)
        End Sub

        Public Sub SetEnabledReportsAuswahl(ByVal enabled As Boolean)
            cboReports.Enabled = enabled
        End Sub

        Public Sub SetEnabledStatusAll(ByVal enabled As Boolean)
            panStatus.Enabled = enabled
        End Sub

    End Class

End Namespace
