' Each method here takes one vCard property line and copies its value onto a contact object that
' is reached late-bound through Object, so property names such as BusinessAddressCity are resolved
' at run time. The value is taken either with GetValue or by cutting the line at a colon. It is
' then cleaned with DecodeQuotedEncoding and UnEscapeCharacters where needed. The two date
' importers share GetDateFormat, and ImportNote hands hex-escaped text to GetEncodedText.
' ImportPhoto alone reads more lines from the open StreamReader, and it keeps the first line it
' did not use in m_lookAheadLine. Methods with an On Error handler report failures with
' YSUtil_MsgBox and return, and any fields already set stay set; the others let errors reach their
' caller.
Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Globalization
Imports Microsoft.Office.Interop
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports HookLibrary

Namespace VCardConverterShared
Partial Public Class CVCard
    ''' <summary>
    ''' Fills business, home or mailing address fields from one ADR line. Example: "ADR;HOME:;;1
    ''' Main St;Town;;12345;Land" has its first colon at position 9, so the types are the four
    ''' characters from position 5, "HOME". The text after the colon is split on ";" into the parts
    ''' read by the ADR_ indexes.
    ''' </summary>
    Private Sub ImportAdr(ByRef strLine As String, ByRef oContact As Object)
        On Error GoTo HandleError

        Dim nColon As Int16
        ' Positions are Int16, so a colon past 32767 characters makes the assignment from InStr
        ' overflow, which goes to HandleError.
        Dim nI As Int16
        Dim varType() As String
        Dim varData() As String
        Dim strType As String
        Dim strData As String
        Dim strNewType As String
        Dim bENCODING As Boolean

        ' The encoding parameter is looked for on the line as received, before
        ' DecodeQuotedEncoding rewrites it.
        nI = InStr(1, strLine, "ENCODING=", vbTextCompare)
        If nI > 0 Then
            bENCODING = True
        End If

        strLine = DecodeQuotedEncoding(strLine)
        nI = InStr(1, strLine, ":", vbTextCompare)

        If nI > 0 Then
            ' Position 5 follows the line's first four characters. With "ADR:;;..." the colon is
            ' at 4, so the type is empty and the address falls to the business branch below.
            If nI < 5 Then
                strType = ""
            Else
                strType = Mid(strLine, 5, nI - 5)
            End If
            strData = Mid(strLine, nI + 1)
            If bENCODING = True Then
                nColon = InStr(1, strType & ";", ";")
                ' With an encoding parameter, the types end at the first ";", or with the
                ' parameters: "TYPE=HOME;ENCODING=QUOTED-PRINTABLE" gives "HOME".
                strNewType = Replace(Left(UCase(strType), nColon - 1), "TYPE=", "")
                varType = Split(strNewType, ",")
            Else
                ' Types are split on "," and, as version 2.1 lists them, on ";".
                varType = Split(Replace(Replace(strType, "TYPE=", ""), ";", ","), ",")
            End If
            ' Set when a type of its own names the address, so that the others add nothing.
            Dim bNamedType As Boolean = Array.Exists(varType, Function(t) t = "WORK" Or t = "HOME" Or t = "POSTAL")

            ' Empty parts stay as empty strings, so each later part keeps its fixed slot.
            varData = Split(strData, ";")

            Dim nEntries As Int16

            ' Every listed type is handled, so "WORK,POSTAL" writes the same value to both the
            ' business and the mailing fields.
            For nEntries = 0 To UBound(varType)
                Select Case UCase(varType(nEntries))
                    Case "WORK"
                        With oContact
                            ' Each part is written only when the split reached its index, so a
                            ' short value sets the leading fields and leaves the others on the
                            ' contact as they were.
                            If UBound(varData) >= ADR_STREET Then
                                '=========================================================
                                '   This notes the inconsistent way Apple uses escape
                                '   chars. Apple doesn't seem to encode ";" while MS does.
                                '=========================================================
                                .BusinessAddressStreet = UnEscapeCharacters(varData(ADR_STREET))
                            End If
                            ' Only the street goes through UnEscapeCharacters; the other parts are
                            ' stored exactly as split.
                            If UBound(varData) >= ADR_CITY Then .BusinessAddressCity = varData(ADR_CITY)
                            If UBound(varData) >= ADR_COUNTRY Then .BusinessAddressCountry = varData(ADR_COUNTRY)
                            If UBound(varData) >= ADR_POSTAL_CODE Then .BusinessAddressPostalCode = varData(ADR_POSTAL_CODE)
                            If UBound(varData) >= ADR_STATE Then .BusinessAddressState = varData(ADR_STATE)
                            If UBound(varData) >= ADR_PO_BOX Then .BusinessAddressPostOfficeBox = varData(ADR_PO_BOX)
                        End With
                    Case "HOME"
                        With oContact
                            If UBound(varData) >= ADR_STREET Then
                                '=========================================================
                                '   This notes the inconsistent way Apple uses escape
                                '   chars. Apple doesn't seem to encode ";" while MS does.
                                '=========================================================
                                .HomeAddressStreet = UnEscapeCharacters(varData(ADR_STREET))
                            End If
                            If UBound(varData) >= ADR_CITY Then .HomeAddressCity = varData(ADR_CITY)
                            If UBound(varData) >= ADR_COUNTRY Then .HomeAddressCountry = varData(ADR_COUNTRY)
                            If UBound(varData) >= ADR_POSTAL_CODE Then .HomeAddressPostalCode = varData(ADR_POSTAL_CODE)
                            If UBound(varData) >= ADR_STATE Then .HomeAddressState = varData(ADR_STATE)
                            If UBound(varData) >= ADR_PO_BOX Then .HomeAddressPostOfficeBox = varData(ADR_PO_BOX)
                        End With
                    Case "POSTAL"
                        With oContact
                            If UBound(varData) >= ADR_STREET Then
                                '=========================================================
                                '   This notes the inconsistent way Apple uses escape
                                '   chars. Apple doesn't seem to encode ";" while MS does.
                                '=========================================================
                                .MailingAddressStreet = UnEscapeCharacters(varData(ADR_STREET))
                            End If
                            If UBound(varData) >= ADR_CITY Then .MailingAddressCity = varData(ADR_CITY)
                            If UBound(varData) >= ADR_COUNTRY Then .MailingAddressCountry = varData(ADR_COUNTRY)
                            If UBound(varData) >= ADR_POSTAL_CODE Then .MailingAddressPostalCode = varData(ADR_POSTAL_CODE)
                            If UBound(varData) >= ADR_STATE Then .MailingAddressState = varData(ADR_STATE)
                            If UBound(varData) >= ADR_PO_BOX Then .MailingAddressPostOfficeBox = varData(ADR_PO_BOX)
                        End With
                    ' INTL sets nothing. Unknown types, such as PARCEL or an empty type, are
                    ' treated as business, unless the line also names WORK, HOME or POSTAL, as
                    ' in "HOME;PREF".
                    Case "INTL"
                    ' With "ADR;PARCEL:..." bNamedType is False, so the value lands in the
                    ' business fields. With "ADR;HOME;PARCEL:..." the PARCEL pass leaves here and
                    ' only the home fields are filled.
                    Case Else
                        If bNamedType Then Exit Select
                        With oContact
                            If UBound(varData) >= ADR_STREET Then
                                '=========================================================
                                '   This notes the inconsistent way Apple uses escape
                                '   chars. Apple doesn't seem to encode ";" while MS does.
                                '=========================================================
                                .BusinessAddressStreet = UnEscapeCharacters(varData(ADR_STREET))
                            End If
                            If UBound(varData) >= ADR_CITY Then .BusinessAddressCity = varData(ADR_CITY)
                            If UBound(varData) >= ADR_COUNTRY Then .BusinessAddressCountry = varData(ADR_COUNTRY)
                            If UBound(varData) >= ADR_POSTAL_CODE Then .BusinessAddressPostalCode = varData(ADR_POSTAL_CODE)
                            If UBound(varData) >= ADR_STATE Then .BusinessAddressState = varData(ADR_STATE)
                            If UBound(varData) >= ADR_PO_BOX Then .BusinessAddressPostOfficeBox = varData(ADR_PO_BOX)
                        End With
                End Select
            Next
        End If
        Exit Sub
