<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbPlugin = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnConfigure = New System.Windows.Forms.Button()
        Me.Tabs = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.grdSample = New System.Windows.Forms.DataGridView()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.grdAdd = New System.Windows.Forms.DataGridView()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.grdUpdate = New System.Windows.Forms.DataGridView()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.grdReject = New System.Windows.Forms.DataGridView()
        Me.btnSample = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.StatusBar = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusProgess = New System.Windows.Forms.ToolStripProgressBar()
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.Tabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.grdSample, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        CType(Me.grdAdd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        CType(Me.grdUpdate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        CType(Me.grdReject, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(145, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Step 1 - Select a data source"
        '
        'cmbPlugin
        '
        Me.cmbPlugin.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPlugin.FormattingEnabled = True
        Me.cmbPlugin.Location = New System.Drawing.Point(202, 22)
        Me.cmbPlugin.Name = "cmbPlugin"
        Me.cmbPlugin.Size = New System.Drawing.Size(237, 21)
        Me.cmbPlugin.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 55)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(169, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Step 2 - Configure the data source"
        '
        'btnConfigure
        '
        Me.btnConfigure.Location = New System.Drawing.Point(347, 50)
        Me.btnConfigure.Name = "btnConfigure"
        Me.btnConfigure.Size = New System.Drawing.Size(92, 23)
        Me.btnConfigure.TabIndex = 5
        Me.btnConfigure.Text = "&Configure"
        Me.btnConfigure.UseVisualStyleBackColor = True
        '
        'Tabs
        '
        Me.Tabs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Tabs.Controls.Add(Me.TabPage1)
        Me.Tabs.Controls.Add(Me.TabPage2)
        Me.Tabs.Controls.Add(Me.TabPage3)
        Me.Tabs.Controls.Add(Me.TabPage4)
        Me.Tabs.Location = New System.Drawing.Point(15, 152)
        Me.Tabs.Name = "Tabs"
        Me.Tabs.SelectedIndex = 0
        Me.Tabs.Size = New System.Drawing.Size(427, 161)
        Me.Tabs.TabIndex = 6
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.grdSample)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(419, 135)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Sample data"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'grdSample
        '
        Me.grdSample.AllowUserToAddRows = False
        Me.grdSample.AllowUserToDeleteRows = False
        Me.grdSample.AllowUserToOrderColumns = True
        Me.grdSample.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdSample.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdSample.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdSample.Location = New System.Drawing.Point(3, 3)
        Me.grdSample.Name = "grdSample"
        Me.grdSample.ReadOnly = True
        Me.grdSample.Size = New System.Drawing.Size(413, 129)
        Me.grdSample.TabIndex = 1
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.grdAdd)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(419, 135)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Added rows"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'grdAdd
        '
        Me.grdAdd.AllowUserToAddRows = False
        Me.grdAdd.AllowUserToDeleteRows = False
        Me.grdAdd.AllowUserToOrderColumns = True
        Me.grdAdd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdAdd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdAdd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdAdd.Location = New System.Drawing.Point(3, 3)
        Me.grdAdd.Name = "grdAdd"
        Me.grdAdd.ReadOnly = True
        Me.grdAdd.Size = New System.Drawing.Size(413, 129)
        Me.grdAdd.TabIndex = 2
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.grdUpdate)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(419, 135)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Updated rows"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'grdUpdate
        '
        Me.grdUpdate.AllowUserToAddRows = False
        Me.grdUpdate.AllowUserToDeleteRows = False
        Me.grdUpdate.AllowUserToOrderColumns = True
        Me.grdUpdate.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdUpdate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdUpdate.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdUpdate.Location = New System.Drawing.Point(3, 3)
        Me.grdUpdate.Name = "grdUpdate"
        Me.grdUpdate.ReadOnly = True
        Me.grdUpdate.Size = New System.Drawing.Size(413, 129)
        Me.grdUpdate.TabIndex = 3
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.grdReject)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(419, 135)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Rejected rows"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'grdReject
        '
        Me.grdReject.AllowUserToAddRows = False
        Me.grdReject.AllowUserToDeleteRows = False
        Me.grdReject.AllowUserToOrderColumns = True
        Me.grdReject.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdReject.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdReject.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdReject.Location = New System.Drawing.Point(3, 3)
        Me.grdReject.Name = "grdReject"
        Me.grdReject.ReadOnly = True
        Me.grdReject.Size = New System.Drawing.Size(413, 129)
        Me.grdReject.TabIndex = 1
        '
        'btnSample
        '
        Me.btnSample.Enabled = False
        Me.btnSample.Location = New System.Drawing.Point(347, 79)
        Me.btnSample.Name = "btnSample"
        Me.btnSample.Size = New System.Drawing.Size(92, 23)
        Me.btnSample.TabIndex = 8
        Me.btnSample.Text = "&Start"
        Me.btnSample.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 84)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(128, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Step 3 - Test sample data"
        '
        'btnImport
        '
        Me.btnImport.Enabled = False
        Me.btnImport.Location = New System.Drawing.Point(347, 108)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(92, 23)
        Me.btnImport.TabIndex = 10
        Me.btnImport.Text = "Im&port"
        Me.btnImport.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 113)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Step 4 - Import data"
        '
        'StatusBar
        '
        Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.StatusProgess, Me.StatusLabel})
        Me.StatusBar.Location = New System.Drawing.Point(0, 327)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Size = New System.Drawing.Size(454, 22)
        Me.StatusBar.TabIndex = 11
        Me.StatusBar.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 17)
        Me.ToolStripStatusLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StatusProgess
        '
        Me.StatusProgess.Name = "StatusProgess"
        Me.StatusProgess.Size = New System.Drawing.Size(100, 16)
        Me.StatusProgess.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.StatusProgess.Visible = False
        '
        'StatusLabel
        '
        Me.StatusLabel.BackColor = System.Drawing.SystemColors.Control
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(0, 17)
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(454, 349)
        Me.Controls.Add(Me.StatusBar)
        Me.Controls.Add(Me.btnImport)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnSample)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Tabs)
        Me.Controls.Add(Me.btnConfigure)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cmbPlugin)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(470, 385)
        Me.Name = "frmMain"
        Me.Text = "Import Contacts"
        Me.Tabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        CType(Me.grdSample, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        CType(Me.grdAdd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        CType(Me.grdUpdate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        CType(Me.grdReject, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusBar.ResumeLayout(False)
        Me.StatusBar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbPlugin As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnConfigure As System.Windows.Forms.Button
    Friend WithEvents Tabs As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents btnSample As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusProgess As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents grdReject As System.Windows.Forms.DataGridView
    Friend WithEvents grdSample As System.Windows.Forms.DataGridView
    Friend WithEvents grdAdd As System.Windows.Forms.DataGridView
    Friend WithEvents grdUpdate As System.Windows.Forms.DataGridView

End Class
