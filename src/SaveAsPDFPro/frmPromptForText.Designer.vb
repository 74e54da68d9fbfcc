Namespace SaveAsPDFPro
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPromptForText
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
        cmdCancel = New C1.Win.C1Input.C1Button()
        cmdOk = New C1.Win.C1Input.C1Button()
        Label1 = New Label()
        TxtPromptForText = New TextBox()
        CType(cmdCancel, ComponentModel.ISupportInitialize).BeginInit()
        CType(cmdOk, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' cmdCancel
        ' 
        cmdCancel.DialogResult = DialogResult.Cancel
        cmdCancel.Location = New Point(147, 64)
        cmdCancel.Name = "cmdCancel"
        cmdCancel.Size = New Size(103, 26)
        cmdCancel.TabIndex = 14
        cmdCancel.Text = "&Cancel"
        cmdCancel.UseVisualStyleBackColor = True
        cmdCancel.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        ' 
        ' cmdOk
        ' 
        cmdOk.DialogResult = DialogResult.OK
        cmdOk.Location = New Point(22, 64)
        cmdOk.Name = "cmdOk"
        cmdOk.Size = New Size(94, 26)
        cmdOk.TabIndex = 13
        cmdOk.Text = "&OK"
        cmdOk.UseVisualStyleBackColor = True
        cmdOk.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(9, 9)
        Label1.Name = "Label1"
        Label1.Size = New Size(159, 13)
        Label1.TabIndex = 15
        Label1.Text = "Input text to be included in path."
        ' 
        ' TxtPromptForText
        ' 
        TxtPromptForText.Location = New Point(12, 25)
        TxtPromptForText.Name = "TxtPromptForText"
        TxtPromptForText.Size = New Size(255, 20)
        TxtPromptForText.TabIndex = 16
        ' 
        ' frmPromptForText
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(286, 100)
        Controls.Add(TxtPromptForText)
        Controls.Add(Label1)
        Controls.Add(cmdCancel)
        Controls.Add(cmdOk)
        FormBorderStyle = FormBorderStyle.Fixed3D
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmPromptForText"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "Prompt For Text"
        TopMost = True
        CType(cmdCancel, ComponentModel.ISupportInitialize).EndInit()
        CType(cmdOk, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents cmdCancel As C1.Win.C1Input.C1Button
    Friend WithEvents cmdOk As C1.Win.C1Input.C1Button
    Friend WithEvents Label1 As Label
    Friend WithEvents TxtPromptForText As TextBox
End Class
End Namespace
