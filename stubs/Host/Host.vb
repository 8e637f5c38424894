' Stand-in for Outlook and the add-in engine, the programs that load this module; neither can be had
' here. It makes the Outlook stand-in (a Contacts folder with one explorer on it), loads
' CVCardConverter by its ProgId as the engine does and calls it through IModuleAPI, and makes the CVCard
' calls of the engine's import/export dialog. It reads commands, one a line, from standard input.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports C1.Win.C1SuperTooltip
Imports ElnetoInterfaceEngine
Imports ElnetoShared
Imports HookLibrary
Imports Microsoft.Office.Interop
Imports VCardConverter.VCardConverterShared

''' <summary>The engine's side of IEngineAPI: it keeps the module's hotkeys and explorer buttons.</summary>
Public Class Engine
    Implements IEngineAPI

    Public Class ExplorerButton
        Public Id As Integer
        Public Caption As String
        Public Explorer As Outlook.Explorer
    End Class

    Public ReadOnly Hotkeys As New List(Of String)
    Public ReadOnly Buttons As New List(Of ExplorerButton)
    Public AddIn As IModuleAPI
    Private m_lastButtonId As Integer

    Public Sub New(ByVal app As Outlook.Application)
        olApp = app
    End Sub

    Public ReadOnly Property olApp As Outlook.Application Implements IEngineAPI.olApp

    ''' <summary>Loads the module by its ProgId, starts it and opens it on each explorer, as the engine does.</summary>
    Public Function LoadModule() As IModuleAPI
        Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(GetType(Engine).Assembly.Location), "VCardConverter.dll"))
        AddIn = CreateObject("CVCardConverter_NET.CVCardConverter")
        AddIn.YSStartup(Me)
        For i As Integer = 1 To olApp.Explorers.Count
            AddIn.YSExplorerOpen(olApp.Explorers(i))
        Next
        Return AddIn
    End Function

    Public Function YSAddHotkey(ByVal addIn As IModuleAPI, ByVal hotkey As KeyStroke) As Integer Implements IEngineAPI.YSAddHotkey
        Hotkeys.Add(hotkey.ToString())
    End Function

    Public Function YSRemoveHotkey(ByVal addIn As IModuleAPI, ByVal hotkey As KeyStroke) As Integer Implements IEngineAPI.YSRemoveHotkey
        Hotkeys.RemoveAll(Function(key) key = hotkey.ToString())
    End Function

    Public Function YSAddButtonExplorer(ByVal addIn As IModuleAPI, ByVal position As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer) As Integer Implements IEngineAPI.YSAddButtonExplorer
        m_lastButtonId += 1
        Buttons.Add(New ExplorerButton With {.Id = m_lastButtonId, .Caption = caption, .Explorer = explorer})
        Return m_lastButtonId
    End Function

    Public Function YSRemoveButtonExplorer(ByVal addIn As IModuleAPI, ByVal caption As String) As Integer Implements IEngineAPI.YSRemoveButtonExplorer
        Buttons.RemoveAll(Function(button) button.Caption = caption)
    End Function

    Public Sub WriteToLog(ByVal addIn As IModuleAPI, ByVal functionName As String, ByVal message As String) Implements IEngineAPI.WriteToLog
        Call New CLog().SaveMessage(addIn.RegistryName, functionName, message)
    End Sub

    ''' <summary>The buttons and hotkeys the module has now.</summary>
    Public Function Describe() As String
        Dim onExplorers = Enumerable.Range(1, olApp.Explorers.Count).Where(Function(i) Buttons.Exists(Function(b) b.Explorer Is olApp.Explorers(i)))
        Return "button on explorer(s): " & String.Join(" ", onExplorers) & "; hotkeys: " & String.Join(" ", Hotkeys)
    End Function
End Class

Public Module Host
    Public Sub Main()
        Dim engine As New Engine(New Outlook.Application)
        Dim addIn As IModuleAPI = engine.LoadModule()
        Console.WriteLine("Loaded " & addIn.FriendlyName & " " & addIn.Version & " (key " & addIn.Key & "); " & engine.Describe())
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Console.WriteLine(Run(engine, line))
            If line.Trim() = "quit" Then Exit Do
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>Carries out one command and tells what it did.</summary>
    Public Function Run(ByVal engine As Engine, ByVal line As String) As String
        Dim words() As String = line.Trim().Split(New Char() {" "c}, 2)
        Dim argument As String = If(words.Length > 1, words(1).Trim(), "")
        Dim explorer As Outlook.Explorer = engine.olApp.ActiveExplorer()
        Dim contacts As Outlook.MAPIFolder = explorer.CurrentFolder
        Select Case words(0)
            Case "add"
                Dim contact As Outlook.ContactItem = contacts.Items.Add(Outlook.OlItemType.olContactItem)
                For Each field As Match In Regex.Matches(argument, "(\w+)=(""[^""]*""|\S*)")
                    CallByName(contact, field.Groups(1).Value, CallType.Let, field.Groups(2).Value.Trim(""""c))
                Next
                contact.Save()
                Return "added " & contacts.Items.Count & ". " & contact.FileAs
            Case "list"
                Dim listing As String = contacts.Items.Count & " item(s)"
                For i As Integer = 1 To contacts.Items.Count
                    listing &= vbLf & i & ". " & Describe(contacts.Items(i))
                Next
                Return listing
            Case "select"
                explorer.ClearSelection()
                For Each number As String In argument.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    explorer.AddToSelection(contacts.Items(CInt(number)))
                Next
                Return explorer.Selection.Count & " selected"
            Case "click"
                Dim button As Engine.ExplorerButton = engine.Buttons.Find(Function(b) b.Explorer Is explorer)
                If button Is Nothing Then Return "the module has no button on this explorer"
                engine.AddIn.YSButtonAction(button.Id, False)
                Return "clicked " & button.Caption
            Case "key"
                Dim hotkey As KeyStroke = CYSUtil.YSUtil_ConvertToHotkey(argument)
                If Not engine.Hotkeys.Contains(hotkey.ToString()) Then Return hotkey.ToString() & " is not a hotkey of the module"
                engine.AddIn.YSHotkeyAction(hotkey)
                Return "pressed " & hotkey.ToString()
            Case "menu"
                engine.AddIn.YSMenuAction(1, False)
                Return "menu item chosen"
            Case "message"
                engine.AddIn.YSSendMessage(argument)
                Return "sent " & argument & "; " & engine.Describe()
            Case "setting"
                Dim parts() As String = argument.Split(New Char() {" "c}, 3)
                SaveSetting(CYSUtil.YSUtil_GetAppTitle(), parts(0), parts(1), If(parts.Length > 2, parts(2), ""))
                Return "saved " & parts(1)
            Case "explorer"
                engine.AddIn.YSExplorerOpen(engine.olApp.Explorers.Add(contacts))
                Return "explorer " & engine.olApp.Explorers.Count & " opened; " & engine.Describe()
            Case "import-vcf", "import-csv"
                Dim newLabel As New C1SuperLabel, updatedLabel As New C1SuperLabel
                If words(0) = "import-vcf" Then
                    NewCVCard(engine).ImportFromFile(argument, newLabel, updatedLabel, contacts)
                Else
                    NewCVCard(engine).ImportFromCSVFile(argument, newLabel, updatedLabel, contacts)
                End If
                Return "new: " & newLabel.Text & ", updated: " & updatedLabel.Text
            Case "export-vcf"
                NewCVCard(engine).ExportVCards(contacts, argument)
                Return "exported to " & argument
            Case "export-csv"
                NewCVCard(engine).ExportToCSV(contacts, argument)
                Return "exported to " & argument
            Case "quit"
                engine.AddIn.YSShutdown()
                Return "stopped"
        End Select
        Return "commands: add Field=Value ..., list, select N ..., click, key KEY, menu, message TEXT, setting SECTION KEY VALUE, explorer, import-vcf FILE, import-csv FILE, export-vcf FOLDER, export-csv FOLDER, quit"
    End Function

    ''' <summary>A CVCard set up as CVCardConverter sets one up.</summary>
    Public Function NewCVCard(ByVal engine As Engine) As CVCard
        Dim strings As Dictionary(Of String, String) = Nothing
        CYSUtil.YSUtil_LoadLanguageStrings(strings, engine.AddIn.RegistryName)
        Dim card As New CVCard
        card.LangStrings = strings
        card.OutlookVersion = engine.olApp.Version
        card.olApp = engine.olApp
        Return card
    End Function

    ''' <summary>An item's type and the values it holds.</summary>
    Private Function Describe(ByVal item As Object) As String
        Dim text As String = TypeName(item)
        If TypeOf item Is Outlook.ContactItem Then
            text = item.FileAs & ":"
            For Each field As PropertyInfo In GetType(Outlook.ContactItem).GetProperties()
                Dim value As Object = field.GetValue(item)
                If field.Name <> "FileAs" AndAlso field.Name <> "EntryID" AndAlso (TypeOf value Is String AndAlso value <> "" OrElse TypeOf value Is Date AndAlso value <> #1/1/4501# OrElse TypeOf value Is Boolean AndAlso value) Then
                    text &= " " & field.Name & "=" & Replace(CStr(value), vbCrLf, " / ")
                End If
            Next
        End If
        Return text
    End Function
End Module
