<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Dialogue
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.icoDialogue = New System.Windows.Forms.PictureBox()
        Me.pnlContent = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblDialogue0 = New System.Windows.Forms.Label()
        Me.lblDialogue1 = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.pnlButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.tmrTimeout = New System.Windows.Forms.Timer(Me.components)
        CType(Me.icoDialogue, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlContent.SuspendLayout()
        Me.SuspendLayout()
        '
        'icoDialogue
        '
        Me.icoDialogue.Dock = System.Windows.Forms.DockStyle.Left
        Me.icoDialogue.Location = New System.Drawing.Point(0, 0)
        Me.icoDialogue.Name = "icoDialogue"
        Me.icoDialogue.Size = New System.Drawing.Size(72, 160)
        Me.icoDialogue.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.icoDialogue.TabIndex = 0
        Me.icoDialogue.TabStop = False
        '
        'pnlContent
        '
        Me.pnlContent.AutoScroll = True
        Me.pnlContent.Controls.Add(Me.lblDialogue0)
        Me.pnlContent.Controls.Add(Me.lblDialogue1)
        Me.pnlContent.Controls.Add(Me.FlowLayoutPanel1)
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlContent.Location = New System.Drawing.Point(72, 0)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Padding = New System.Windows.Forms.Padding(6)
        Me.pnlContent.Size = New System.Drawing.Size(388, 160)
        Me.pnlContent.TabIndex = 1
        Me.pnlContent.WrapContents = False
        '
        'lblDialogue0
        '
        Me.lblDialogue0.AutoSize = True
        Me.lblDialogue0.MaximumSize = New System.Drawing.Size(360, 0)
        Me.lblDialogue0.Name = "lblDialogue0"
        Me.lblDialogue0.TabIndex = 0
        '
        'lblDialogue1
        '
        Me.lblDialogue1.AutoSize = True
        Me.lblDialogue1.MaximumSize = New System.Drawing.Size(360, 0)
        Me.lblDialogue1.Name = "lblDialogue1"
        Me.lblDialogue1.TabIndex = 1
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.TabIndex = 2
        '
        'pnlButtons
        '
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 160)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(6)
        Me.pnlButtons.Size = New System.Drawing.Size(460, 44)
        Me.pnlButtons.TabIndex = 2
        '
        'tmrTimeout
        '
        '
        'Dialogue
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 204)
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.icoDialogue)
        Me.Controls.Add(Me.pnlButtons)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Dialogue"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.icoDialogue, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlContent.ResumeLayout(False)
        Me.pnlContent.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents icoDialogue As System.Windows.Forms.PictureBox
    Friend WithEvents pnlContent As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents lblDialogue0 As System.Windows.Forms.Label
    Friend WithEvents lblDialogue1 As System.Windows.Forms.Label
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents pnlButtons As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents tmrTimeout As System.Windows.Forms.Timer
End Class
