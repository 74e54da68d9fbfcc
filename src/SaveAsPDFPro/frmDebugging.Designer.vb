Namespace SaveAsPDFPro
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebugging
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDebugging))
        Me.cmdExceptionsChooseFolder = New C1.Win.C1Input.C1Button
        Me.RTB_DisplayText = New System.Windows.Forms.RichTextBox
        CType(Me.cmdExceptionsChooseFolder, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdExceptionsChooseFolder
        '
        Me.cmdExceptionsChooseFolder.Location = New System.Drawing.Point(335, 414)
        Me.cmdExceptionsChooseFolder.Name = "cmdExceptionsChooseFolder"
        Me.cmdExceptionsChooseFolder.Size = New System.Drawing.Size(129, 24)
        Me.cmdExceptionsChooseFolder.TabIndex = 12
        Me.cmdExceptionsChooseFolder.Text = "&Ok"
        Me.cmdExceptionsChooseFolder.UseVisualStyleBackColor = True
        Me.cmdExceptionsChooseFolder.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'RTB_DisplayText
        '
        Me.RTB_DisplayText.Location = New System.Drawing.Point(1, 1)
        Me.RTB_DisplayText.Name = "RTB_DisplayText"
        Me.RTB_DisplayText.Size = New System.Drawing.Size(798, 397)
        Me.RTB_DisplayText.TabIndex = 13
        Me.RTB_DisplayText.Text = ""
        '
        'frmDebugging
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.RTB_DisplayText)
        Me.Controls.Add(Me.cmdExceptionsChooseFolder)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmDebugging"
        Me.Text = "Debugging"
        CType(Me.cmdExceptionsChooseFolder, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdExceptionsChooseFolder As C1.Win.C1Input.C1Button
    Friend WithEvents RTB_DisplayText As System.Windows.Forms.RichTextBox
#End Region
End Class
End Namespace
