' Stand-in for the host's library ISH.PlugInLib: the base of a plug-in's control, its header and
' the plug-in manager. The host sets the container members when it shows the plug-in.
Namespace ISH.PlugInLib

    Public Class AbstractPlugInUC
        Inherits UserControl

        Public Property ContainerForm As Form

        Public Property ContainerFormMenu As MenuStrip

        Public Property PlugInManager As PlugInManager

    End Class

    Public Class PlugInManager

        ''' <summary>
        ''' The folder of the report files, set by the host from its settings.
        ''' </summary>
        Public Shared Property ReportsPath As String

        Public Shared Sub ShowHelp(ByVal parent As Control, ByVal url As String)
            Help.ShowHelp(parent, url)
        End Sub

    End Class

    ''' <summary>
    ''' The title bar of a plug-in with its report and help buttons.
    ''' </summary>
    Public Class ucHeader
        Inherits UserControl

        Public Event ReportClicked As EventHandler
        Public Event HelpClicked As EventHandler

        Private ReadOnly lblTitle As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Arial", 14, FontStyle.Bold)}
        Private WithEvents cmdReports As New Button With {.Text = "Berichte", .Dock = DockStyle.Right, .Width = 90}
        Private WithEvents cmdHelp As New Button With {.Text = "Hilfe", .Dock = DockStyle.Right, .Width = 90}

        Public Sub New()
            Controls.Add(lblTitle)
            Controls.Add(cmdReports)
            Controls.Add(cmdHelp)
        End Sub

        Public Property Title As String
            Get
                Return lblTitle.Text
            End Get
            Set(ByVal value As String)
                lblTitle.Text = value
            End Set
        End Property

        Public Property ShowReports As Boolean
            Get
                Return cmdReports.Visible
            End Get
            Set(ByVal value As Boolean)
                cmdReports.Visible = value
            End Set
        End Property

        Public Property ShowHelp As Boolean
            Get
                Return cmdHelp.Visible
            End Get
            Set(ByVal value As Boolean)
                cmdHelp.Visible = value
            End Set
        End Property

        Private Sub cmdReports_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdReports.Click
            RaiseEvent ReportClicked(Me, e)
        End Sub

        Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdHelp.Click
            RaiseEvent HelpClicked(Me, e)
        End Sub

    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class PlugInInfoAttribute
        Inherits Attribute

        Public ReadOnly Values As Object()

        Public Sub New(ByVal name As String, ByVal flag1 As Boolean, ByVal text1 As String, ByVal flag2 As Boolean, ByVal text2 As String, ByVal flag3 As Boolean)
            Values = New Object() {name, flag1, text1, flag2, text2, flag3}
        End Sub

    End Class

    ''' <summary>
    ''' The names of the security policies that the plug-in provides.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class SecurityInfoAttribute
        Inherits Attribute

        Public ReadOnly Names As String()

        Public Sub New(ByVal names As String())
            Me.Names = names
        End Sub

    End Class

End Namespace
