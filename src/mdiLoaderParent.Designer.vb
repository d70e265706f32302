<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mdiLoaderParent
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.mnuSendMfgData = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSendMfgDataWithSound = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSendEEData = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSendMfgData, Me.mnuSendMfgDataWithSound, Me.mnuSendEEData})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.TabIndex = 0
        '
        'mnuSendMfgData
        '
        Me.mnuSendMfgData.Name = "mnuSendMfgData"
        Me.mnuSendMfgData.Text = "Serial Number Data to Engine"
        '
        'mnuSendMfgDataWithSound
        '
        Me.mnuSendMfgDataWithSound.Name = "mnuSendMfgDataWithSound"
        Me.mnuSendMfgDataWithSound.Text = "Serial Number Data and Sound File"
        '
        'mnuSendEEData
        '
        Me.mnuSendEEData.Name = "mnuSendEEData"
        Me.mnuSendEEData.Text = "EE Data to Remote"
        '
        'mdiLoaderParent
        '
        Me.ClientSize = New System.Drawing.Size(760, 620)
        Me.Controls.Add(Me.MenuStrip1)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "mdiLoaderParent"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Loader"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuSendMfgData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendMfgDataWithSound As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendEEData As System.Windows.Forms.ToolStripMenuItem
End Class
