' Stand-in for ElnetoShared, the maker's shared library, which can't be had here: the helpers the
' project calls (settings' application name, data folder, message boxes, language strings, hotkeys,
' file names and encodings) and CLog, the log file in the data folder.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Namespace ElnetoShared

    Public Class CYSUtil
        Private Const LanguageStringsFile As String = "LanguageStrings.ini"

        ''' <summary>The application name under which GetSetting and SaveSetting keep the settings.</summary>
        Public Shared Function YSUtil_GetAppTitle() As String
            Return "OutlookAddIns"
        End Function

        ''' <summary>The application's data folder, created if missing, with a trailing separator.</summary>
        Public Shared Function YSUtil_GetAppDataFolder(ByVal allUsers As Boolean) As String
            Dim root As Environment.SpecialFolder = If(allUsers, Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolder.ApplicationData)
            Dim folder As String = Path.Combine(Environment.GetFolderPath(root), YSUtil_GetAppTitle())
            Directory.CreateDirectory(folder)
            Return folder & Path.DirectorySeparatorChar
        End Function

        Public Shared Function YSUtil_MsgBox(ByVal message As String, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As String = "") As MsgBoxResult
            Return MsgBox(message, buttons, title)
        End Function

        ''' <summary>The language string with that number; "" when there is none.</summary>
        Public Shared Function YSUtil_GetHelpForControl(ByVal strings As Dictionary(Of String, String), ByVal number As String) As String
            Dim text As String = ""
            If strings IsNot Nothing AndAlso strings.TryGetValue(number, text) Then Return text
            Return ""
        End Function

        ''' <summary>Fills strings with the "number=text" lines of the section in LanguageStrings.ini.</summary>
        Public Shared Sub YSUtil_LoadLanguageStrings(ByRef strings As Dictionary(Of String, String), ByVal section As String)
            strings = New Dictionary(Of String, String)
            Dim current As String = ""
            For Each line As String In File.ReadAllLines(Path.Combine(Path.GetDirectoryName(GetType(CYSUtil).Assembly.Location), LanguageStringsFile))
                Dim equalsAt As Integer = line.IndexOf("="c)
                If line.StartsWith("[") Then
                    current = line.Trim("["c, "]"c, " "c)
                ElseIf equalsAt > 0 AndAlso current = section Then
                    strings(line.Substring(0, equalsAt).Trim()) = line.Substring(equalsAt + 1)
                End If
            Next
        End Sub

        ''' <summary>"F7" or "Ctrl+Shift+F7" as a hotkey.</summary>
        Public Shared Function YSUtil_ConvertToHotkey(ByVal text As String) As HookLibrary.KeyStroke
            Dim hotkey As New HookLibrary.KeyStroke
            Dim parts() As String = text.Split("+"c)
            For i As Integer = 0 To parts.Length - 2
                Select Case parts(i).Trim().ToUpperInvariant()
                    Case "CTRL" : hotkey.Modifiers = hotkey.Modifiers Or Keys.Control
                    Case "ALT" : hotkey.Modifiers = hotkey.Modifiers Or Keys.Alt
                    Case "SHIFT" : hotkey.Modifiers = hotkey.Modifiers Or Keys.Shift
                End Select
            Next
            hotkey.Key = [Enum].Parse(GetType(Keys), parts(parts.Length - 1).Trim(), True)
            Return hotkey
        End Function

        ''' <summary>The user the volume licences name. No licence can be had here, so none.</summary>
        Public Shared Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function

        ''' <summary>The folder path without its trailing separator.</summary>
        Public Shared Function YSUtil_FixPath(ByVal folder As String) As String
            Return folder.TrimEnd("\"c, "/"c)
        End Function

        ''' <summary>The characters Windows forbids in file names become "_"; CR and LF stay.</summary>
        Public Shared Function YSUtil_MakeValidFileName(ByVal name As String) As String
            For Each forbidden As Char In "\/:*?""<>|"
                name = name.Replace(forbidden, "_"c)
            Next
            Return name
        End Function

        Public Shared Function YSUtil_FileExists(ByVal fileName As String) As Boolean
            Return File.Exists(fileName)
        End Function

        ''' <summary>The encoding that the file's byte-order mark names, else the system's default.</summary>
        Public Shared Function YSUtil_GetFileEncoding(ByVal fileName As String) As Encoding
            Dim bom(3) As Byte
            Using stream As FileStream = File.OpenRead(fileName)
                stream.Read(bom, 0, 4)
            End Using
            If bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then Return Encoding.UTF8
            If bom(0) = &HFF AndAlso bom(1) = &HFE AndAlso bom(2) = 0 AndAlso bom(3) = 0 Then Return Encoding.UTF32
            If bom(0) = &HFF AndAlso bom(1) = &HFE Then Return Encoding.Unicode
            If bom(0) = &HFE AndAlso bom(1) = &HFF Then Return Encoding.BigEndianUnicode
            Return Encoding.Default
        End Function

        ''' <summary>The Outlook type of an item, for example "ContactItem".</summary>
        Public Shared Function OutlookTypeName(ByVal item As Object) As String
            Return TypeName(item)
        End Function
    End Class

    Public Class CLog
        ''' <summary>Appends a dated line to Log.txt in the data folder. The flag is not used here.</summary>
        Public Sub SaveMessage(ByVal section As String, ByVal functionName As String, ByVal message As String, Optional ByVal flag As Boolean = False)
            File.AppendAllText(CYSUtil.YSUtil_GetAppDataFolder(False) & "Log.txt", Now & vbTab & section & vbTab & functionName & vbTab & message & Environment.NewLine)
        End Sub
    End Class

End Namespace
