<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SYBERAMain
    Inherits ISH.PlugInLib.AbstractPlugInUC

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.panTop = New System.Windows.Forms.Panel()
        Me.host = New System.Windows.Forms.Integration.ElementHost()
        Me.SuspendLayout()
        '
        'panTop
        '
        Me.panTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.panTop.Location = New System.Drawing.Point(0, 0)
        Me.panTop.Name = "panTop"
        Me.panTop.Size = New System.Drawing.Size(1045, 60)
        Me.panTop.TabIndex = 2
        '
        'host
        '
        Me.host.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.host.Location = New System.Drawing.Point(0, 106)
        Me.host.Name = "host"
        Me.host.Size = New System.Drawing.Size(1042, 412)
        Me.host.TabIndex = 3
        Me.host.Text = "ElementHost1"
        Me.host.Child = Nothing
        '
        'SYBERAMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.host)
        Me.Controls.Add(Me.panTop)
        Me.Name = "SYBERAMain"
        Me.Size = New System.Drawing.Size(1045, 521)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents colDelete As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents panTop As System.Windows.Forms.Panel
    Friend WithEvents host As System.Windows.Forms.Integration.ElementHost

End Class
