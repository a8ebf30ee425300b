Imports System.Configuration
Imports System.Data.SqlClient
Imports ISH.BLL
Imports ISH.PlugInLib
Imports ISH.XMLStructure

''' <summary>
''' Does the host's part: signs in the current user with the rights of App.config, registers the
''' data source, and shows SYBERAMain in a container form.
''' </summary>
Module Program

    ''' <summary>
    ''' Signs in the user, grants rights, registers the data source and the reports folder, then
    ''' runs the container form; the security and data setup comes before the plug-in control is
    ''' built.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim settings = ConfigurationManager.AppSettings
        LROOESecurityProvider.CurrentUser = New LROOEUser(CInt(settings("UserID")), Environment.UserName)
        ' The policy is keyed by SYBERAMain.ProvidedName, and GetInheritedSecPolicy returns this
        ' entry for that name; a name without an entry gets a policy with both flags false.
        LROOESecurityProvider.Policies(GarlaRen.SYBERAMain.ProvidedName) = New LROOESecurityPolicy With {.AllowRead = CBool(settings("AllowRead")), .AllowWrite = CBool(settings("AllowWrite"))}

        ' The active project must exist before its DataSources collection gets the entry.
        XMLProject.ActiveProject = New XMLProject()
        Dim connection As New SqlConnection(ConfigurationManager.ConnectionStrings("SYBERA").ConnectionString)
        XMLProject.ActiveProject.DataSources.Add(GarlaRen.My.MySettings.Default.DataSource, New ISHDataSource(connection))

        PlugInManager.ReportsPath = settings("ReportsPath")

        Application.EnableVisualStyles()
        Dim container As New Form With {.Text = "SYBERA", .Size = New Size(1100, 700)}
        Dim menu As New MenuStrip()
        Dim plugIn As New GarlaRen.SYBERAMain With {.ContainerForm = container, .ContainerFormMenu = menu, .PlugInManager = New PlugInManager(), .Dock = DockStyle.Fill}
        container.Controls.Add(plugIn)
        ' Added after the Fill-docked plug-in, so the menu is laid out first and takes the top
        ' edge. The plug-in fills only the space left below it.
        container.Controls.Add(menu)
        container.MainMenuStrip = menu
        Application.Run(container)
    End Sub

End Module