HandleError:
        ' The second message reads FullNameAndCompany from the contact, late-bound, to show which
        ' record failed.
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ImportAdr")
        Call YSUtil_MsgBox("Error while processing: " & strLine & " for " & oContact.FullNameAndCompany, vbOK, "VCardConverter.ImportAdr")
    End Sub
    ''' <summary>
    ''' Accepts a basic date such as "19800215" or an extended one such as "1980-02-15". It rebuilds
    ''' the date in the current culture's short date order, so that IsDate and CDate, which read
    ''' that same culture, parse it back. A value of any other length, such as one with a time part,
    ''' is dropped without a message.
    ''' </summary>
    Private Sub ImportAnniversary(ByRef strLine As String, ByRef oContact As Object)
        On Error GoTo HandleError

        Dim strTemp As String
        Dim strYear As String
        Dim strMonth As String
        Dim strDay As String
        Dim dtTemp As Date
        Dim strDateFormat As String

        Call WriteToLog("ImportAnniversary", "strLine -" & strLine)

        strTemp = GetValue(strLine)
        ' Example: "19800215" gives year "1980", month "02" and day "15".
        If Len(strTemp) = 8 Then
            strYear = Left(strTemp, 4)
            strMonth = Mid(strTemp, 5, 2)
            strDay = Right(strTemp, 2)
            strDateFormat = ""

            strDateFormat = GetDateFormat(strDay, strMonth, strYear)
            ' Impossible values such as "19800240" fail IsDate and are reported instead of stored.
            If IsDate(strDateFormat) = True Then
                dtTemp = CDate(strDateFormat)
                oContact.Anniversary = dtTemp
            Else
                Call YSUtil_MsgBox("Error Occurred.  Reason: " & strTemp & " is not a valid date", vbOK, "VCardConverter.ImportAnniversary")
            End If
        Else
            If Len(strTemp) = 10 Then
                strYear = Left(strTemp, 4)
                ' Position 6 skips the character at position 5; that separator is never checked.
                strMonth = Mid(strTemp, 6, 2)
                strDay = Right(strTemp, 2)
                strDateFormat = ""
                strDateFormat = GetDateFormat(strDay, strMonth, strYear)
                If IsDate(strDateFormat) = True Then
                    dtTemp = CDate(strDateFormat)
                    oContact.Anniversary = dtTemp
                Else
                    Call YSUtil_MsgBox("Error Occurred.  Reason: " & strTemp & " is not a valid date", vbOK, "VCardConverter.ImportAnniversary")
                End If
            End If
        End If
        Exit Sub
