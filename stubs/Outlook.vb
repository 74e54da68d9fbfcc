' Stand-in for the mail client's object model (Microsoft.Office.Interop.Outlook) over the mail store on disk that
' stubs/Redemption.vb reads and writes. The host makes an Application over a store root, sets the Explorer's
' CurrentFolder and Selection, and opens Inspectors on items; a mail is put into a folder by copying its .eml file there.
Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Class Application
        Private ReadOnly N As [NameSpace]
        Private ReadOnly E As Explorer

        Public Sub New(storeRoot As String)
            N = New [NameSpace](New Redemption.RDOStore(storeRoot))
            E = New Explorer With {.CurrentFolder = N.GetDefaultFolder(OlDefaultFolders.olFolderInbox)}
        End Sub

        Public Function GetNamespace(type As String) As [NameSpace]
            Return N
        End Function

        Public Function ActiveExplorer() As Explorer
            Return E
        End Function

        ''' <summary>The inspector window in front, Nothing when none is open; the host sets it as it opens one.</summary>
        Public Property ActiveInspector As Inspector

        ''' <summary>
        ''' This is a fixed value, whereas Outlook reports the build that is installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0.0.0"
        Public ReadOnly Property LanguageSettings As New LanguageSettings
    End Class

    Public Class LanguageSettings
        ''' <summary>The header labels this client prints are English (US), 1033.</summary>
        Public Function LanguageID(id As Object) As Integer
            ' The id is ignored and 1033 always comes back, whereas Outlook returns the language
            ' the client is set to.
            Return 1033
        End Function
    End Class

    Public Class [NameSpace]
        Private ReadOnly S As Redemption.RDOStore
        Friend Sub New(store As Redemption.RDOStore)
            S = store
        End Sub

        ''' <summary>The open store; Redemption's RDOSession.MAPIOBJECT takes it to open the same store.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return S
            End Get
        End Property

        Public Function GetDefaultFolder(folderType As OlDefaultFolders) As MAPIFolder
            Return New MAPIFolder(S, S.DefaultRel(folderType))
        End Function

        Public Function GetFolderFromID(entryID As String, Optional storeID As String = "") As MAPIFolder
            Dim r = S.Find(entryID, storeID, True)
            Return If(r Is Nothing, Nothing, New MAPIFolder(S, r))
        End Function
    End Class

    Public Class MAPIFolder
        Inherits Redemption.RDOFolder2
        Friend Sub New(store As Redemption.RDOStore, relPath As String)
            MyBase.New(store, relPath)
        End Sub

        Public ReadOnly Property FullFolderPath As String
            Get
                Return FolderPath
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders(Me)
            End Get
        End Property

        ''' <summary>The folder's mails (MailItem, MeetingItem or PostItem by message class), by file name.</summary>
        Public Shadows ReadOnly Property Items As Items
            Get
                Dim i As New Items
                For Each m In MyBase.Items
                    i.L.Add(MailItem.Make(m))
                Next
                Return i
            End Get
        End Property
    End Class

    Public Class Folders
        Inherits Redemption.RDOList(Of MAPIFolder)
        Private ReadOnly P As MAPIFolder

        Friend Sub New(parent As MAPIFolder)
            P = parent
            For Each d In Directory.GetDirectories(P.S.Full(P.R)).OrderBy(Function(x) x, StringComparer.Ordinal)
                L.Add(New MAPIFolder(P.S, P.S.Rel(d)))
            Next
        End Sub

        Public Function Add(name As String, Optional type As Object = Nothing) As MAPIFolder
            Dim f As New MAPIFolder(P.S, If(P.R = "", name, P.R & "\" & name))
            Directory.CreateDirectory(P.S.Full(f.R))
            L.Add(f)
            Return f
        End Function
    End Class

    Public Class Items
        Inherits Redemption.RDOList(Of Object)
    End Class

    Public Class MailItem
        Inherits Redemption.RDOMail
        Friend Sub New(m As Redemption.RDOMail)
            MyBase.New(m.S, m.Src, m.M)
        End Sub

        Friend Shared Function Make(m As Redemption.RDOMail) As MailItem
            Dim c = m.MessageClass.ToUpperInvariant()
            If c.StartsWith("IPM.SCHEDULE.MEETING") Then Return New MeetingItem(m)
            If c.StartsWith("IPM.POST") Then Return New PostItem(m)
            Return New MailItem(m)
        End Function

        ''' <summary>The folder that holds the item, as the mail client's folder.</summary>
        Public Shadows ReadOnly Property Parent As MAPIFolder
            Get
                Return If(MyBase.Parent Is Nothing, Nothing, New MAPIFolder(S, MyBase.Parent.R))
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean
            Get
                Return Not Dirty
            End Get
        End Property

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return New PropertyAccessor(Me)
            End Get
        End Property
    End Class

    Public Class MeetingItem
        Inherits MailItem
        Friend Sub New(m As Redemption.RDOMail)
            MyBase.New(m)
        End Sub
    End Class

    Public Class PostItem
        Inherits MailItem
        Friend Sub New(m As Redemption.RDOMail)
            MyBase.New(m)
        End Sub
    End Class

    Public Class PropertyAccessor
        Private ReadOnly M As MailItem
        Friend Sub New(item As MailItem)
            M = item
        End Sub

        Public Function GetProperty(schemaName As String) As Object
            ' Only PR_SECURITY_FLAGS can be read here and any other name throws, whereas Outlook's
            ' GetProperty reads any MAPI property the item has.
            Return M.Fields(schemaName)
        End Function
    End Class

    Public Class Explorer
        Public Property CurrentFolder As MAPIFolder
        Public ReadOnly Property Selection As New Selection
    End Class

    Public Class Selection
        Inherits Redemption.RDOList(Of Object)
        ''' <summary>
        ''' The host fills this Selection through Add and Clear. Outlook's Selection has neither and
        ''' follows what the user selects.
        ''' </summary>
        Public Sub Add(item As Object)
            L.Add(item)
        End Sub
        Public Sub Clear()
            L.Clear()
        End Sub
    End Class

    Public Class Inspector
        Public ReadOnly Property CurrentItem As Object
        Public Sub New(item As Object)
            CurrentItem = item
        End Sub
    End Class

    ''' <summary>
    ''' This class is empty, whereas Outlook's Categories collection holds the categories defined in
    ''' the profile.
    ''' </summary>
    Public Class Categories
    End Class

End Namespace
