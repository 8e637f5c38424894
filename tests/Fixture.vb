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
        Using dialogs As New Dialogs(folderButton, messageButton)
            Dim said As String = Host.Run(Engine, command)
            Threading.Thread.Sleep(300)
            Return said & vbLf & dialogs.ToString()
        End Using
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
