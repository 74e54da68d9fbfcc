Namespace SaveAsPDFPro
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgress
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Public WithEvents lblEmailAddress As System.Windows.Forms.Label
    Public WithEvents lblProcessing As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgress))
        Dim Preferences1 As Gnostice.PDFOne.Preferences = New Gnostice.PDFOne.Preferences
        Dim RenderingSettings1 As Gnostice.PDFOne.RenderingSettings = New Gnostice.PDFOne.RenderingSettings
        Dim ImageSettings1 As Gnostice.PDFOne.ImageSettings = New Gnostice.PDFOne.ImageSettings
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.lblEmailAddress = New System.Windows.Forms.Label
        Me.lblProcessing = New System.Windows.Forms.Label
        Me.Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(18, 83)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(477, 15)
        Me.ProgressBar1.TabIndex = 1
        '
        'lblEmailAddress
        '
        Me.lblEmailAddress.BackColor = System.Drawing.SystemColors.Control
        Me.lblEmailAddress.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEmailAddress.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEmailAddress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEmailAddress.Location = New System.Drawing.Point(17, 38)
        Me.lblEmailAddress.Name = "lblEmailAddress"
        Me.lblEmailAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEmailAddress.Size = New System.Drawing.Size(476, 39)
        Me.lblEmailAddress.TabIndex = 2
        '
        'lblProcessing
        '
        Me.lblProcessing.BackColor = System.Drawing.SystemColors.Control
        Me.lblProcessing.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProcessing.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProcessing.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProcessing.Location = New System.Drawing.Point(17, 10)
        Me.lblProcessing.Name = "lblProcessing"
        Me.lblProcessing.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProcessing.Size = New System.Drawing.Size(431, 19)
        Me.lblProcessing.TabIndex = 0
        Me.lblProcessing.Text = "Processing"
        '
        'Cancel
        '
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(197, 110)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(120, 30)
        Me.Cancel.TabIndex = 3
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'Preferences1
        '
        RenderingSettings1.AnnotsRenderingRule = Gnostice.PDFOne.ItemsRenderingRule.ExcludeAllExceptTheseAnnots
        RenderingSettings1.FormfieldsRenderingRule = Gnostice.PDFOne.ItemsRenderingRule.ExcludeAllExceptTheseFormfields
        ImageSettings1.ColorMode = Gnostice.PDFOne.ColorMode.LogoColor
        RenderingSettings1.Image = ImageSettings1
        RenderingSettings1.ItemsToRender = Gnostice.PDFOne.ItemsToRender.Text Or Gnostice.PDFOne.ItemsToRender.Outlines Or Gnostice.PDFOne.ItemsToRender.Annotations Or Gnostice.PDFOne.ItemsToRender.Formfields Or Gnostice.PDFOne.ItemsToRender.Attachments
        Preferences1.RenderingSettings = RenderingSettings1
        '
        'frmProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(516, 152)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.lblEmailAddress)
        Me.Controls.Add(Me.lblProcessing)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 29)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProgress"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Save As PDF Status"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
End Namespace
