Option Strict Off
Option Explicit On

Namespace SaveAsPDFPro.SaveAsPDFShared
''' <summary>
''' A rule's list of monitored folders, zero-based.
''' </summary>
Public Class COutlookFolders

    Private ReadOnly m_folders As New List(Of COutlookFolder)

    Public ReadOnly Property Count() As Integer
        Get
            Return m_folders.Count
        End Get
    End Property

    Public Function Item(ByVal index As Integer) As COutlookFolder
        Return m_folders(index)
    End Function

    Public Sub Add(ByVal folder As COutlookFolder)
        m_folders.Add(folder)
    End Sub

    ''' <summary>
    ''' True when a folder with the same EntryId and StoreId is in the list.
    ''' </summary>
    Public Function Find(ByVal folder As COutlookFolder) As Boolean
        Return m_folders.Exists(Function(f) f.EntryId = folder.EntryId And f.StoreId = folder.StoreId)
    End Function

    Public Function AsAList(ByVal separator As String) As String
        Return String.Join(separator, m_folders.Select(Function(f) f.FullPathName))
    End Function

    ''' <summary>
    ''' The MonitoredFolders element that CRules reads back: attribute 0 is the EntryId, attribute 1
    ''' the StoreId, and the text is the folder's full path.
    ''' </summary>
    Public Function ToXML(ByVal indent As String) As String
        Dim xml As String = indent & "<MonitoredFolders>" & vbCrLf
        For Each f As COutlookFolder In m_folders
            xml = xml & indent & "  <Folder EntryId=""" & f.EntryId & """ StoreId=""" & f.StoreId & """>" & XMLEncode(f.FullPathName) & "</Folder>" & vbCrLf
        Next
        Return xml & indent & "</MonitoredFolders>" & vbCrLf
    End Function

End Class
End Namespace
