Option Compare Text

Imports HookLibrary
Imports ElnetoShared
Imports Redemption

Namespace VCardConverterShared
    Partial Public Class CVCard

#Region "PRIVATE FUNCTIONS"

        ''' <summary>
        ''' Both "=0D=0A" and a literal "\n" decode to CRLF, and "\\" to one backslash: the text
        ''' is cut at each "\\" first, so "C:\\new" stays "C:\new".
        ''' </summary>
        Private Function DecodeQuotedEncoding(ByRef text As String) As String
            DecodeQuotedEncoding = String.Join("\", Array.ConvertAll(Split(Replace(text, "=0D=0A", vbCrLf), "\\"), Function(part) Replace(part, "\n", vbCrLf)))
        End Function

        Private Function EncodeQuotedEncoding(ByRef text As String) As String
            ' A backslash is doubled first, so that text such as "C:\new" is not read back as a
            ' line break. CRLF is replaced before lone CR and LF, so a Windows line break becomes
            ' one "\n", not two.
            EncodeQuotedEncoding = Replace(Replace(Replace(Replace(text, "\", "\\"), vbCrLf, "\n"), vbCr, "\n"), vbLf, "\n")
        End Function

        Private Function EscapeCharacters(ByRef text As String) As String
            EscapeCharacters = Replace(Replace(text, ";", "\;"), ",", "\,")
        End Function

        Private Function UnEscapeCharacters(ByRef text As String) As String
            UnEscapeCharacters = Replace(Replace(text, "\;", ";"), "\,", ",")
        End Function

#End Region
    End Class
End Namespace
