Imports Microsoft.Office.Interop
Imports VCardConverter

''' <summary>The module's jobs (M1-M6), as the host stand-in's engine loads and calls CVCardConverter.</summary>
Public Class ModuleTests
    Inherits Fixture

    ''' <summary>
    ''' Summary for an export of selected contacts. Unlike the folder exports' summary, it has a
    ''' space before the count.
    ''' </summary>
    Private Const Summary As String = "VCard Converter: Contacts exported: 2 contact(s) written."
    Private Const NothingSelected As String = "VCard Converter: Please select one or more contacts first."

    Private Sub AddTwoContactsAndAMail()
        AddContactsAndAMail("add FirstName=Ann LastName=Smith Email1Address=ann@example.org", "add FirstName=Bob LastName=Jones")
        ' Selects items 1 to 3, the two contacts and the mail, so each export of the selection
        ' also shows that the mail item is skipped.
        Run("select 1 2 3")
    End Sub

    <Fact>
    Public Sub StartupSavesTheAddInIdAndKeepsTheFirstEngine()
        ' Loading the module stores its add-in id, 29, as a setting. The add-in reports its key,
        ' both names, an empty user and the version of the module assembly.
        Assert.Equal("29", Setting("AddInId"))
        With Engine.AddIn
            Assert.Equal({"29", "VCardConverter", "VCard Converter", "", GetType(CVCardConverter).Assembly.GetName().Version.ToString()}, {.Key, .RegistryName, .FriendlyName, .User, .Version})
        End With
        Dim second As New Engine(New Outlook.Application)
        ' Starting up again with a second engine leaves the first one in use: after RefreshButton
        ' only the first engine has a button.
        Engine.AddIn.YSStartup(second)
        Run("message RefreshButton")
        Assert.Empty(second.Buttons)
        Assert.Single(Engine.Buttons)
    End Sub

    <Fact>
    Public Sub ExplorerOpenAddsTheButtonAndTheHotkeyOnlyWhenEnabled()
        ' After Clean no HotkeyEnabled setting exists, so the first explorer gets the button but
        ' no hotkey. Once hotkeys are enabled, a new explorer gets the button too, and F6 is
        ' registered although no Keystroke setting was made.
        Assert.Equal("button on explorer(s): 1; hotkeys: ", Engine.Describe())
        Run("setting VCardConverter HotkeyEnabled 1")
        Run("explorer")
        Assert.Equal("button on explorer(s): 1 2; hotkeys: F6", Engine.Describe())
    End Sub

    <Fact>
    Public Sub ButtonExportsTheSelectedContacts()
        AddTwoContactsAndAMail()
        Dim said As String = Run("click")
        ' A click asks for a folder first. Answering OK leaves one file per contact in Documents,
        ' each named by its FileAs.
        Assert.Contains("Browse For Folder", said)
        Assert.EndsWith(Summary, said)
        Assert.Equal({"Jones, Bob.vcf", "Smith, Ann.vcf"}, DocumentFiles("*.vcf"))
        ' The email line carries the PREF and INTERNET types.
        Assert.Contains("EMAIL;PREF;INTERNET:ann@example.org", File.ReadAllText(Path.Combine(Documents, "Smith, Ann.vcf")))
    End Sub

    <Fact>
    Public Sub HotkeyAndMenuExportTheSelectedContactsToo()
        AddTwoContactsAndAMail()
        ' F6 does nothing until HotkeyEnabled is set and RefreshHotkey registers it.
        Assert.Contains("is not a hotkey", Run("key F6"))
        Run("setting VCardConverter HotkeyEnabled 1")
        Run("message RefreshHotkey")
        Assert.EndsWith(Summary, Run("key F6"))
        Assert.EndsWith(Summary, Run("menu"))
        ' The hotkey and the menu each export the selection once, so the second set of files is
        ' numbered with -1.
        Assert.Equal({"Jones, Bob-1.vcf", "Jones, Bob.vcf", "Smith, Ann-1.vcf", "Smith, Ann.vcf"}, DocumentFiles("*.vcf"))
    End Sub

    <Fact>
    Public Sub AnEmptyFolderOrSelectionOnlyShowsMessage53()
        ' With an empty folder, and again with a contact but no selection, only the message box is
        ' shown, and the output ends with its text.
        Assert.EndsWith(vbLf & NothingSelected, Run("click"))
        Run("add FirstName=Ann LastName=Smith")
        Assert.EndsWith(vbLf & NothingSelected, Run("click"))
        Assert.Empty(DocumentFiles("*.vcf"))
    End Sub

    <Fact>
    Public Sub CancellingTheFolderDialogExportsNothing()
        AddTwoContactsAndAMail()
        ' A cancelled folder dialog is recorded with an empty text and is the last thing said; no
        ' file is written.
        Assert.EndsWith("Browse For Folder: ", Run("click", folderButton:="Cancel"))
        Assert.Empty(DocumentFiles("*.vcf"))
    End Sub

    <Fact>
    Public Sub AUsedUpTrialExportsNothing()
        AddTwoContactsAndAMail()
        UseUpTheTrial()
        ' The folder dialog is still shown when the trial is used up, but nothing follows it and
        ' no file is written.
        Assert.EndsWith("Browse For Folder: ", Run("click"))
        Assert.Empty(DocumentFiles("*.vcf"))
    End Sub

    <Fact>
    Public Sub RefreshHotkeySwapsTheOldKeystrokeForTheNewOne()
        Run("setting VCardConverter HotkeyEnabled 1")
        ' Trim drops the line feed that Run adds before the empty dialog list. While hotkeys are
        ' enabled, RefreshHotkey drops OldKeystroke and registers Keystroke; once they are
        ' disabled, none is left.
        Assert.EndsWith("hotkeys: F6", Run("message RefreshHotkey").Trim())
        Run("setting VCardConverter OldKeystroke F6")
        Run("setting VCardConverter Keystroke Ctrl+Shift+F9")
        Assert.EndsWith("hotkeys: Ctrl+Shift+F9", Run("message RefreshHotkey").Trim())
        Run("setting VCardConverter OldKeystroke Ctrl+Shift+F9")
        Run("setting VCardConverter HotkeyEnabled 0")
        Assert.EndsWith("hotkeys:", Run("message RefreshHotkey").Trim())
    End Sub

    <Fact>
    Public Sub RefreshButtonPutsTheButtonOnEveryExplorerOrNone()
        Run("explorer")
        ' RefreshButton puts a button on each open explorer, here two. With EnableButton 0 it
        ' removes them all, and a click then finds no button.
        Assert.StartsWith("sent RefreshButton; button on explorer(s): 1 2;", Run("message RefreshButton"))
        Assert.Equal(2, Engine.Buttons.Count)
        Run("setting VCardConverter EnableButton 0")
        Run("message RefreshButton")
        Assert.Empty(Engine.Buttons)
        Assert.StartsWith("the module has no button", Run("click"))
    End Sub

    <Fact>
    Public Sub ShutdownLogsAndReleasesTheEngine()
        Run("quit")
        ' Quitting writes a tab-separated shutdown line at the end of the log. A message sent
        ' afterwards fails with the module's error text, which shows the engine was let go.
        Assert.EndsWith("VCardConverter" & vbTab & "Shutdown" & vbTab & "VCardConverter is stopping", File.ReadAllText(DataFolder & "Log.txt").TrimEnd())
        Assert.Contains("VCardConverter.SendMessage: Error occurred.", Run("message RefreshButton"))
    End Sub
End Class
