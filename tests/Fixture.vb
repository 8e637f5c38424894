Imports ElnetoShared
Imports Microsoft.Office.Interop

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts as a fresh install: no settings, log, report, trial uses or exported files in the
''' run's own HOME. The host stand-in's engine loads the module, with the Outlook stand-in's Contacts folder.
''' </summary>
Public MustInherit Class Fixture
    Implements IDisposable

    Protected ReadOnly Engine As Engine
    Protected ReadOnly Documents As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    Protected ReadOnly DataFolder As String = CYSUtil.YSUtil_GetAppDataFolder(False)

    Protected Sub New()
        Clean()
        Engine = New Engine(New Outlook.Application)
        Engine.LoadModule()
    End Sub

    Protected ReadOnly Property Contacts As Outlook.MAPIFolder
        Get
            Return Engine.olApp.ActiveExplorer().CurrentFolder
        End Get
    End Property

    ''' <summary>Runs a host command, answering its dialogs; returns what the host and the dialogs said.</summary>
    Protected Function Run(ByVal command As String, Optional ByVal folderButton As String = "OK", Optional ByVal messageButton As String = "OK") As String
        Dim said As String = ""
        Dim shown As String = Answer(Sub() said = Host.Run(Engine, command), folderButton, messageButton)
        Return said & vbLf & shown
    End Function

    ''' <summary>Runs the action, answering its dialogs; returns what the dialogs said.</summary>
    Protected Function Answer(ByVal action As Action, Optional ByVal folderButton As String = "OK", Optional ByVal messageButton As String = "OK") As String
        Using dialogs As New Dialogs(folderButton, messageButton)
            action()
            Return dialogs.ToString()
        End Using
    End Function

    ''' <summary>Writes the text to a file and imports it with the host's import-vcf or import-csv.</summary>
    Protected Function Import(ByVal text As String, Optional ByVal kind As String = "vcf") As String
        Static importCount As Integer
        importCount += 1
        Dim file As String = DataFolder & "import" & importCount & "." & kind
        IO.File.WriteAllText(file, text)
        Return Run("import-" & kind & " " & file)
    End Function

    ''' <summary>Adds contacts with the host's add command, then a mail: an item that is no contact.</summary>
    Protected Sub AddContactsAndAMail(ByVal ParamArray addCommands() As String)
        For Each command As String In addCommands
            Run(command)
        Next
        Contacts.Items.Add(Outlook.OlItemType.olMailItem).Save()
    End Sub

    Protected Function Contact(ByVal index As Integer) As Outlook.ContactItem
        Return Contacts.Items(index)
    End Function

    ''' <summary>Uses the trial up, as uses of the module would.</summary>
    Protected Sub UseUpTheTrial()
        Dim trial As New ElnetoRegistration.CActivation("VCardConverter", 29)
        Do While trial.IsTrialCountDone("VCard Converter", "VCardConverter", 29) > 0
            trial.IncrementTrialCount("VCard Converter", "VCardConverter", 29)
        Loop
    End Sub

    ''' <summary>A vCard 3.0 of these lines.</summary>
    Protected Shared Function Card(ByVal ParamArray lines() As String) As String
        Return "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf & "END:VCARD" & vbCrLf
    End Function

    Protected Function Setting(ByVal key As String, Optional ByVal section As String = "VCardConverter") As String
        Return GetSetting(CYSUtil.YSUtil_GetAppTitle(), section, key, "")
    End Function

    Protected Function DocumentFiles(ByVal pattern As String) As String()
        Return Directory.GetFiles(Documents, pattern).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    Private Sub Clean()
        For Each section As String In {"VCardConverter", "ElnetoSoftware"}
            Try
                DeleteSetting(CYSUtil.YSUtil_GetAppTitle(), section)
            Catch ex As ArgumentException
            End Try
        Next
        For Each leftOver As String In Directory.GetFiles(DataFolder).Concat(Directory.GetFiles(Documents, "*.csv")).Concat(Directory.GetFiles(Documents, "*.vcf"))
            File.Delete(leftOver)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clean()
    End Sub
End Class
