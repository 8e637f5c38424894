' Adds a contact-export command to a host engine through IModuleAPI and writes the selected
' Outlook contacts to a chosen folder. The engine must call YSStartup first, because it hands over
' the engine object kept in m_engine, and nearly every later method works through that object.
' YSExplorerOpen loads the language strings and registers the hotkey and toolbar button according
' to registry settings, and YSSendMessage re-reads those settings on request. The button, menu and
' hotkey actions all run ExplorerButtonClick, which passes each selected contact to
' CVCard.ExportVCard and counts the successes. YSShutdown clears the shared state.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports ElnetoRegistration
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports ElnetoInterfaceEngine
Imports Redemption


''' <summary>Performs the work of converting Microsoft Outlook contacts to a format compatible with other contact managers.  We need to write our own sort of VCard parser for performance reasons:  All other parsers we've used become hideously slow when there are more than 100 contacts.</summary>
<ProgId("CVCardConverter_NET.CVCardConverter")>
Public Class CVCardConverter
    Implements IModuleAPI

#Region "PRIVATE CONSTANTS"
    ''' <summary>
    ''' Button caption; it is also returned as FriendlyName, used to add and remove the explorer
    ''' button, and used as the title of every message box here.
    ''' </summary>
    Private Const m_strButtonTitle As String = "VCard Converter"
#End Region

#Region "PRIVATE VARIABLES"
    ''' <summary>
    ''' Filled by YSExplorerOpen; ExplorerButtonClick looks up messages in it by number and hands
    ''' the same dictionary to CVCard.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)
    Private m_vCardConverterButtonID As Integer
#End Region

#Region "PUBLIC VARIABLES"
    ''' <summary>
    ''' Set in YSStartup and cleared in YSShutdown; hotkeys, buttons, logging and all Outlook access
    ''' go through it.
    ''' </summary>
    Public m_engine As IEngineAPI
#End Region

#Region "CONSTRUCTORS AND DESTRUCTORS"

    Private Sub Class_Terminate()
        Me.m_engine = Nothing
    End Sub
#End Region

#Region "INTERFACE: IModuleAPI"

#Region "PROPERTIES: IModuleAPI"

    ReadOnly Property Key() As String Implements IModuleAPI.Key
        Get
            ' The numeric add-in id from Globals as text, the same value YSStartup stores under
            ' "AddInId".
            Return CStr(m_addInId)
        End Get
    End Property

    ReadOnly Property RegistryName() As String Implements IModuleAPI.RegistryName
        Get
            Return m_section
        End Get
    End Property

    ReadOnly Property FriendlyName() As String Implements IModuleAPI.FriendlyName
        Get
            Return m_strButtonTitle
        End Get
    End Property

    ReadOnly Property User() As String Implements IModuleAPI.User
        Get
            Return YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property

    ReadOnly Property Version() As String Implements IModuleAPI.Version
        Get
            Return My.Application.Info.Version.ToString()
        End Get
    End Property

#End Region

#Region "FUNCTIONS: IModuleAPI"

    Function YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
        On Error GoTo ErrHandler
        ' Only the first engine passed in is kept, but every call still rewrites the AddInId
        ' setting.
        If m_engine Is Nothing Then
            m_engine = CType(Engine, IEngineAPI)
        End If
        SaveSetting(YSUtil_GetAppTitle(), m_section, "AddInId", CStr(m_addInId))
        Exit Function
