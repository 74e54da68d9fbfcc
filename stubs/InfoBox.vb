' Stand-in for InfoBox, the message box library: a small modal Windows Forms dialog with a "Don't show this again" check box.
Namespace InfoBox
    Public Enum InformationBoxCheckBox
        Show
    End Enum
    Public Enum InformationBoxOrder
        TopMost
    End Enum
    Public Class InformationBox
        Public Shared Function Show(text As String, ByRef checkState As CheckState, title As String, icon As Icon, checkBox As InformationBoxCheckBox, order As InformationBoxOrder) As DialogResult
            Using f As New Form With {.Text = title, .Icon = icon, .TopMost = order = InformationBoxOrder.TopMost, .FormBorderStyle = FormBorderStyle.FixedDialog,
                                      .MaximizeBox = False, .MinimizeBox = False, .StartPosition = FormStartPosition.CenterScreen, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                Dim p As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(10)}
                Dim cb As New CheckBox With {.Text = "Don't show this again", .AutoSize = True, .Checked = checkState = CheckState.Checked, .Visible = checkBox = InformationBoxCheckBox.Show}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
                p.Controls.AddRange({New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(420, 0)}, cb, ok})
                f.Controls.Add(p)
                f.AcceptButton = ok
                Show = f.ShowDialog()
                checkState = cb.CheckState
            End Using
        End Function
    End Class
End Namespace
