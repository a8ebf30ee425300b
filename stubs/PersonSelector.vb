' Stand-in for the host's person selector (ISH.BLL.Persons): a dialog over the personnel records
' in T_FMS_PERSON.
Imports ISH.XMLStructure

Namespace ISH.BLL.Persons

    Public Class PersonSelector
        Inherits Form

        Public Enum FormContent
            AlleAnzeigen
            PersData
        End Enum

        Public Enum FormInitialState
            none
            Suchen
        End Enum

        Public Enum ExternalActions
            API
            btnOK
        End Enum

        Private ReadOnly m_Max As Integer
        Private ReadOnly lstPersons As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}

        ''' <summary>
        ''' Lists every person with the PNRs of the semicolon list pnrs ticked; at most max may be
        ''' ticked.
        ''' </summary>
        Public Sub New(ByVal pnrs As String, ByVal max As Integer, ByVal ds As ISHDataSource, ByVal content As FormContent, ByVal state As FormInitialState, ByVal actions As ExternalActions, ByVal owner As Object)
            m_Max = max
            Text = "Personen auswählen"
            Size = New Size(450, 500)
            Dim cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
            Dim cmdCancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
            Dim panButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
            panButtons.Controls.AddRange(New Control() {cmdOK, cmdCancel})
            Controls.Add(lstPersons)
            Controls.Add(panButtons)
            AcceptButton = cmdOK
            CancelButton = cmdCancel

            Dim preselected As String() = If(pnrs, "").Split(";"c)
            For Each row As DataRow In ds.RunQuery("SELECT PNR, RTrim(IDENT) AS IDENT, RTrim(ORGBEZ) AS ORGBEZ FROM T_FMS_PERSON ORDER BY IDENT").Rows
                Dim pnr As String = CStr(row("PNR"))
                lstPersons.Items.Add(New PersonItem(pnr, pnr & " - " & CStr(row("IDENT")) & " (" & CStr(row("ORGBEZ")) & ")"), preselected.Contains(pnr))
            Next
            AddHandler lstPersons.ItemCheck, AddressOf lstPersons_ItemCheck
        End Sub

        ''' <summary>
        ''' Each chosen PNR followed by ";".
        ''' </summary>
        Public ReadOnly Property PNRs As String
            Get
                Return String.Concat(lstPersons.CheckedItems.Cast(Of PersonItem)().Select(Function(p) p.PNR & ";"))
            End Get
        End Property

        Public Function ShowSelector(ByVal owner As IWin32Window) As DialogResult
            Return ShowDialog(owner)
        End Function

        Private Sub lstPersons_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
            If e.NewValue = CheckState.Checked AndAlso lstPersons.CheckedItems.Count >= m_Max Then
                e.NewValue = CheckState.Unchecked
            End If
        End Sub

        Private Class PersonItem

            Public Sub New(ByVal pnr As String, ByVal text As String)
                Me.PNR = pnr
                Me.Text = text
            End Sub

            Public ReadOnly Property PNR As String

            Public ReadOnly Property Text As String

            Public Overrides Function ToString() As String
                Return Text
            End Function

        End Class

    End Class

End Namespace