ErrHandler:
        ' Errors are shown to the user rather than raised, so the function returns its default of
        ' 0 either way.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "VCardConverter.Startup")
        Err.Clear()
    End Function

    Function YSShutdown() As Integer Implements IModuleAPI.YSShutdown
        On Error GoTo ErrHandler
        ' The helper is created late-bound through its COM ProgID only to run Cleanup before the
        ' module logs its stop and drops its state.
        Dim clsMAPI As MAPIUtils = CreateObject("SSOutlook.SSMAPIUtils")
        clsMAPI.Cleanup()
        clsMAPI = Nothing
        Dim clsLog As New CLog
        clsLog.SaveMessage(m_section, "Shutdown", "VCardConverter is stopping")
        clsLog = Nothing
        ' From here on, anything that uses m_engine fails until YSStartup runs again.
        m_engine = Nothing
        m_langStrings = Nothing
        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " & Err.Description, , "VCardConverter.YSShutdown")
    End Function

    Function YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        On Error GoTo ErrHandler
        ' The result is always an empty string, and any message other than the two handled below
        ' does nothing.
        YSSendMessage = ""
        Dim strKeystroke As String
        Dim oldHotKey As HookLibrary.KeyStroke
        ' With OldKeystroke "F6", Keystroke "F8" and HotkeyEnabled "1", F6 is removed and F8 is
        ' added; with HotkeyEnabled "0", only the removal happens and no hotkey remains.
        If theMessage = "RefreshHotkey" Then
            'Remove existing hotkey
            strKeystroke = GetSetting(YSUtil_GetAppTitle(), m_section, "OldKeystroke", "F7")
            oldHotKey = YSUtil_ConvertToHotkey(strKeystroke)
            m_engine.YSRemoveHotkey(Me, oldHotKey)
            'Add the existing hotkey back 
            Dim enabled As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), m_section, "HotkeyEnabled", "0"))
            If enabled Then
                oldHotKey = Nothing
                strKeystroke = ""
                strKeystroke = GetSetting(YSUtil_GetAppTitle(), m_section, "Keystroke", "F6")
                oldHotKey = YSUtil_ConvertToHotkey(strKeystroke)
                m_engine.YSAddHotkey(Me, oldHotKey)
            End If
        ElseIf theMessage = "RefreshButton" Then
            ' The button is removed first and then re-added per explorer, so turning EnableButton
            ' off leaves no button anywhere.
            m_engine.YSRemoveButtonExplorer(Me, m_strButtonTitle)
            Dim explorer As Outlook.Explorer
            Dim enabled As Integer
            Dim lngExplorers As Integer = m_engine.olApp.Explorers.Count()
            ' Outlook collections are 1-based, hence 1 To Count.
            For i As Integer = 1 To lngExplorers
                explorer = m_engine.olApp.Explorers(i)
                If Not explorer Is Nothing Then
                    enabled = CInt(GetSetting(YSUtil_GetAppTitle(), m_section, "EnableButton", "1"))
                    If enabled Then
                        Call m_engine.YSAddButtonExplorer(Me, 1, 1084, m_strButtonTitle, False, explorer)
                    End If
                End If
                ' Each explorer reference is dropped inside the loop instead of being held until
                ' the loop ends.
                explorer = Nothing
            Next i
        End If
        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "VCardConverter.SendMessage")
    End Function

    Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
        On Error GoTo ErrHandler
        ' The strings are loaded again each time an explorer opens, so they exist before any
        ' button or hotkey action looks them up.
        YSUtil_LoadLanguageStrings(m_langStrings, m_section)
        ' A missing setting defaults to "0", so the hotkey stays off unless it has been enabled.
        Dim enabled As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), m_section, "HotkeyEnabled", "0"))
        If enabled Then
            Dim strKeystroke As String
            strKeystroke = GetSetting(YSUtil_GetAppTitle(), m_section, "Keystroke", "F6")
            Dim hotKey As HookLibrary.KeyStroke = YSUtil_ConvertToHotkey(strKeystroke)
            m_engine.YSAddHotkey(Me, hotKey)
        End If
        ' As in RefreshButton, a missing EnableButton setting defaults to "1", which shows the button.
        enabled = CInt(GetSetting(YSUtil_GetAppTitle(), m_section, "EnableButton", "1"))
        ' The button goes only on the explorer that just opened.
        If enabled Then m_engine.YSAddButtonExplorer(Me, 1, 1084, m_strButtonTitle, True, explorer)
        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "VCardConverter.YSExplorerOpen")
    End Function

    Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerClose
        'Not implemented
    End Function

    Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerActivate
        'Not implemented
    End Function

    Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate
        'Not implemented
    End Function

    Private Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer
        'Not implemented
    End Function

    Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorOpen
        'Not implemented
    End Function

    Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorClose
        'Not implemented
    End Function

    Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorActivate
        'Not implemented
    End Function

    Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate
        'Not implemented
    End Function

    ''' <summary>
    ''' The button, menu and hotkey actions ignore their ids and CancelDefault and all start the
    ''' same export.
    ''' </summary>
    Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction
        Call ExplorerButtonClick()
    End Function

    Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction
        Call ExplorerButtonClick()
    End Function

    Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction
        Call ExplorerButtonClick()
    End Function

    Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType,
                       ByRef Item As Object,
                       ByRef Cancel As Boolean,
                       ByRef folderEntryId As String,
                       ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent
        'Not implemented
    End Function

#End Region

#End Region

