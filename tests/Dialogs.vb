Imports System.Diagnostics
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Answers the dialogs that the code opens, as a person would under Xvfb: it reads each one and clicks
''' the button it is told to (xdotool), and keeps what each said as "title: text".
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Private ReadOnly m_seen As New List(Of String)
    Private ReadOnly m_folderButton As String
    Private ReadOnly m_messageButton As String
    Private ReadOnly m_answered As New Dictionary(Of Form, Date)
    Private ReadOnly m_watcher As Thread
    Private m_stopping As Boolean

    Public Sub New(ByVal folderButton As String, ByVal messageButton As String)
        m_folderButton = folderButton
        m_messageButton = messageButton
        m_watcher = New Thread(AddressOf Watch) With {.IsBackground = True}
        m_watcher.Start()
    End Sub

    Private Sub Watch()
        Do Until m_stopping
            Thread.Sleep(100)
            Dim forms() As Form
            Try
                forms = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch ex As InvalidOperationException
                Continue Do
            End Try
            For Each dialog As Form In forms
                ' A dialog still open a second after its click is clicked again, as a person would.
                If Not dialog.Visible OrElse m_answered.ContainsKey(dialog) AndAlso Date.Now < m_answered(dialog).AddSeconds(1) Then Continue For
                Dim isFolder As Boolean = dialog.Text = "Browse For Folder"
                Dim button As String = Xdotool("search --onlyvisible --name ^" & If(isFolder, m_folderButton, m_messageButton) & "$").Split(CChar(vbLf))(0)
                If button = "" Then Continue For
                If Not m_answered.ContainsKey(dialog) Then
                    SyncLock m_seen
                        m_seen.Add(dialog.Text & ": " & If(isFolder, "", MessageText(dialog)))
                    End SyncLock
                End If
                m_answered(dialog) = Date.Now
                Xdotool("mousemove --window " & button & " 5 5 click 1")
            Next
        Loop
    End Sub

    ''' <summary>The text a message box shows.</summary>
    Private Shared Function MessageText(ByVal dialog As Form) As String
        Dim field As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        Return If(field Is Nothing, "", CStr(field.GetValue(dialog)))
    End Function

    Private Shared Function Xdotool(ByVal arguments As String) As String
        Dim start As New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using run As Process = Process.Start(start)
            Dim output As String = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>What the dialogs said, one a line.</summary>
    Public Overrides Function ToString() As String
        SyncLock m_seen
            Return String.Join(vbLf, m_seen)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_stopping = True
        m_watcher.Join()
    End Sub
End Class