HandleError:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ImportAnniversary")
        Call YSUtil_MsgBox("Error while processing: " & strLine & " for " & oContact.FullNameAndCompany, vbOK, "VCardConverter.ImportAnniversary")
    End Sub
    ''' <summary>
    ''' Follows the same two layouts and steps as ImportAnniversary, writing Birthday instead.
    ''' </summary>
    Private Sub ImportBDay(ByRef strLine As String, ByRef oContact As Object)
        On Error GoTo HandleError

        Dim strTemp As String
        Dim strYear As String
        Dim strMonth As String
        Dim strDay As String
        Dim dtTemp As Date
        Dim strDateFormat As String

        Call WriteToLog("ImportBDay", "strLine -" & strLine)

        strTemp = GetValue(strLine)
        If Len(strTemp) = 8 Then
            strYear = Left(strTemp, 4)
            strMonth = Mid(strTemp, 5, 2)
            strDay = Right(strTemp, 2)
            strDateFormat = ""

            strDateFormat = GetDateFormat(strDay, strMonth, strYear)
            If IsDate(strDateFormat) = True Then
                dtTemp = CDate(strDateFormat)
                oContact.Birthday = dtTemp
            Else
                Call YSUtil_MsgBox("Error Occurred.  Reason: " & strTemp & " is not a valid date", vbOK, "VCardConverter.ImportBDay")
            End If
        Else
            If Len(strTemp) = 10 Then
                strYear = Left(strTemp, 4)
                strMonth = Mid(strTemp, 6, 2)
                strDay = Right(strTemp, 2)
                strDateFormat = ""
                strDateFormat = GetDateFormat(strDay, strMonth, strYear)
                If IsDate(strDateFormat) = True Then
                    dtTemp = CDate(strDateFormat)
                    oContact.Birthday = dtTemp
                Else
                    Call YSUtil_MsgBox("Error Occurred.  Reason: " & strTemp & " is not a valid date", vbOK, "VCardConverter.ImportBDay")
                End If
            End If
        End If
        Exit Sub
HandleError:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ImportBDay")
        Call YSUtil_MsgBox("Error while processing: " & strLine & " for " & oContact.FullNameAndCompany, vbOK, "VCardConverter.ImportBDay")
    End Sub
    ''' <summary>
    ''' The whole value, commas included, goes to Categories unchanged. There is no error handler,
    ''' so a failure reaches the caller.
    ''' </summary>
    Private Sub ImportCategories(ByRef strLine As String, ByRef oContact As Object)
        Dim strSet As String

        strSet = GetValue(strLine)
        oContact.Categories = strSet
    End Sub
    ''' <summary>
    ''' Fills the current culture's short date pattern with the given digits. Example with
    ''' "M/d/yyyy": it is lowercased to "m/d/yyyy", and the year pass gives "m/d/1980", the month
    ''' pass "02/d/1980" and the day pass "02/15/1980". Longer tokens are replaced before shorter
    ''' ones, so "yyyy" yields one year, not four. After each pass only digits remain where the
    ''' tokens were, so the later passes cannot change them.
    ''' </summary>
    Private Function GetDateFormat(ByRef dd As String, ByRef mm As String, ByRef yyyy As String) As String
        Dim strFormat As String
        strFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
        strFormat = strFormat.Replace("yyyy", yyyy).Replace("yyy", yyyy).Replace("yy", yyyy).Replace("y", yyyy)
        strFormat = strFormat.Replace("mmmm", mm).Replace("mmm", mm).Replace("mm", mm).Replace("m", mm)
        strFormat = strFormat.Replace("dddd", dd).Replace("ddd", dd).Replace("dd", dd).Replace("d", dd)

        Return strFormat

    End Function
    ''' <summary>
    ''' Gathers the base64 PHOTO value, which may run over the following lines, decodes it to an
    ''' image, saves that image to a temporary file and attaches the file with AddPicture. Reading
    ''' stops at the first line that contains a colon. That line starts the next property, has
    ''' already been taken from the stream, and is kept in m_lookAheadLine.
    ''' </summary>
    Private Sub ImportPhoto(ByRef myFile As System.IO.StreamReader, ByRef strLine As String, ByRef oContact As Object)
        On Error GoTo HandleError

        Dim strPicData As String
        Dim strFileName As String
        Dim strNext As String
        Dim imgBuffer() As Byte
        Dim img As Bitmap
        Dim s As MemoryStream
        Dim strTemp As String
        Dim bDone As Boolean
        Dim nColon As Int32
        Dim n As Int32
        Dim nLength As Int32

        ' A line that ends in ":" carries no data of its own, so all of the data comes from the
        ' lines after it.
        If strLine.EndsWith(":") Then
            bDone = True
            strPicData = ""
            Do While (bDone = True)
                strNext = myFile.ReadLine
                ' At the end of the stream ReadLine returns Nothing and Contains throws, which
                ' goes to HandleError, and no picture is added.
                If strNext.Contains(":") Then
                    m_lookAheadLine = strNext
                    bDone = False
                    Exit Do
                End If
                strPicData = strPicData & strNext
            Loop
        Else
            bDone = True
            strPicData = ""

            ' Base64 text contains no ":", so the last colon is the one just before the data. For
            ' "PHOTO;ENCODING=b:/9j/4A" the data is "/9j/4A".
            nColon = strLine.LastIndexOf(":")
            n = nColon + 1
            nLength = Len(strLine) - n
            strPicData = strLine.Substring(n, nLength)

            Do While (bDone = True)
                strNext = myFile.ReadLine
                If strNext.Contains(":") Then
                    m_lookAheadLine = strNext
                    bDone = False
                    Exit Do
                End If
                strPicData = strPicData & strNext
            Loop
        End If

        'Process the photo now that we have all the base64 data.

        If strPicData <> "" Then
            ' Get the data for the picture.
            strPicData = strPicData.Replace(" ", "")
            ' A character outside base64 makes FromBase64String throw, and HandleError then
            ' reports it.
            imgBuffer = Convert.FromBase64String(strPicData)
            ' The stream is closed only after the image is saved, because a Bitmap made by
            ' FromStream needs its stream for as long as the image lives. FromStream reads from
            ' the stream's position, so it goes back to the start after the write.
            s = New MemoryStream
            s.Write(imgBuffer, 0, imgBuffer.Length)
            s.Position = 0
            img = Bitmap.FromStream(s)
            ' Create temp file path.
            strTemp = My.Computer.FileSystem.GetTempFileName
            ' GetTempFileName creates an empty .tmp file, and the .jpg name is a second file, so
            ' both are deleted afterwards.
            strFileName = strTemp.Replace(".tmp", ".jpg")
            ' Write the picture to the temp file.
            img.Save(strFileName)
            img.Dispose()
            s.Dispose()
            ' Add the picture to Contact.
            oContact.AddPicture(strFileName)
            ' Delete the temp files that were created.
            My.Computer.FileSystem.DeleteFile(strTemp)
            My.Computer.FileSystem.DeleteFile(strFileName)
        End If
        Exit Sub
