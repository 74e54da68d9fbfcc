' A progress dialog for a conversion. On load it applies the theme, loads the language strings,
' and fills its caption and label from them. Cancel raises CancelConversion for the owner to
' handle, and Done closes the form.
Imports ElnetoShared.CYSUtil

Namespace SaveAsPDFPro
Public Class frmProgress
    Private m_langStrings As Dictionary(Of String, String)

    Public Event CancelConversion()

    Public Sub Done()
        Me.Close()
    End Sub

    Private Sub frmProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo Form_Load_Error

        YSUtil_SetTheme(Me)
        ' This must run before SetControlsWithLocalStrings, which reads entries "230" and "231"
        ' from this dictionary.
        YSUtil_LoadLanguageStrings(m_langStrings, "SaveAsPDFPro")

        SetControlsWithLocalStrings()

        Exit Sub
Form_Load_Error:
        YSUtil_MsgBox("Error occurred loading form.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.frmProgress.Load")
    End Sub

    Private Sub SetControlsWithLocalStrings()
        Me.Text = YSUtil_GetHelpForControl(Me.m_langStrings, "230")
        lblProcessing.Text = YSUtil_GetHelpForControl(Me.m_langStrings, "231")
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        RaiseEvent CancelConversion()
    End Sub


End Class
End Namespace
