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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblState = New System.Windows.Forms.Label()
        Me.btnTable = New System.Windows.Forms.Button()
        Me.btnStatistic = New System.Windows.Forms.Button()
        Me.btnSession = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(12, 12)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Text = "Server:"
        '
        'lblState
        '
        Me.lblState.AutoSize = True
        Me.lblState.Location = New System.Drawing.Point(12, 32)
        Me.lblState.Name = "lblState"
        Me.lblState.Text = "Not connected"
        '
        'btnTable
        '
        Me.btnTable.Location = New System.Drawing.Point(12, 60)
        Me.btnTable.Name = "btnTable"
        Me.btnTable.Size = New System.Drawing.Size(200, 26)
        Me.btnTable.TabIndex = 0
        Me.btnTable.Text = "&Table viewer..."
        '
        'btnStatistic
        '
        Me.btnStatistic.Location = New System.Drawing.Point(12, 92)
        Me.btnStatistic.Name = "btnStatistic"
        Me.btnStatistic.Size = New System.Drawing.Size(200, 26)
        Me.btnStatistic.TabIndex = 1
        Me.btnStatistic.Text = "&Statistic viewer..."
        '
        'btnSession
        '
        Me.btnSession.Location = New System.Drawing.Point(12, 124)
        Me.btnSession.Name = "btnSession"
        Me.btnSession.Size = New System.Drawing.Size(200, 26)
        Me.btnSession.TabIndex = 2
        Me.btnSession.Text = "Session &monitor..."
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(224, 162)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.lblState)
        Me.Controls.Add(Me.btnTable)
        Me.Controls.Add(Me.btnStatistic)
        Me.Controls.Add(Me.btnSession)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "UC Viewer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents lblState As System.Windows.Forms.Label
    Friend WithEvents btnTable As System.Windows.Forms.Button
    Friend WithEvents btnStatistic As System.Windows.Forms.Button
    Friend WithEvents btnSession As System.Windows.Forms.Button
End Class
