<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebug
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
        Me.components = New System.ComponentModel.Container
        Me.lstSip = New System.Windows.Forms.ListBox
        Me.Split = New System.Windows.Forms.SplitContainer
        Me.lstSessions = New System.Windows.Forms.ListBox
        Me.textbox = New System.Windows.Forms.TextBox
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.Split.Panel1.SuspendLayout()
        Me.Split.Panel2.SuspendLayout()
        Me.Split.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstSip
        '
        Me.lstSip.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstSip.FormattingEnabled = True
        Me.lstSip.IntegralHeight = False
        Me.lstSip.Location = New System.Drawing.Point(180, 0)
        Me.lstSip.Name = "lstSip"
        Me.lstSip.Size = New System.Drawing.Size(477, 252)
        Me.lstSip.TabIndex = 0
        '
        'Split
        '
        Me.Split.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Split.Location = New System.Drawing.Point(0, 0)
        Me.Split.Name = "Split"
        Me.Split.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'Split.Panel1
        '
        Me.Split.Panel1.Controls.Add(Me.lstSessions)
        Me.Split.Panel1.Controls.Add(Me.lstSip)
        '
        'Split.Panel2
        '
        Me.Split.Panel2.Controls.Add(Me.textbox)
        Me.Split.Size = New System.Drawing.Size(657, 343)
        Me.Split.SplitterDistance = 255
        Me.Split.TabIndex = 2
        '
        'lstSessions
        '
        Me.lstSessions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lstSessions.FormattingEnabled = True
        Me.lstSessions.IntegralHeight = False
        Me.lstSessions.Location = New System.Drawing.Point(0, 0)
        Me.lstSessions.Name = "lstSessions"
        Me.lstSessions.Size = New System.Drawing.Size(181, 252)
        Me.lstSessions.TabIndex = 2
        '
        'textbox
        '
        Me.textbox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.textbox.Location = New System.Drawing.Point(0, 0)
        Me.textbox.Multiline = True
        Me.textbox.Name = "textbox"
        Me.textbox.Size = New System.Drawing.Size(657, 84)
        Me.textbox.TabIndex = 1
        '
        'Timer3
        '
        Me.Timer3.Interval = 3000
        '
        'frmDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(657, 343)
        Me.Controls.Add(Me.Split)
        Me.Name = "frmDebug"
        Me.Text = "Debug"
        Me.Split.Panel1.ResumeLayout(False)
        Me.Split.Panel2.ResumeLayout(False)
        Me.Split.Panel2.PerformLayout()
        Me.Split.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstSip As System.Windows.Forms.ListBox
    Friend WithEvents Split As System.Windows.Forms.SplitContainer
    Friend WithEvents textbox As System.Windows.Forms.TextBox
    Friend WithEvents lstSessions As System.Windows.Forms.ListBox
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
End Class
