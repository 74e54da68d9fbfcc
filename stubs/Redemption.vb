' Stand-in for Redemption (RDO), the MAPI library: sessions, folders and messages over a mail store kept on disk.
' A store is a root folder; each sub-folder is a mail folder; each message is one .eml file (MimeKit).
' What MIME has no place for is kept in X- headers: X-Message-Class, X-Categories, X-Unread, X-Unsent, X-Security-Flags.
' EntryID = hex of the UTF-8 path relative to the root ("\" separators), StoreID = hex of the root's full path.
Imports System.Text.RegularExpressions
Imports MimeKit

Namespace Redemption

    Public Enum rdoSaveAsType
        olTXT = 0
        olMSG = 3
        olHTML = 5
        olVCal = 7
        olMSGUnicode = 9
    End Enum

    Public Enum rdoDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum TxStoreKind
        skPstUnicode = 2
        skDelegateExchangeMailbox = 4
    End Enum

    ''' <summary>1-based list, as RDO and Outlook collections are.</summary>
    Public Class RDOList(Of T)
        Implements IEnumerable
        Friend L As New List(Of T)
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return L(index - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
    End Class

    Public Class RDOStore
        Friend ReadOnly Root As String
        ''' <summary>
        ''' Default folders are found by these fixed English folder names and are made when missing.
        ''' Redemption finds them through the store's own default-folder ids, whatever they are
        ''' named.
        ''' </summary>
        Private Shared ReadOnly Defaults As New Dictionary(Of Integer, String) From {{3, "Deleted Items"}, {4, "Outbox"}, {5, "Sent Items"}, {6, "Inbox"}, {16, "Drafts"}}

        Friend Sub New(storeRoot As String)
            Root = Path.GetFullPath(storeRoot).TrimEnd(Path.DirectorySeparatorChar)
            Directory.CreateDirectory(Root)
        End Sub

        Public ReadOnly Property StoreID As String
            Get
                Return ToId(Root)
            End Get
        End Property

        Public ReadOnly Property StoreKind As TxStoreKind
            Get
                ' The kind is fixed here, even for RDOExchangeMailboxStore, whereas Redemption
                ' reports the kind of store that is actually open.
                Return TxStoreKind.skPstUnicode
            End Get
        End Property

        Friend Function Full(rel As String) As String
            Return Path.Combine(Root, rel.Replace("\"c, Path.DirectorySeparatorChar))
        End Function

        ''' <summary>Path relative to the root with "\" separators; Nothing when outside the store.</summary>
        Friend Function Rel(fullPath As String) As String
            fullPath = Path.GetFullPath(fullPath)
            If Not (fullPath & Path.DirectorySeparatorChar).StartsWith(Root & Path.DirectorySeparatorChar) Then Return Nothing
            Return fullPath.Substring(Root.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "\"c)
        End Function

        Friend Function FolderPath(r As String) As String
            Return "\\" & Path.GetFileName(Root) & If(r = "", "", "\" & r)
        End Function

        ''' <summary>The default folder's relative path; the folder is made when missing.</summary>
        Friend Function DefaultRel(kind As Integer) As String
            Directory.CreateDirectory(Full(Defaults(kind)))
            Return Defaults(kind)
        End Function

        ''' <summary>Relative path of an id of this store, Nothing when the id is not one or the item is gone.</summary>
        Friend Function Find(entryID As String, storeID As String, folder As Boolean) As String
            If storeID <> "" AndAlso Not storeID.Equals(Me.StoreID, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim r = FromId(entryID)
            If r Is Nothing Then Return Nothing
            Return If(If(folder, Directory.Exists(Full(r)), File.Exists(Full(r))), r, Nothing)
        End Function

        Friend Shared Function ToId(s As String) As String
            Return BitConverter.ToString(System.Text.Encoding.UTF8.GetBytes(s)).Replace("-", "")
        End Function

        Friend Shared Function FromId(id As String) As String
            Try
                Return System.Text.Encoding.UTF8.GetString(Enumerable.Range(0, id.Length \ 2).Select(Function(i) Convert.ToByte(id.Substring(i * 2, 2), 16)).ToArray())
            Catch
                Return Nothing
            End Try
        End Function
    End Class

    Public Class RDOExchangeMailboxStore
        Inherits RDOStore
        Public Property Owner As RDOAddressEntry
        Friend Sub New(storeRoot As String)
            MyBase.New(storeRoot)
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        Private S As RDOStore

        ''' <summary>Set from the mail client's NameSpace.MAPIOBJECT: the store it has open.</summary>
        Public Property MAPIOBJECT As Object
            Get
                Return S
            End Get
            Set(value As Object)
                S = CType(value, RDOStore)
            End Set
        End Property

        Public Function GetFolderFromID(entryID As String, Optional storeID As String = "") As RDOFolder
            Dim r = S.Find(entryID, storeID, True)
            Return If(r Is Nothing, Nothing, New RDOFolder(S, r))
        End Function

        ''' <summary>Takes a FolderPath ("\\Store\Inbox\Sub").</summary>
        Public Function GetFolderFromPath(folderPath As String) As RDOFolder
            If folderPath.StartsWith("\\") Then
                Dim i = folderPath.IndexOf("\"c, 2)
                folderPath = If(i < 0, "", folderPath.Substring(i + 1))
            End If
            ' The store name after the leading "\\" is dropped, and the rest is looked up only in
            ' the open store. Redemption picks the store by that name.
            Return GetFolderFromID(RDOStore.ToId(folderPath.Trim("\"c)))
        End Function

        Public Function GetMessageFromID(entryID As String, Optional storeID As String = "") As RDOMail
            Dim r = S.Find(entryID, storeID, False)
            Return If(r Is Nothing, Nothing, New RDOMail(S, S.Full(r)))
        End Function

        Public Function GetDefaultFolder(folderType As rdoDefaultFolders) As RDOFolder
            Return New RDOFolder(S, S.DefaultRel(folderType))
        End Function

        ''' <summary>A message file of this store's format (.eml bytes), outside any folder.</summary>
        Public Function GetMessageFromMsgFile(fileName As String, Optional create As Boolean = False) As RDOMail
            Return New RDOMail(S, fileName, If(create, New MimeMessage(), Nothing))
        End Function

        ''' <summary>The RDO object for the same folder or message file as a mail client object.</summary>
        Public Function GetRDOObjectFromOutlookObject(outlookObject As Object, Optional encrypted As Boolean = False) As Object
            Dim f = TryCast(outlookObject, RDOFolder2)
            If f IsNot Nothing Then Return New RDOFolder(f.S, f.R)
            Dim m As RDOMail = outlookObject
            Return If(encrypted, New RDOEncryptedMessage(m.S, m.Src), New RDOMail(m.S, m.Src))
        End Function

        Public Function CompareEntryIDs(entryID1 As String, entryID2 As String) As Boolean
            ' This is an ordinal, case-insensitive text match. Redemption asks MAPI, which can
            ' report two differently encoded ids for the same item as equal.
            Return String.Equals(entryID1, entryID2, StringComparison.OrdinalIgnoreCase)
        End Function

        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                ' This gives the Windows user name with no address, whereas Redemption gives the
                ' address entry of the profile's mailbox owner.
                Return New RDOAddressEntry With {.Name = Environment.UserName, .Address = ""}
            End Get
        End Property

        Public ReadOnly Property CurrentWindowsUser As RDOAddressEntry
            Get
                Return CurrentUser
            End Get
        End Property
    End Class

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils
        ''' <summary>Messages are read whole and no file is held open, so there is nothing to release.</summary>
        Public Sub Cleanup()
        End Sub
    End Class

    Public Class RDOFolder2
        Friend ReadOnly S As RDOStore, R As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property StoreID As String
        Public ReadOnly Property FolderPath As String

        Friend Sub New(store As RDOStore, relPath As String)
            S = store
            R = relPath
            Name = If(R = "", Path.GetFileName(S.Root), R.Substring(R.LastIndexOf("\"c) + 1))
            EntryID = RDOStore.ToId(R)
            StoreID = S.StoreID
            FolderPath = S.FolderPath(R)
        End Sub

        Public ReadOnly Property Items As RDOItems
            Get
                Return New RDOItems(Me)
            End Get
        End Property
    End Class

    Public Class RDOFolder
        Inherits RDOFolder2
        Friend Sub New(store As RDOStore, relPath As String)
            MyBase.New(store, relPath)
        End Sub
    End Class

    Public Interface IRDOItems
        Function MAPITable() As Redemption.MAPITable
    End Interface

    ''' <summary>The .eml files of a folder, by file name.</summary>
    Public Class RDOItems
        Inherits RDOList(Of RDOMail)
        Implements IRDOItems
        Private ReadOnly F As RDOFolder2

        Friend Sub New(folder As RDOFolder2)
            F = folder
            For Each p In Directory.GetFiles(F.S.Full(F.R), "*.eml").OrderBy(Function(x) x, StringComparer.Ordinal)
                L.Add(New RDOMail(F.S, p))
            Next
        End Sub

        ''' <summary>A new unsent message in this folder; written on Save.</summary>
        Public Function Add(Optional messageClass As String = "IPM.Note") As RDOMail
            Dim m As New MimeMessage() With {.Body = New TextPart("plain") With {.Text = ""}}
            m.Headers("X-Message-Class") = messageClass
            m.Headers("X-Unsent") = "1"
            Return New RDOMail(F.S, Path.Combine(F.S.Full(F.R), Guid.NewGuid().ToString("N") & ".eml"), m) With {.Dirty = True}
        End Function

        Public Function MAPITable() As Redemption.MAPITable Implements IRDOItems.MAPITable
            Return New Redemption.MAPITable(Me)
        End Function
    End Class

    ''' <summary>Runs "SELECT cols FROM Folder [WHERE col op 'value' [AND ...]] [ORDER BY col [DESC]]" over a folder's messages.</summary>
    Public Class MAPITable
        Private ReadOnly I As RDOItems
        Friend Sub New(items As RDOItems)
            I = items
        End Sub

        Public Function ExecSQL(sql As String) As ADODB.Recordset
            Dim q = Regex.Match(sql, "^\s*SELECT\s+(.+?)\s+FROM\s+\S+(?:\s+WHERE\s+(.*?))?(?:\s+ORDER\s+BY\s+(\w+)(\s+DESC)?)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not q.Success Then Throw New ArgumentException("Unsupported query: " & sql)
            Dim cols = q.Groups(1).Value.Split(","c).Select(Function(c) c.Trim()).ToArray()
            Dim rows As IEnumerable(Of RDOMail) = I.L
            ' Only conditions of the form col op 'literal' are picked out of WHERE. Any other
            ' text, such as OR, LIKE or an unquoted value, is skipped, and each condition found
            ' narrows the rows as an AND. Redemption's ExecSQL parses the whole clause.
            For Each c As Match In Regex.Matches(q.Groups(2).Value, "(\w+)\s*(<=|>=|<>|=|<|>)\s*'([^']*)'")
                Dim col = c.Groups(1).Value, op = c.Groups(2).Value, v = c.Groups(3).Value
                rows = rows.Where(Function(m) Test(CallByName(m, col, CallType.Get), op, v)).ToList()
            Next
            If q.Groups(3).Success Then
                Dim ord = q.Groups(3).Value
                rows = rows.OrderBy(Function(m) CallByName(m, ord, CallType.Get)).ToList()
                If q.Groups(4).Success Then rows = rows.Reverse().ToList()
            End If
            Return New ADODB.Recordset(cols, rows.Select(Function(m) cols.Select(Function(c) CallByName(m, c, CallType.Get)).ToArray()).ToList())
        End Function

        Private Shared Function Test(a As Object, op As String, v As String) As Boolean
            Dim b As Object = v
            If TypeOf a Is Date Then b = Date.ParseExact(v, "yyyy/MM/dd HH:mm:ss", Nothing)
            Dim c = Comparer.Default.Compare(a, b)
            Select Case op
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case "<" : Return c < 0
                Case "<=" : Return c <= 0
                Case ">" : Return c > 0
                Case Else : Return c >= 0
            End Select
        End Function
    End Class

    Public Class RDOMail
        Friend M As MimeMessage, Src As String, S As RDOStore, Dirty As Boolean
        Private Shared ReadOnly NoDate As New Date(4501, 1, 1)

        Friend Sub New(store As RDOStore, fileName As String, Optional message As MimeMessage = Nothing)
            S = store
            Src = Path.GetFullPath(fileName)
            M = If(message, MimeMessage.Load(Src))
        End Sub

        Private Function H(name As String) As String
            Return M.Headers(name)
        End Function

        Private Sub SetH(name As String, value As String)
            If String.IsNullOrEmpty(value) Then M.Headers.Remove(name) Else M.Headers(name) = value
            Dirty = True
        End Sub

        Private ReadOnly Property FolderRel As String
            Get
                Return S.Rel(Path.GetDirectoryName(Src))
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Dim r = S.Rel(Src)
                Return If(r Is Nothing, "", RDOStore.ToId(r))
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return S.StoreID
            End Get
        End Property

        Public ReadOnly Property Store As RDOStore
            Get
                Return S
            End Get
        End Property

        Public ReadOnly Property Parent As RDOFolder
            Get
                Dim r = FolderRel
                Return If(r Is Nothing, Nothing, New RDOFolder(S, r))
            End Get
        End Property

        Public Property Subject As String
            Get
                Return If(M.Subject, "")
            End Get
            Set(value As String)
                M.Subject = value
                Dirty = True
            End Set
        End Property

        Public Property Body As String
            Get
                Return If(M.TextBody, "")
            End Get
            Set(value As String)
                Dim t = M.BodyParts.OfType(Of TextPart).FirstOrDefault(Function(p) p.IsPlain AndAlso Not p.IsAttachment)
                If t Is Nothing Then
                    t = New TextPart("plain")
                    AddPart(t)
                End If
                t.Text = value
                Dirty = True
            End Set
        End Property

        Public ReadOnly Property HTMLBody As String
            Get
                Return If(M.HtmlBody, "")
            End Get
        End Property

        Public Property [To] As String
            Get
                Return String.Join("; ", M.To.Select(Function(a) RDOAddressEntry.Make(a).Name))
            End Get
            Set(value As String)
                M.To.Clear()
                If value.Trim() <> "" Then M.To.AddRange(InternetAddressList.Parse(value.Replace(";", ",")))
                Dirty = True
            End Set
        End Property

        Public ReadOnly Property Recipients As RDORecipients
            Get
                Return New RDORecipients(Me)
            End Get
        End Property

        Public ReadOnly Property Attachments As RDOAttachments
            Get
                Return New RDOAttachments(Me)
            End Get
        End Property

        Public ReadOnly Property Sender As RDOAddressEntry
            Get
                Return RDOAddressEntry.Make(If(M.Sender, M.From.Mailboxes.FirstOrDefault()))
            End Get
        End Property

        Public ReadOnly Property SentOnBehalfOf As RDOAddressEntry
            Get
                Return RDOAddressEntry.Make(M.From.Mailboxes.FirstOrDefault())
            End Get
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return If(Sender?.Name, "")
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return If(Sender?.Address, "")
            End Get
        End Property

        ''' <summary>Unsent: in Drafts or Outbox, or marked X-Unsent: 1.</summary>
        Public ReadOnly Property Sent As Boolean
            Get
                Dim f = FolderRel
                Return H("X-Unsent") <> "1" AndAlso f <> "Drafts" AndAlso f <> "Outbox"
            End Get
        End Property

        Public ReadOnly Property SentOn As Date
            Get
                Return If(Sent AndAlso M.Headers.Contains(HeaderId.Date), M.Date.LocalDateTime, NoDate)
            End Get
        End Property

        ''' <summary>From the newest Received header, else the sent time.</summary>
        Public ReadOnly Property ReceivedTime As Date
            Get
                Dim r = M.Headers(HeaderId.Received), d As DateTimeOffset
                If r IsNot Nothing AndAlso MimeKit.Utils.DateUtils.TryParse(r.Substring(r.LastIndexOf(";"c) + 1), d) Then Return d.LocalDateTime
                Return SentOn
            End Get
        End Property

        Public ReadOnly Property CreationTime As Date
            Get
                Return If(File.Exists(Src), File.GetCreationTime(Src), Now)
            End Get
        End Property

        Public ReadOnly Property ConversationTopic As String
            Get
                Return If(H("Thread-Topic"), Regex.Replace(Subject, "^\s*((re|fw|fwd)\s*:\s*)+", "", RegexOptions.IgnoreCase))
            End Get
        End Property

        Public ReadOnly Property ConversationIndex As String
            Get
                Try
                    Return BitConverter.ToString(Convert.FromBase64String(If(H("Thread-Index"), ""))).Replace("-", "")
                Catch
                    Return ""
                End Try
            End Get
        End Property

        Public Property MessageClass As String
            Get
                Return If(H("X-Message-Class"), "IPM.Note")
            End Get
            Set(value As String)
                SetH("X-Message-Class", value)
            End Set
        End Property

        Public Property Categories As String
            Get
                Return If(H("X-Categories"), "")
            End Get
            Set(value As String)
                SetH("X-Categories", value)
            End Set
        End Property

        Public Property UnRead As Boolean
            Get
                Return H("X-Unread") = "1"
            End Get
            Set(value As Boolean)
                SetH("X-Unread", If(value, "1", Nothing))
            End Set
        End Property

        ''' <summary>MAPI properties by DASL name; only PR_SECURITY_FLAGS (0x6E010003) is kept, in X-Security-Flags.</summary>
        Public ReadOnly Property Fields(name As String) As Object
            Get
                If Not name.EndsWith("6E010003", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Property not found: " & name)
                Return CInt(Val(H("X-Security-Flags")))
            End Get
        End Property

        Public Sub Save()
            M.WriteTo(Src)
            Dirty = False
        End Sub

        Public Sub SaveAs(path As String, Optional type As rdoSaveAsType = rdoSaveAsType.olMSG)
            ' olMSG, olMSGUnicode, olVCal and every other type not handled above write the MIME
            ' message as it is. Redemption writes an Outlook .msg compound file or a calendar file
            ' for these types.
            Select Case type
                Case rdoSaveAsType.olHTML
                    Dim sb As New System.Text.StringBuilder("<html>" & vbCrLf & "<head>" & vbCrLf & "<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & vbCrLf & "</head>" & vbCrLf & "<body>" & vbCrLf)
                    For Each l In HeaderLines()
                        sb.Append("<p><b>" & l.Key & ":</b> " & System.Net.WebUtility.HtmlEncode(l.Value) & "</p>" & vbCrLf)
                    Next
                    sb.Append("<!-- header end -->" & vbCrLf & vbCrLf)
                    If M.HtmlBody IsNot Nothing Then
                        Dim b = Regex.Match(M.HtmlBody, "<body[^>]*>(.*)</body>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                        sb.Append(If(b.Success, b.Groups(1).Value, M.HtmlBody))
                    Else
                        sb.Append("<p>" & System.Net.WebUtility.HtmlEncode(Body).Replace(vbCrLf, vbLf).Replace(vbLf, "<br>" & vbCrLf) & "</p>")
                    End If
                    File.WriteAllText(path, sb.ToString() & vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
                Case rdoSaveAsType.olTXT
                    Dim t = String.Join(vbCrLf, HeaderLines().Select(Function(l) l.Key & ": " & l.Value)) & vbCrLf & vbCrLf
                    File.WriteAllText(path, t & If(M.TextBody, System.Net.WebUtility.HtmlDecode(Regex.Replace(HTMLBody, "<[^>]*>", ""))))
                Case Else
                    M.WriteTo(path)
            End Select
        End Sub

        ''' <summary>The header lines the mail client prints above a message: From, Sent, To, Cc, Subject.</summary>
        Private Function HeaderLines() As List(Of KeyValuePair(Of String, String))
            Dim who = Function(a As RDOAddressEntry) If(a Is Nothing, "", If(a.Address = "" OrElse a.Address = a.Name, a.Name, a.Name & " <" & a.Address & ">"))
            Dim l As New List(Of KeyValuePair(Of String, String)) From {
                New KeyValuePair(Of String, String)("From", who(Sender)),
                New KeyValuePair(Of String, String)("Sent", If(Sent, SentOn.ToString("dddd, MMMM d, yyyy h:mm tt"), "")),
                New KeyValuePair(Of String, String)("To", [To]),
                New KeyValuePair(Of String, String)("Cc", String.Join("; ", M.Cc.Select(Function(a) RDOAddressEntry.Make(a).Name))),
                New KeyValuePair(Of String, String)("Subject", Subject)}
            Return l.Where(Function(p) p.Value <> "" OrElse p.Key = "Subject").ToList()
        End Function

        ''' <summary>Moves the message file into the folder.</summary>
        Public Function Move(destFolder As RDOFolder2) As RDOMail
            If Not File.Exists(Src) Then Save()
            Dim t = Path.Combine(destFolder.S.Full(destFolder.R), Path.GetFileName(Src))
            If File.Exists(t) Then t = Path.Combine(Path.GetDirectoryName(t), Guid.NewGuid().ToString("N") & ".eml")
            File.Move(Src, t)
            Src = t
            S = destFolder.S
            Return Me
        End Function

        ''' <summary>Reads a message file (.eml) or a calendar file (olVCal) into this message.</summary>
        Public Sub Import(path As String, Optional type As rdoSaveAsType = rdoSaveAsType.olMSG)
            ' olMSG here means an .eml file read by MimeKit, whereas Redemption reads an Outlook
            ' .msg file.
            If type <> rdoSaveAsType.olVCal Then
                M = MimeMessage.Load(path)
            Else
                ' Only SUMMARY, DTSTART, DTEND, LOCATION and DESCRIPTION are read, into the
                ' subject and a plain text body. Redemption imports the calendar entry's own
                ' fields.
                Dim t = Regex.Replace(File.ReadAllText(path), "\r?\n[ \t]", "")
                Dim v = Function(k As String) Regex.Match(t, "^" & k & "(?:;[^:\r\n]*)?:(.*?)\r?$", RegexOptions.Multiline).Groups(1).Value.Replace("\n", vbCrLf).Replace("\,", ",")
                Subject = v("SUMMARY")
                Body = "Start: " & v("DTSTART") & vbCrLf & "End: " & v("DTEND") & vbCrLf & "Location: " & v("LOCATION") & vbCrLf & vbCrLf & v("DESCRIPTION")
            End If
            Dirty = True
        End Sub

        ''' <summary>Marks the message sent and moves it into Sent Items.</summary>
        Public Sub Send()
            ' Nothing is transmitted: the message is dated, saved and moved straight to Sent
            ' Items. Redemption submits it to the transport, which files it in Sent Items once it
            ' is delivered.
            M.Headers.Remove("X-Unsent")
            M.Date = DateTimeOffset.Now
            Save()
            Move(New RDOFolder(S, S.DefaultRel(rdoDefaultFolders.olFolderSentMail)))
        End Sub

        Friend Sub AddPart(p As MimeEntity)
            Dim mp = TryCast(M.Body, Multipart)
            If mp Is Nothing OrElse mp.ContentType.MediaSubtype <> "mixed" Then
                mp = New Multipart("mixed")
                If M.Body IsNot Nothing Then mp.Add(M.Body)
                M.Body = mp
            End If
            mp.Add(p)
            Dirty = True
        End Sub
    End Class

    Public Class RDOEncryptedMessage
        Inherits RDOMail
        Friend Sub New(store As RDOStore, fileName As String)
            MyBase.New(store, fileName)
        End Sub

        ''' <summary>The message inside: a signed body is read through its signature wrapper, which is listed as a hidden attachment.</summary>
        Public Function GetDecryptedMessage() As RDOMail
            ' No decryption is done and the same file is read again, whereas Redemption decrypts
            ' an S/MIME message here.
            Return New RDOMail(S, Src)
        End Function
    End Class

    Public Class RDOAttachments
        Inherits RDOList(Of RDOAttachment)
        Private ReadOnly Mail As RDOMail

        ''' <summary>Every body part that is not the message text.</summary>
        Friend Sub New(message As RDOMail)
            Mail = message
            For Each e In message.M.BodyParts
                If Not (TypeOf e Is TextPart AndAlso Not e.IsAttachment) Then L.Add(New RDOAttachment(e))
            Next
        End Sub

        Public Function Add(source As String) As RDOAttachment
            Dim p As New MimePart(MimeTypes.GetMimeType(source)) With {
                .Content = New MimeContent(New MemoryStream(File.ReadAllBytes(source))),
                .ContentDisposition = New ContentDisposition(ContentDisposition.Attachment),
                .ContentTransferEncoding = ContentEncoding.Base64,
                .FileName = Path.GetFileName(source)}
            Mail.AddPart(p)
            L.Add(New RDOAttachment(p))
            Return L.Last()
        End Function
    End Class

    Public Class RDOAttachment
        Private ReadOnly E As MimeEntity
        Friend Sub New(entity As MimeEntity)
            E = entity
        End Sub

        ''' <summary>An attached message is named after its subject with ".msg", the store's message file type.</summary>
        Public ReadOnly Property FileName As String
            Get
                Dim m = TryCast(E, MessagePart)
                If m IsNot Nothing Then Return String.Concat(If(m.Message?.Subject, "message").Split(Path.GetInvalidFileNameChars())) & ".msg"
                Dim ext = ""
                MimeTypes.TryGetExtension(E.ContentType.MimeType, ext)
                Return If(CType(E, MimePart).FileName, "attachment" & ext)
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return FileName
            End Get
        End Property

        ''' <summary>1 = by value, 5 = embedded message.</summary>
        Public ReadOnly Property Type As Integer
            Get
                Return If(TypeOf E Is MessagePart, 5, 1)
            End Get
        End Property

        ''' <summary>Inline parts referenced from the HTML body, and signatures.</summary>
        Public ReadOnly Property Hidden As Boolean
            Get
                Return (Not E.IsAttachment AndAlso E.ContentId IsNot Nothing) OrElse E.ContentType.MimeType.EndsWith("pkcs7-signature")
            End Get
        End Property

        Public Sub SaveAsFile(path As String)
            Using f = File.Create(path)
                ' An embedded message is written as MIME text even though its FileName ends in
                ' .msg, whereas Redemption writes an Outlook .msg file.
                If TypeOf E Is MessagePart Then CType(E, MessagePart).Message.WriteTo(f) Else CType(E, MimePart).Content?.DecodeTo(f)
            End Using
        End Sub
    End Class

    ''' <summary>To (Type 1), Cc (2) and Bcc (3) of a message.</summary>
    Public Class RDORecipients
        Inherits RDOList(Of RDORecipient)
        Private ReadOnly Mail As RDOMail

        Friend Sub New(message As RDOMail)
            Mail = message
            For Each t In {message.M.To, message.M.Cc, message.M.Bcc}.Select(Function(x, i) New With {x, i})
                For Each a In t.x
                    L.Add(New RDORecipient(a, t.i + 1))
                Next
            Next
        End Sub

        ''' <summary>Adds a To recipient, e.g. "Name &lt;a@b.com&gt;" or "a@b.com".</summary>
        Public Function Add(name As String) As RDORecipient
            ' InternetAddress.Parse throws on text that is not an address. Redemption's Add takes
            ' any name and leaves it unresolved until Resolve is called.
            Dim a = InternetAddress.Parse(name)
            Mail.M.To.Add(a)
            Mail.Dirty = True
            L.Add(New RDORecipient(a, 1))
            Return L.Last()
        End Function
    End Class

    Public Class RDORecipient
        Public ReadOnly Property AddressEntry As RDOAddressEntry
        Public ReadOnly Property Type As Integer
        Friend Sub New(a As InternetAddress, kind As Integer)
            AddressEntry = RDOAddressEntry.Make(a)
            Type = kind
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return AddressEntry.Name
            End Get
        End Property
        Public ReadOnly Property Address As String
            Get
                Return AddressEntry.Address
            End Get
        End Property
        Public ReadOnly Property SMTPAddress As String
            Get
                Return AddressEntry.Address
            End Get
        End Property
    End Class

    Public Class RDOAddressEntries
        Inherits RDOList(Of RDOAddressEntry)
    End Class

    ''' <summary>A mailbox (DisplayType 0) or a MIME group (DisplayType 1, a distribution list with Members).</summary>
    Public Class RDOAddressEntry
        Public Property Name As String
        Public Property Address As String
        Public Property DisplayType As Integer
        Public Property Members As RDOAddressEntries

        Public ReadOnly Property SMTPAddress As String
            Get
                Return Address
            End Get
        End Property

        Friend Shared Function Make(a As InternetAddress) As RDOAddressEntry
            If a Is Nothing Then Return Nothing
            Dim g = TryCast(a, GroupAddress)
            If g Is Nothing Then
                Dim m = CType(a, MailboxAddress)
                Return New RDOAddressEntry With {.Address = m.Address, .Name = If(String.IsNullOrEmpty(m.Name), m.Address, m.Name)}
            End If
            Dim e As New RDOAddressEntry With {.Name = g.Name, .Address = "", .DisplayType = 1, .Members = New RDOAddressEntries()}
            For Each x In g.Members
                e.Members.L.Add(Make(x))
            Next
            Return e
        End Function
    End Class

End Namespace
