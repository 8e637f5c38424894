' Stand-in for ElnetoInterfaceEngine, the types of the add-in engine that runs inside Outlook and
' loads this module; it can't be had here. The host stand-in program (Host/) implements IEngineAPI.
Imports Microsoft.Office.Interop

Namespace ElnetoInterfaceEngine

    Public Class EventSelectors
        Public Enum EventSelectorType
            ItemAdd
        End Enum
    End Class

    ''' <summary>What a module offers the engine.</summary>
    Public Interface IModuleAPI
        ReadOnly Property Key As String
        ReadOnly Property RegistryName As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property User As String
        ReadOnly Property Version As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef Item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    ''' <summary>What the engine offers a module.</summary>
    Public Interface IEngineAPI
        ReadOnly Property olApp As Outlook.Application
        Function YSAddHotkey(ByVal addIn As IModuleAPI, ByVal hotkey As HookLibrary.KeyStroke) As Integer
        Function YSRemoveHotkey(ByVal addIn As IModuleAPI, ByVal hotkey As HookLibrary.KeyStroke) As Integer
        Function YSAddButtonExplorer(ByVal addIn As IModuleAPI, ByVal position As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer) As Integer
        Function YSRemoveButtonExplorer(ByVal addIn As IModuleAPI, ByVal caption As String) As Integer
        Sub WriteToLog(ByVal addIn As IModuleAPI, ByVal functionName As String, ByVal message As String)
    End Interface

End Namespace
