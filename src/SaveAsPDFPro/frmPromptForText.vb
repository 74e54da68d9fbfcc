' Shows an editable text box seeded from PromptForText, and copies the edited text back into that
' property only when OK is clicked. Because Load reads the property, callers must set it before
' the form loads and read it back afterwards.
Namespace SaveAsPDFPro
Public Class frmPromptForText

    Private m_PromptForText As String

    Public Property PromptForText As String
        Get
            Return m_PromptForText
        End Get
        Set(value As String)
            m_PromptForText = value
        End Set
    End Property

    Private Sub FrmPromptForText_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ElnetoShared.CYSUtil.YSUtil_SetTheme(Me)

        TxtPromptForText.Text = PromptForText
        ' Places the caret after the last character before the box takes focus.
        TxtPromptForText.SelectionStart = TxtPromptForText.Text.Length
        TxtPromptForText.Select()
        Me.SetTopLevel(True)

    End Sub

    Private Sub CmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        PromptForText = TxtPromptForText.Text
    End Sub

End Class
End Namespace
