' Example host: plays the host engine and the mail client for the module, over a store folder of .eml files.
Imports ElnetoInterfaceEngine
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Example
    ''' <summary>The engine's part: hands the module the mail client, records its buttons and folders, prints what it is told.</summary>
    Public Class HostEngine
        Implements IEngineAPI
        ''' <summary>
        ''' Root is the store folder of .eml files, and App is built over that same path, so Folder
        ''' and Item read the same tree.
        ''' </summary>
        Public ReadOnly Root As String, App As Outlook.Application
        ''' <summary>
        ''' Button ids are kept in the order the module registers them, and the inspect command
        ''' clicks only InspectorButtons(0).
        ''' </summary>
        Public ReadOnly ExplorerButtons As New List(Of Integer), InspectorButtons As New List(Of Integer)
        ''' <summary>
        ''' Each subscription is stored as "entryId|storeId", the same key the arrive command builds
        ''' to test membership.
        ''' </summary>
        Public ReadOnly Subscriptions As New List(Of String), Messages As New List(Of String)
        ''' <summary>
        ''' Main sets this after construction and before YSStartup, so messages the module sends
        ''' during startup can already loop back to it.
        ''' </summary>
        Public [Module] As IModuleAPI
        Public Out As TextWriter = Console.Out

        Public Sub New(storeRoot As String)
            Root = storeRoot
            App = New Outlook.Application(storeRoot)
        End Sub

        Public ReadOnly Property olApp As Outlook.Application Implements IEngineAPI.olApp
            Get
                Return App
            End Get
        End Property

        ''' <summary>
        ''' Only the id and caption are used, and the other arguments are ignored. With no Return,
        ''' the module gets 0.
        ''' </summary>
        Public Function YSAddButtonExplorer(caller As IModuleAPI, buttonId As Integer, faceId As Integer, caption As String, beginGroup As Boolean, explorer As Outlook.Explorer, tag As String, tooltip As String) As Integer Implements IEngineAPI.YSAddButtonExplorer
            ExplorerButtons.Add(buttonId)
            Out.WriteLine("explorer button " & buttonId & ": " & caption)
        End Function

        Public Function YSAddButtonInspector(caller As IModuleAPI, buttonId As Integer, faceId As Integer, caption As String, beginGroup As Boolean, inspector As Outlook.Inspector, tag As String, tooltip As String) As Integer Implements IEngineAPI.YSAddButtonInspector
            InspectorButtons.Add(buttonId)
            Out.WriteLine("inspector button " & buttonId & ": " & caption)
        End Function

        ''' <summary>
        ''' The selector is not recorded, so arrive later delivers olITEM_ARRIVE to any subscribed
        ''' folder. If the lookup gives Nothing, the printed path is empty.
        ''' </summary>
        Public Function YSSubscribeToItemEvent(caller As IModuleAPI, selector As EventSelectors.EventSelectorType, folderEntryId As String, folderStoreId As String) As Integer Implements IEngineAPI.YSSubscribeToItemEvent
            Subscriptions.Add(folderEntryId & "|" & folderStoreId)
            Out.WriteLine("subscribed: " & App.GetNamespace("MAPI").GetFolderFromID(folderEntryId, folderStoreId)?.FolderPath)
        End Function

        Public Function YSSendMessageToModule(moduleName As String, message As String) As String Implements IEngineAPI.YSSendMessageToModule
            ' Only the list append is locked; printing and forwarding run outside the lock.
            SyncLock Messages
                Messages.Add(moduleName & ": " & message)
            End SyncLock
            Out.WriteLine("message to " & moduleName & ": " & message)
            ' A message is answered only when it names the registered module. Any other name, or
            ' no module, gives "".
            If [Module] IsNot Nothing AndAlso moduleName = [Module].RegistryName Then Return [Module].YSSendMessage(message)
            Return ""
        End Function

        Public Sub WriteToLog(caller As IModuleAPI, functionName As String, message As String) Implements IEngineAPI.WriteToLog
            Out.WriteLine("log " & functionName & ": " & message)
        End Sub

        ''' <summary>A folder by its path in the store, e.g. "Inbox" or "Inbox\Sub".</summary>
        Public Function Folder(rel As String) As Outlook.MAPIFolder
            ' Redemption resolves the path on the same MAPI session, and its entry and store ids
            ' are then turned back into the client's folder.
            Dim f = New Redemption.RDOSession With {.MAPIOBJECT = App.GetNamespace("MAPI").MAPIOBJECT}.GetFolderFromPath(rel)
            Return App.GetNamespace("MAPI").GetFolderFromID(f.EntryID, f.StoreID)
        End Function

        ''' <summary>The mail client's item for a .eml file of the folder (items come in file-name order).</summary>
        Public Function Item(rel As String, fileName As String) As Object
            ' The ordinal sort puts "B.eml" before "a.eml", and this order must match the folder's
            ' Items order.
            Dim names = Directory.GetFiles(Path.Combine(Root, rel.Replace("\"c, Path.DirectorySeparatorChar)), "*.eml").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal).ToList()
            If Not names.Contains(fileName) Then Throw New FileNotFoundException("No " & fileName & " in " & rel)
            ' Items is 1-based: with a.eml and b.eml, b.eml is at index 1 and becomes Items(2).
            Return Folder(rel).Items(names.IndexOf(fileName) + 1)
        End Function

        ''' <summary>Sets the Explorer's current folder and selection, as the user does before a click.</summary>
        Public Sub SelectItems(rel As String, ParamArray fileNames As String())
            Dim e = App.ActiveExplorer()
            e.CurrentFolder = Folder(rel)
            ' The selection is cleared first, so only the named items end up selected, and with no
            ' names it is empty.
            e.Selection.Clear()
            For Each n In fileNames
                e.Selection.Add(Item(rel, n))
            Next
        End Sub
    End Class

    Public Module Host
        Sub Main(args As String())
            ' Fewer than two arguments means there is no command, so the host exits with code 2.
            If args.Length < 2 Then
                Console.Error.WriteLine("usage: Example STORE (button N FOLDER ITEM... | inspect FOLDER ITEM | arrive FOLDER FILE.eml | message TEXT | wait MINUTES)")
                Environment.Exit(2)
            End If
            ' No modal summary after a save: there is no one to close it.
            SaveSetting(ElnetoShared.YSUtil_GetAppTitle(), "SaveAsPDFPro", "ExceptionSuppressSuccessWanted", "True")
            SaveSetting(ElnetoShared.YSUtil_GetAppTitle(), "SaveAsPDFPro", "ExceptionSuppressWarningsWanted", "True")
            Dim engine As New HostEngine(args(0))
            Dim m As IModuleAPI = New SaveAsPDFPro.CSaveAsPDFPro()
            engine.Module = m
            Console.WriteLine("YSStartup: " & m.YSStartup(engine))
            Console.WriteLine("YSExplorerOpen: " & m.YSExplorerOpen(engine.App.ActiveExplorer()))
            Select Case args(1)
                Case "button"
                    ' args(2) is the button id, args(3) the folder, and every later argument is a
                    ' file to select.
                    engine.SelectItems(args(3), args.Skip(4).ToArray())
                    Console.WriteLine("YSButtonAction: " & m.YSButtonAction(CInt(args(2)), False))
                Case "inspect"
                    engine.SelectItems(args(2), args(3)) ' the user opens the selected item
                    ' The inspector wraps the same item that was just selected.
                    engine.App.ActiveInspector = New Outlook.Inspector(engine.Item(args(2), args(3)))
                    Console.WriteLine("YSInspectorOpen: " & m.YSInspectorOpen(engine.App.ActiveInspector))
                    If engine.InspectorButtons.Count > 0 Then Console.WriteLine("YSButtonAction: " & m.YSButtonAction(engine.InspectorButtons(0), False))
                Case "arrive"
                    ' The copy overwrites any file of that name and lands before Item looks it up,
                    ' so its index follows the new name order.
                    File.Copy(args(3), Path.Combine(engine.Root, args(2).Replace("\"c, Path.DirectorySeparatorChar), Path.GetFileName(args(3))), True)
                    Dim f = engine.Folder(args(2))
                    If engine.Subscriptions.Contains(f.EntryID & "|" & f.StoreID) Then
                        Console.WriteLine("YSItemEvent: " & m.YSItemEvent(EventSelectors.EventSelectorType.olITEM_ARRIVE, engine.Item(args(2), Path.GetFileName(args(3))), False, f.EntryID, f.StoreID))
                    Else
                        Console.WriteLine("not subscribed: " & f.FolderPath)
                    End If
                Case "message"
                    Console.WriteLine("YSSendMessage: " & m.YSSendMessage(args(2)))
                Case "wait"
                    ' Minutes become milliseconds, so 1.5 gives 90000; CInt rounds fractional
                    ' results.
                    Dim t As New Timer With {.Interval = CInt(CDbl(args(2)) * 60000)}
                    AddHandler t.Tick, Sub() Application.ExitThread()
                    t.Start()
                    ' Application.Run pumps messages until the timer's Tick calls ExitThread,
                    ' which lets the module's events run in the meantime.
                    Application.Run()
            End Select
            ' Shutdown runs after every command, including one that matches no Case.
            Console.WriteLine("YSShutdown: " & m.YSShutdown())
        End Sub
    End Module
End Namespace
