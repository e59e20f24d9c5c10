<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dpm20030ProcessManager
    Inherits smartScreenBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.xtcMaster = New DevExpress.XtraTab.XtraTabControl()
        Me.xtpDashboard = New DevExpress.XtraTab.XtraTabPage()
        CType(Me.xtcMaster, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.xtcMaster.SuspendLayout()
        Me.SuspendLayout()
        '
        'xtcMaster
        '
        Me.xtcMaster.Dock = System.Windows.Forms.DockStyle.Fill
        Me.xtcMaster.HeaderLocation = DevExpress.XtraTab.TabHeaderLocation.Top
        Me.xtcMaster.HeaderOrientation = DevExpress.XtraTab.TabOrientation.Horizontal
        Me.xtcMaster.Location = New System.Drawing.Point(0, 0)
        Me.xtcMaster.MultiLine = DevExpress.Utils.DefaultBoolean.[False]
        Me.xtcMaster.Name = "xtcMaster"
        Me.xtcMaster.SelectedTabPage = Me.xtpDashboard
        Me.xtcMaster.Size = New System.Drawing.Size(766, 536)
        Me.xtcMaster.TabIndex = 0
        Me.xtcMaster.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.xtpDashboard})
        '
        'xtpDashboard
        '
        Me.xtpDashboard.Name = "xtpDashboard"
        Me.xtpDashboard.PageVisible = False
        Me.xtpDashboard.Size = New System.Drawing.Size(680, 534)
        Me.xtpDashboard.Text = "Task Summary"
        '
        'dpm20030ProcessManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(766, 536)
        Me.Controls.Add(Me.xtcMaster)
        Me.Name = "dpm20030ProcessManager"
        Me.Text = "Process Manager"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.xtcMaster, System.ComponentModel.ISupportInitialize).EndInit()
        Me.xtcMaster.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents xtcMaster As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents xtpDashboard As DevExpress.XtraTab.XtraTabPage
End Class