#Region "PRIVATE FUNCTIONS"

    ''' <summary>Handles clicks of the module's toolbar button on the explorer.</summary>
    ''' <remarks></remarks>
    Private Sub ExplorerButtonClick()
        Dim explorer As Outlook.Explorer
        Dim selection As Outlook.Selection
        Dim theItem As Object
        Dim clsVCard As VCardConverterShared.CVCard
        Dim i, j, lngLineStep As Integer
        Try
            explorer = m_engine.olApp.ActiveExplorer()
            ' An empty folder and an empty selection both show language string 53.
            If explorer.CurrentFolder.Items.Count() = 0 Then
                MsgBox(YSUtil_GetHelpForControl(m_langStrings, 53), MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxSetForeground, m_strButtonTitle)
            Else
                ' lngLineStep records the last step reached, from 2 to 16, so the error message
                ' can report where the failure happened.
                lngLineStep = 2
                selection = explorer.Selection
                lngLineStep = 4
                If selection.Count() = 0 Then
                    MsgBox(YSUtil_GetHelpForControl(m_langStrings, 53), MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxSetForeground, m_strButtonTitle)
                Else
                    Dim fdExportFolder As New System.Windows.Forms.FolderBrowserDialog
                    With fdExportFolder
                        .Description = YSUtil_GetHelpForControl(m_langStrings, 9)
                        ' The dialog starts in the user's Documents folder, and the export only
                        ' runs when the user confirms with OK.
                        .SelectedPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)
                        .ShowNewFolderButton = True
                    End With
                    Dim dResults As System.Windows.Forms.DialogResult
                    dResults = fdExportFolder.ShowDialog()
                    If dResults = Windows.Forms.DialogResult.OK Then
                        Dim strDirectory As String
                        strDirectory = fdExportFolder.SelectedPath
                        lngLineStep = 6
                        clsVCard = New VCardConverterShared.CVCard
                        lngLineStep = 8
                        clsVCard.LangStrings = m_langStrings
                        lngLineStep = 10
                        ' The Outlook version and the language strings are given to CVCard before
                        ' the first export.
                        clsVCard.OutlookVersion = m_engine.olApp.Version()
                        lngLineStep = 12
                        ' j counts only the exports that CVCard reports as successful; for
                        ' example, 3 contacts plus 2 mail items with one failed export gives j =
                        ' 2.
                        j = 0
                        Dim blnSuccess As Boolean
                        For i = 1 To selection.Count()
                            lngLineStep = 14
                            theItem = selection.Item(i)
                            lngLineStep = 16
                            ' Items that are not contacts are skipped without any message.
                            If OutlookTypeName(theItem) = "ContactItem" Then
                                blnSuccess = clsVCard.ExportVCard(theItem, strDirectory)
                                If blnSuccess Then j = j + 1
                            End If
                            theItem = Nothing
                        Next i
                        clsVCard = Nothing
                        ' The summary is built from language string 29, then the count, then
                        ' string 30.
                        MsgBox(YSUtil_GetHelpForControl(m_langStrings, 29) & " " & j & " " & YSUtil_GetHelpForControl(m_langStrings, 30), MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxSetForeground, m_strButtonTitle)
                        ' Forces a collection once the loop has dropped its item references, so
                        ' the runtime wrappers for the Outlook items can be released.
                        GC.Collect()
                    End If
                End If
                selection = Nothing
            End If
            explorer = Nothing
        Catch exError As CTrialException
            'Not an error.  Trial expired.
        Catch ex As Exception
            ' The message includes the step number stored in lngLineStep; a CTrialException is
            ' caught separately above and shows nothing.
            YSUtil_MsgBox("Error occurred at line " & lngLineStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.ExplorerButtonClick")
        Finally
            ' The Finally block clears the references on every path, including after an exception.
            theItem = Nothing
            selection = Nothing
            explorer = Nothing
        End Try
    End Sub

    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        ' Forwards to the engine's log and passes this module as the source.
        m_engine.WriteToLog(Me, functionName, msg)
    End Sub

#End Region

End Class

''' <summary>
''' Module-wide constants; m_section names the registry section used for every setting read and
''' written here, and it is also the log source.
''' </summary>
Module Globals
    Public Const m_section As String = "VCardConverter"
    Public Const m_friendlyName As String = "VCard Converter"
    Public Const m_addInId As Integer = 29
    ''' <summary>
    ''' Deletes the file only if it exists, and On Error Resume Next hides any failure of the
    ''' delete.
    ''' </summary>
    Public Function MyDeleteFile(ByVal myFileName As String) As Boolean
        On Error Resume Next
        If My.Computer.FileSystem.FileExists(myFileName) Then
            My.Computer.FileSystem.DeleteFile(myFileName)
            Err.Clear()
        End If
    End Function
End Module