HandleError:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ImportPhoto")
    End Sub
    ''' <summary>
    ''' A line that mentions PREF anywhere, ignoring case, always sets Email1Address, and one that
    ''' mentions TLX sets TelexNumber. Otherwise the address takes the first empty slot of Email1
    ''' and Email2. Once both are filled, every further address replaces Email3: four plain EMAIL
    ''' lines end with the fourth one in Email3.
    ''' </summary>
    Private Sub ImportEmail(ByRef strLine As String, ByRef oContact As Object)
        On Error GoTo HandleError

        Dim strEmail As String

        strEmail = GetValue(strLine)
        If InStr(1, strLine, "PREF", vbTextCompare) > 0 Then
            oContact.Email1Address = strEmail
        Else
            If InStr(1, strLine, "TLX", vbTextCompare) > 0 Then
                oContact.TelexNumber = strEmail
            Else
                If Len(oContact.Email1Address) > 0 Then
                    If Len(oContact.Email2Address) > 0 Then
                        oContact.Email3Address = strEmail
                    Else
                        oContact.Email2Address = strEmail
                    End If
                Else
                    oContact.Email1Address = strEmail
                End If
            End If
        End If
        Exit Sub
HandleError:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ImportEmail")
    End Sub
    ''' <summary>
    ''' Removes the backslash from escaped commas, so "Smith\, John" becomes "Smith, John"; other
    ''' escapes are left as they are.
    ''' </summary>
    Private Sub ImportFN(ByRef strLine As String, ByRef oContact As Object)
        Dim strSet As String

        strSet = GetValue(strLine)
        oContact.FullName = Replace(strSet, "\" & ",", ",")
    End Sub
    Private Sub ImportSpouse(ByRef strLine As String, ByRef oContact As Object)
        Dim strSet As String

        strSet = GetValue(strLine)
        oContact.Spouse = strSet
    End Sub
    Private Sub ImportLabel(ByRef strLine As String, ByRef oContact As Object)
        Dim nColon As Int16
        Dim nI As Int16
        Dim varType() As String
        Dim varData() As String
        Dim strType As String
        Dim strData As String
        Dim strNewType As String
        Dim bENCODING As Boolean

        nColon = InStr(1, strLine, ":", vbTextCompare)
        strLine = UnEscapeCharacters(DecodeQuotedEncoding(strLine))
        strData = ""

        If nColon > 0 Then strData = Mid(strLine, nColon + 1)
    End Sub
    ''' <summary>
    ''' Splits the text after the first colon on ";" and writes each part present, unescaped, to
    ''' LastName, FirstName, MiddleName, Suffix and title. i records how far the steps got, so the
    ''' error message can say where it stopped. It stays 0 if the error comes before the colon test.
    ''' </summary>
    Private Sub ImportN(ByRef strLine As String, ByRef oContact As Object)
        On Error GoTo HandleError

        Dim nColon As Int16
        Dim strData As String
        Dim varData() As String
        Dim i As Integer

        nColon = InStr(1, strLine, ":", vbTextCompare)
        If nColon > 0 Then
            i = 2

                strData = Mid(strLine, nColon + 1)
            i = 4

                varData = Split(strData, ";")
            i = 6

                ' A value with fewer parts leaves the fields for the missing indexes unset.
                If UBound(varData) >= N_FAMILY_NAME Then oContact.LastName = UnEscapeCharacters(varData(N_FAMILY_NAME))
            i = 8

                If UBound(varData) >= N_GIVEN_NAME Then oContact.FirstName = UnEscapeCharacters(varData(N_GIVEN_NAME))
            i = 10

                If UBound(varData) >= N_ADDITIONAL_NAME Then oContact.MiddleName = UnEscapeCharacters(varData(N_ADDITIONAL_NAME))
            i = 12

                If UBound(varData) >= N_HONORIFIC_SUFFIX Then oContact.Suffix = UnEscapeCharacters(varData(N_HONORIFIC_SUFFIX))
            i = 14

                If UBound(varData) >= N_HONORIFIC_PREFIX Then oContact.title = UnEscapeCharacters(varData(N_HONORIFIC_PREFIX))
        End If
        Exit Sub
HandleError:
        Call YSUtil_MsgBox("Error occurred at line " & i & ".  Reason: " & Err.Description, vbOK, "VCardConverter.ImportN")
        Call YSUtil_MsgBox("Processing: " & strLine, vbOK, "VCardConverter.ImportN")
    End Sub
    Private Sub ImportNickName(ByRef strLine As String, ByRef oContact As Object)
        Dim strSet As String

        strSet = GetValue(strLine)
        oContact.nickName = strSet
    End Sub
    ''' <summary>
    ''' Chooses the decoding by whether the value holds a hex-coded carriage return. If it does,
    ''' GetEncodedText decodes every "=XX" as UTF-8 bytes; otherwise the value goes through
    ''' DecodeQuotedEncoding and UnEscapeCharacters.
    ''' </summary>
    Private Sub ImportNote(ByRef strLine As String, ByRef oContact As Object)
        Dim strTemp As String

        Call WriteToLog("ImportNote", "Raw Note: " & strLine)

        ' String.Contains below is case-sensitive despite Option Compare Text, so both "=0d" and
        ' "=0D" are tested.
        strTemp = GetValue(strLine)
        '=======================================================================================================================
        ' A simple modification that will remove any unwanted space from the last line of a contact's transferred note.
        '=======================================================================================================================
        If strTemp.Contains("=0d") Or strTemp.Contains("=0D") Then
            '=========================================================================================================================
            ' Added code for =0D=0A replacement rather than =0d=0a
            '=========================================================================================================================
            'Is this true for every Outlook(locale) ?
            strTemp = GetEncodedText(strTemp)
        Else
            strTemp = UnEscapeCharacters(DecodeQuotedEncoding(strTemp))
        End If
        '=======================================================================================================================

        Call WriteToLog("ImportNote", "Cooked Note: " & strLine)
        ' Body is replaced, not appended to, so a second NOTE line overwrites the first.
        oContact.Body = strTemp
    End Sub
    ''' <summary>
    ''' Turns every carriage return into a CRLF pair, then decodes the "=XX" escapes. Input that
    ''' already holds "=0D=0A" or "=0d=0a" is kept as it is; otherwise each "=0D" becomes "=0D=0A".
    ''' Example: "a=0Db" becomes "a=0D=0Ab", then the bytes 61 0D 0A 62, then "a", CR, LF, "b".
    ''' </summary>
    Private Function GetEncodedText(ByVal input As String) As String
        Dim s As String = ""
        If input.Contains("=0D=0A") Or input.Contains("=0d=0a") Then
            s = input
        ElseIf input.Contains("=0d") Then
            s = input.Replace("=0d", "=0d=0a")
        ElseIf input.Contains("=0D") Then
            s = input.Replace("=0D", "=0D=0A")
        End If

        Dim ptr As Int32 = 0
        Dim ary As New System.Collections.Generic.List(Of Byte)
        ' Each "=" starts a two-digit hex byte and consumes three characters. Any other character
        ' is added as its UTF-8 bytes. A trailing "=" with fewer than two characters after it makes
        ' Substring throw, and neither this function nor ImportNote catches it.
        While (ptr < s.Length)
            Dim c As Char = s(ptr)
            If (c = "=") Then 'begin hex encoding
                Dim hex As String = s.Substring(ptr + 1, 2)
                ' NumberStyles.HexNumber accepts both "0d" and "0D", and a pair that is not hex
                ' throws FormatException.
                ary.Add(Byte.Parse(hex, System.Globalization.NumberStyles.HexNumber))
                ptr += 3
            Else
                ' Plain characters are re-encoded as UTF-8, so they come back unchanged from the
                ' final GetString even when they are mixed with escaped bytes.
                ary.AddRange(System.Text.Encoding.UTF8.GetBytes(c.ToString()))
                ptr += 1
            End If
        End While
        ' The bytes are read as UTF-8: "=C3=A9" becomes one "é".
        s = System.Text.Encoding.UTF8.GetString(ary.ToArray())
        Return s
    End Function
End Class
End Namespace
