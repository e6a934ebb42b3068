Namespace DORDARO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DORDARO
    Inherits System.Windows.Forms.RibbonForm

    'Die Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DORDARO))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.Ribbon1 = New System.Windows.Forms.Ribbon()
        Me.RibbonButton1 = New System.Windows.Forms.RibbonButton()
        Me.RBTab1 = New System.Windows.Forms.RibbonTab()
        Me.RP_general = New System.Windows.Forms.RibbonPanel()
        Me.RB_search = New System.Windows.Forms.RibbonButton()
        Me.RB_abort = New System.Windows.Forms.RibbonButton()
        Me.RB_install = New System.Windows.Forms.RibbonButton()
        Me.RP_Infos = New System.Windows.Forms.RibbonPanel()
        Me.RTB_customer = New System.Windows.Forms.RibbonTextBox()
        Me.RTB_path = New System.Windows.Forms.RibbonTextBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.DGV = New System.Windows.Forms.DataGridView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ChK_restart = New System.Windows.Forms.CheckBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TSPM_Homepage = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSPM_showprot = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSPM_close = New System.Windows.Forms.ToolStripMenuItem()
        Me.lbl_copy = New System.Windows.Forms.Label()
        Me.TSP_Main = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Ribbon1
        '
        Me.Ribbon1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Ribbon1.Location = New System.Drawing.Point(0, 0)
        Me.Ribbon1.Minimized = False
        Me.Ribbon1.Name = "Ribbon1"
        '
        '
        '
        Me.Ribbon1.OrbDropDown.AutoSizeContentButtons = False
        Me.Ribbon1.OrbDropDown.BorderRoundness = 8
        Me.Ribbon1.OrbDropDown.Enabled = False
        Me.Ribbon1.OrbDropDown.Location = New System.Drawing.Point(0, 0)
        Me.Ribbon1.OrbDropDown.Name = ""
        Me.Ribbon1.OrbDropDown.OptionItemsPadding = 0
        Me.Ribbon1.OrbDropDown.Size = New System.Drawing.Size(0, 72)
        Me.Ribbon1.OrbDropDown.TabIndex = 0
        Me.Ribbon1.OrbImage = Global.My.Resources.Resources.JALNODOR_Icon_36
        '
        '
        '
        Me.Ribbon1.QuickAcessToolbar.Items.Add(Me.RibbonButton1)
        Me.Ribbon1.QuickAcessToolbar.Visible = False
        Me.Ribbon1.Size = New System.Drawing.Size(862, 130)
        Me.Ribbon1.TabIndex = 0
        Me.Ribbon1.Tabs.Add(Me.RBTab1)
        Me.Ribbon1.TabsMargin = New System.Windows.Forms.Padding(12, 26, 20, 0)
        Me.Ribbon1.Text = "Ribbon1"
        '
        'RibbonButton1
        '
        Me.RibbonButton1.Image = CType(resources.GetObject("RibbonButton1.Image"), System.Drawing.Image)
        Me.RibbonButton1.MaxSizeMode = System.Windows.Forms.RibbonElementSizeMode.Compact
        Me.RibbonButton1.SmallImage = CType(resources.GetObject("RibbonButton1.SmallImage"), System.Drawing.Image)
        Me.RibbonButton1.Text = "RibbonButton1"
        '
        'RBTab1
        '
        Me.RBTab1.Panels.Add(Me.RP_general)
        Me.RBTab1.Panels.Add(Me.RP_Infos)
        Me.RBTab1.Text = "Allgemein"
        '
        'RP_general
        '
        Me.RP_general.Items.Add(Me.RB_search)
        Me.RP_general.Items.Add(Me.RB_abort)
        Me.RP_general.Items.Add(Me.RB_install)
        Me.RP_general.Text = Nothing
        '
        'RB_search
        '
        Me.RB_search.Image = Global.My.Resources.Resources.Refresh32
        Me.RB_search.SmallImage = CType(resources.GetObject("RB_search.SmallImage"), System.Drawing.Image)
        Me.RB_search.Text = "Suchen"
        '
        'RB_abort
        '
        Me.RB_abort.Image = Global.My.Resources.Resources.delete32
        Me.RB_abort.SmallImage = CType(resources.GetObject("RB_abort.SmallImage"), System.Drawing.Image)
        Me.RB_abort.Text = "Abbrechen"
        '
        'RB_install
        '
        Me.RB_install.Image = Global.My.Resources.Resources.Anwenden
        Me.RB_install.SmallImage = CType(resources.GetObject("RB_install.SmallImage"), System.Drawing.Image)
        Me.RB_install.Text = "Installieren"
        '
        'RP_Infos
        '
        Me.RP_Infos.Items.Add(Me.RTB_customer)
        Me.RP_Infos.Items.Add(Me.RTB_path)
        Me.RP_Infos.Text = ""
        '
        'RTB_customer
        '
        Me.RTB_customer.AllowTextEdit = False
        Me.RTB_customer.LabelWidth = 40
        Me.RTB_customer.Text = "Kunde"
        Me.RTB_customer.TextBoxText = ""
        Me.RTB_customer.TextBoxWidth = 500
        '
        'RTB_path
        '
        Me.RTB_path.AllowTextEdit = False
        Me.RTB_path.LabelWidth = 40
        Me.RTB_path.Text = "Pfad"
        Me.RTB_path.TextBoxText = ""
        Me.RTB_path.TextBoxWidth = 500
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSP_Main})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 472)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(862, 22)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 130)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.DGV)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ProgressBar1)
        Me.SplitContainer1.Size = New System.Drawing.Size(862, 342)
        Me.SplitContainer1.SplitterDistance = 286
        Me.SplitContainer1.TabIndex = 2
        '
        'DGV
        '
        Me.DGV.AllowUserToAddRows = False
        Me.DGV.AllowUserToDeleteRows = False
        Me.DGV.AllowUserToResizeRows = False
        Me.DGV.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DGV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DGV.DefaultCellStyle = DataGridViewCellStyle1
        Me.DGV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.DGV.Location = New System.Drawing.Point(0, 0)
        Me.DGV.Name = "DGV"
        Me.DGV.RowHeadersVisible = False
        Me.DGV.RowTemplate.DefaultCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGV.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.DGV.Size = New System.Drawing.Size(862, 286)
        Me.DGV.TabIndex = 28
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 13)
        Me.Label1.TabIndex = 1
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(3, 3)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(856, 23)
        Me.ProgressBar1.TabIndex = 0
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipText = "JALNODOR suche nach Uodates..."
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "JALNODOR Updatemanager"
        Me.NotifyIcon1.Visible = True
        '
        'ChK_restart
        '
        Me.ChK_restart.AutoSize = True
        Me.ChK_restart.BackColor = System.Drawing.Color.Transparent
        Me.ChK_restart.Checked = True
        Me.ChK_restart.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChK_restart.Location = New System.Drawing.Point(267, 30)
        Me.ChK_restart.Name = "ChK_restart"
        Me.ChK_restart.Size = New System.Drawing.Size(146, 17)
        Me.ChK_restart.TabIndex = 3
        Me.ChK_restart.Text = "JALNODOR nach Update starten"
        Me.ChK_restart.UseVisualStyleBackColor = False
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSPM_Homepage, Me.TSPM_showprot, Me.TSPM_close})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(173, 70)
        '
        'TSPM_Homepage
        '
        Me.TSPM_Homepage.Name = "TSPM_Homepage"
        Me.TSPM_Homepage.Size = New System.Drawing.Size(172, 22)
        Me.TSPM_Homepage.Text = "JALNODOR Homepage"
        '
        'TSPM_showprot
        '
        Me.TSPM_showprot.Name = "TSPM_showprot"
        Me.TSPM_showprot.Size = New System.Drawing.Size(172, 22)
        Me.TSPM_showprot.Text = "Protokoll anzeigen"
        '
        'TSPM_close
        '
        Me.TSPM_close.Name = "TSPM_close"
        Me.TSPM_close.Size = New System.Drawing.Size(172, 22)
        Me.TSPM_close.Text = "Beenden"
        '
        'lbl_copy
        '
        Me.lbl_copy.AutoSize = True
        Me.lbl_copy.Location = New System.Drawing.Point(506, 31)
        Me.lbl_copy.Name = "lbl_copy"
        Me.lbl_copy.Size = New System.Drawing.Size(142, 13)
        Me.lbl_copy.TabIndex = 5
        Me.lbl_copy.Text = "© Musterfirma GmbH!"
        '
        'TSP_Main
        '
        Me.TSP_Main.Name = "TSP_Main"
        Me.TSP_Main.Size = New System.Drawing.Size(0, 17)
        '
        'DORDARO
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(862, 494)
        Me.Controls.Add(Me.lbl_copy)
        Me.Controls.Add(Me.ChK_restart)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.Ribbon1)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DORDARO"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "JALNODOR Updatemanager"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Ribbon1 As System.Windows.Forms.Ribbon
    Friend WithEvents RBTab1 As System.Windows.Forms.RibbonTab
    Friend WithEvents RP_general As System.Windows.Forms.RibbonPanel
    Friend WithEvents RB_search As System.Windows.Forms.RibbonButton
    Friend WithEvents RB_install As System.Windows.Forms.RibbonButton
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents DGV As System.Windows.Forms.DataGridView
    Friend WithEvents RB_abort As System.Windows.Forms.RibbonButton
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RP_Infos As System.Windows.Forms.RibbonPanel
    Friend WithEvents RTB_customer As System.Windows.Forms.RibbonTextBox
    Friend WithEvents RTB_path As System.Windows.Forms.RibbonTextBox
    Friend WithEvents RibbonButton1 As System.Windows.Forms.RibbonButton
    Friend WithEvents ChK_restart As System.Windows.Forms.CheckBox
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TSPM_close As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lbl_copy As System.Windows.Forms.Label
    Friend WithEvents TSPM_Homepage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSPM_showprot As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSP_Main As System.Windows.Forms.ToolStripStatusLabel

End Class
End Namespace
