' Stand-in for ElnetoInterfaceEngine, the host engine's interface library: the contract between the host (IEngineAPI) and a module it loads (IModuleAPI).
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine
    Public Interface IModuleAPI
        ReadOnly Property Key As String
        ReadOnly Property RegistryName As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property User As String
        ReadOnly Property Version As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
        Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
    End Interface

    Public Interface IEngineAPI
        ReadOnly Property olApp As Outlook.Application
        Function YSAddButtonExplorer(ByVal caller As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal tag As String, ByVal tooltip As String) As Integer
        Function YSAddButtonInspector(ByVal caller As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal inspector As Outlook.Inspector, ByVal tag As String, ByVal tooltip As String) As Integer
        Function YSSubscribeToItemEvent(ByVal caller As IModuleAPI, ByVal selector As EventSelectors.EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String) As Integer
        Function YSSendMessageToModule(ByVal moduleName As String, ByVal message As String) As String
        Sub WriteToLog(ByVal caller As IModuleAPI, ByVal functionName As String, ByVal message As String)
    End Interface

    Public Class EventSelectors
        Public Enum EventSelectorType
            olITEM_ARRIVE
            Folder
        End Enum
    End Class

    Public Class CInterfaceEngine
    End Class
End Namespace
