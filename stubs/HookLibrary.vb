' Stand-in for HookLibrary, the add-in engine's keyboard-hook library, which can't be had here:
' a hotkey, a key with its modifiers.
Imports System.Windows.Forms

Namespace HookLibrary
    Public Class KeyStroke
        Public Property Key As Keys
        Public Property Modifiers As Keys

        ''' <summary>The hotkey as it is written in the settings, for example "Ctrl+Shift+F7".</summary>
        Public Overrides Function ToString() As String
            Dim text As String = ""
            If (Modifiers And Keys.Control) <> 0 Then text &= "Ctrl+"
            If (Modifiers And Keys.Alt) <> 0 Then text &= "Alt+"
            If (Modifiers And Keys.Shift) <> 0 Then text &= "Shift+"
            Return text & Key.ToString()
        End Function
    End Class
End Namespace
