' Shows text supplied by the caller in a dialog. DisplayText must be set before the form loads,
' because Load copies it into the rich text box only once. The button just closes the form.
Namespace SaveAsPDFPro
Public Class frmDebugging
    Private m_DisplayText As String

    Public Property DisplayText() As String
        Get
            DisplayText = m_DisplayText
        End Get
        Set(ByVal Value As String)
            m_DisplayText = Value
        End Set
    End Property

    Private Sub cmdExceptionsChooseFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExceptionsChooseFolder.Click
        Me.Close()
    End Sub

    Private Sub frmDebugging_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.RTB_DisplayText.Text = m_DisplayText
    End Sub
End Class
End Namespace
