Option Strict Off
Option Explicit On

Namespace SaveAsPDFPro.SaveAsPDFShared
''' <summary>
''' A mail folder as a rule stores it: its name, full path and the ids that find it again.
''' </summary>
Public Class COutlookFolder

    Public Property Name As String = ""
    Public Property FullPathName As String = ""
    Public Property EntryId As String = ""
    Public Property StoreId As String = ""

    ''' <summary>
    ''' Nothing when the folder can't be found.
    ''' </summary>
    Public Function FetchRDOFolder(ByVal rdoSession As Redemption.RDOSession) As Redemption.RDOFolder
        On Error Resume Next
        FetchRDOFolder = rdoSession.GetFolderFromID(EntryId, StoreId)
    End Function

    ''' <summary>
    ''' Nothing when the folder can't be found.
    ''' </summary>
    Public Function FetchOutlookFolder(ByVal olApp As Microsoft.Office.Interop.Outlook.Application) As Microsoft.Office.Interop.Outlook.MAPIFolder
        On Error Resume Next
        FetchOutlookFolder = olApp.GetNamespace("MAPI").GetFolderFromID(EntryId, StoreId)
    End Function

End Class
End Namespace
