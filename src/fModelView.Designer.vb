<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fModelView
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
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.ToolReset = New System.Windows.Forms.ToolStripButton
        Me.ToolZoomIn = New System.Windows.Forms.ToolStripButton
        Me.ToolZoomOut = New System.Windows.Forms.ToolStripButton
        Me.ToolRotate = New System.Windows.Forms.ToolStripButton
        Me.ToolPan = New System.Windows.Forms.ToolStripButton
        Me.picMain = New System.Windows.Forms.PictureBox
        Me.ToolStrip1.SuspendLayout()
        CType(Me.picMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolReset, Me.ToolZoomIn, Me.ToolZoomOut, Me.ToolRotate, Me.ToolPan})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(695, 27)
        Me.ToolStrip1.TabIndex = 2
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolReset
        '
        Me.ToolReset.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolReset.Image = My.Resources.Resources.tsRestoreFullView20
        Me.ToolReset.ImageTransparentColor = System.Drawing.Color.White
        Me.ToolReset.Name = "ToolReset"
        Me.ToolReset.Size = New System.Drawing.Size(24, 24)
        Me.ToolReset.Text = "ToolStripButton1"
        '
        'ToolZoomIn
        '
        Me.ToolZoomIn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolZoomIn.Image = My.Resources.Resources.tsZoomInOneStep20
        Me.ToolZoomIn.ImageTransparentColor = System.Drawing.Color.White
        Me.ToolZoomIn.Name = "ToolZoomIn"
        Me.ToolZoomIn.Size = New System.Drawing.Size(24, 24)
        Me.ToolZoomIn.Text = "ToolStripButton2"
        Me.ToolZoomIn.TextDirection = System.Windows.Forms.ToolStripTextDirection.Horizontal
        '
        'ToolZoomOut
        '
        Me.ToolZoomOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolZoomOut.Image = My.Resources.Resources.tsZoomOutOneStep20
        Me.ToolZoomOut.ImageTransparentColor = System.Drawing.Color.White
        Me.ToolZoomOut.Name = "ToolZoomOut"
        Me.ToolZoomOut.Size = New System.Drawing.Size(24, 24)
        Me.ToolZoomOut.Text = "ToolStripButton3"
        '
        'ToolRotate
        '
        Me.ToolRotate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolRotate.Image = My.Resources.Resources.tsRotate3DView20
        Me.ToolRotate.ImageTransparentColor = System.Drawing.Color.White
        Me.ToolRotate.Name = "ToolRotate"
        Me.ToolRotate.Size = New System.Drawing.Size(24, 24)
        Me.ToolRotate.Text = "ToolStripButton4"
        '
        'ToolPan
        '
        Me.ToolPan.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolPan.Image = My.Resources.Resources.msPan20
        Me.ToolPan.ImageTransparentColor = System.Drawing.Color.White
        Me.ToolPan.Name = "ToolPan"
        Me.ToolPan.Size = New System.Drawing.Size(24, 24)
        Me.ToolPan.Text = "ToolStripButton1"
        '
        'picMain
        '
        Me.picMain.BackColor = System.Drawing.Color.White
        Me.picMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picMain.Location = New System.Drawing.Point(0, 27)
        Me.picMain.Margin = New System.Windows.Forms.Padding(2)
        Me.picMain.Name = "picMain"
        Me.picMain.Size = New System.Drawing.Size(695, 410)
        Me.picMain.TabIndex = 0
        Me.picMain.TabStop = False
        '
        'fModelView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(695, 437)
        Me.Controls.Add(Me.picMain)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fModelView"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Model View"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.picMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents picMain As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolReset As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolZoomIn As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolZoomOut As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolRotate As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolPan As System.Windows.Forms.ToolStripButton
End Class
