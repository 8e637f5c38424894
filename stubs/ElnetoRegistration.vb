' Stand-in for ElnetoRegistration, the maker's licensing library, which can't be had here. No licence
' key exists or can be made, so a module is always in trial mode: the trial allows TrialUses uses, and
' the count of uses is kept for each module in the data folder across runs.
Imports System.IO
Imports ElnetoShared

Namespace ElnetoRegistration

    Public Class CTrialException
        Inherits Exception

        Public Sub New()
            MyBase.New("The trial is used up.")
        End Sub
    End Class

    Public Class CActivation
        Private Const TrialUses As Integer = 50
        Private ReadOnly m_countFile As String

        Public Sub New(ByVal moduleName As String, ByVal moduleId As Integer)
            m_countFile = CYSUtil.YSUtil_GetAppDataFolder(False) & moduleName & "-" & moduleId & ".trial"
        End Sub

        Public Function IsInTrialMode() As Boolean
            Return True
        End Function

        ''' <summary>The uses left; 0 when the trial is used up.</summary>
        Public Function IsTrialCountDone(ByVal friendlyName As String, ByVal section As String, ByVal id As Integer) As Integer
            Dim used As Integer = If(File.Exists(m_countFile), CInt(File.ReadAllText(m_countFile)), 0)
            Return Math.Max(0, TrialUses - used)
        End Function

        Public Sub IncrementTrialCount(ByVal friendlyName As String, ByVal section As String, ByVal id As Integer)
            Dim left As Integer = IsTrialCountDone(friendlyName, section, id)
            If left = 0 Then Throw New CTrialException
            File.WriteAllText(m_countFile, CStr(TrialUses - left + 1))
        End Sub
    End Class

End Namespace
