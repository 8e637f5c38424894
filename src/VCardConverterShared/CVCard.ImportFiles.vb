' Imports contacts into an Outlook folder from vCard text files and from rows of a DataTable built
' from CSV. ImportVCardFromFile checks trial status, picks a text encoding and scans the file for
' BEGIN:VCARD lines. At each one it hands the same reader to ReadFile, which reads one card's
' properties into a new contact item and then saves it or merges it into a matching existing
' contact. ImportCSVToOutlookContacts applies the same save-or-merge rule to each row. The
' counters m_newContacts and m_updatedExistingContacts are shared, and m_lookAheadLine acts as a
' one-line pushback buffer for both readers. Option Compare Text makes the Like and = string tests
' here case-insensitive.
Option Compare Text

Imports System.IO
Imports VCardConverter.CSVConverterShared
Imports C1.Win.C1SuperTooltip
Imports Microsoft.Office.Interop
Imports VCardConverter.BusinessCards
Imports ElnetoShared.CYSUtil
Imports System.Data
Imports ElnetoRegistration

Namespace VCardConverterShared
Partial Public Class CVCard

    ''' <summary>
    ''' Returns True once the whole file has been scanned and the counts shown. If the trial is
    ''' exhausted or an exception is caught, it exits early and returns the default False.
    ''' </summary>
    Private Function ImportVCardFromFile(ByRef vCardFile As String, ByRef progressLabel As C1SuperLabel,
                                      ByRef progressLabel2 As C1SuperLabel,
                                      ByRef olImportFolder As Outlook.MAPIFolder) As Boolean
        Try

            Dim activation As CActivation = New CActivation("VCardConverter", 29)
            Dim bInMode As Boolean = activation.IsInTrialMode()
            Dim nTrialCount As Integer
            Dim bSuccess As Boolean
            Dim encoding As System.Text.Encoding

            If bInMode = True Then
                ' In trial mode a remaining count of 0 ends the import before the file is opened.
                nTrialCount = activation.IsTrialCountDone("VCard Converter", "VCardConverter", 29)
                If nTrialCount = 0 Then
                    activation = Nothing
                    Exit Function
                End If
            End If
            ' Reset here so the final labels report only this file. ImportCSVToOutlookContacts
            ' does not reset them, so it adds to whatever they already hold.
            m_newContacts = 0
            m_updatedExistingContacts = 0

            Dim sCardFile As StreamReader
            Dim sCardLine As String
            Dim iCountVCards As Integer = 0
            Dim vCardAdded As Boolean

            progressLabel.Text = ""
            progressLabel2.Text = ""
            progressLabel.Refresh()
            System.Windows.Forms.Application.DoEvents()

            ' Defaults to UTF-8 when no setting is stored. Under Option Compare Text the names
            ' match regardless of case, and both "BestGuess" and any unrecognised value fall back
            ' to detecting the encoding from the file itself.
            Dim selected As String = GetSetting(YSUtil_GetAppTitle(), "ElnetoSoftware", "Encoding", "UTF-8")
            If selected = "BigEndianUnicode" Then
                encoding = System.Text.Encoding.BigEndianUnicode
            ElseIf selected = "Unicode" Then
                encoding = System.Text.Encoding.Unicode
            ElseIf selected = "ASCII" Then
                encoding = System.Text.Encoding.ASCII
            ElseIf selected = "UTF-8" Then
                encoding = System.Text.Encoding.UTF8
            ElseIf selected = "UTF-7" Then
                encoding = System.Text.Encoding.UTF7
            ElseIf selected = "UTF-32" Then
                encoding = System.Text.Encoding.UTF32
            ElseIf selected = "Default" Then
                encoding = System.Text.Encoding.Default
            ElseIf selected = "BestGuess" Then
                encoding = YSUtil_GetFileEncoding(vCardFile)
            Else
                encoding = YSUtil_GetFileEncoding(vCardFile)
            End If

            sCardFile = New StreamReader(vCardFile, encoding)

            While sCardFile.EndOfStream = False
                ' A pending pushback line is used before the next line is read, so no line is lost
                ' between cards.
                If m_lookAheadLine <> "" Then
                    sCardLine = m_lookAheadLine
                    m_lookAheadLine = ""
                Else
                    sCardLine = sCardFile.ReadLine
                End If
                ' Like with no wildcards is a whole-line, case-insensitive match. The line is not
                ' trimmed here, so a BEGIN:VCARD with surrounding spaces is not seen, and text
                ' outside any card is skipped.
                If sCardLine Like "BEGIN:VCARD" Then
                    iCountVCards += 1
                    progressLabel.Text = iCountVCards
                    progressLabel.Refresh()
                    System.Windows.Forms.Application.DoEvents()
                    ' ReadFile reads from the same reader up to that card's END:VCARD, so this
                    ' loop resumes just after the card.
                    vCardAdded = ReadFile(sCardFile, olImportFolder)
                End If
            End While
            sCardFile.Close()
            sCardFile.Dispose()
            sCardFile = Nothing


            ' The trial count goes up once per newly saved contact, and merges are not counted.
            ' For example, 3 new cards and 2 merged ones give 3 increments.
            If bInMode = True Then
                ' A CTrialException ends the increments with no message. Any other exception is
                ' shown, but the function still goes on to report the counts.
                Try
                    For i As Integer = 1 To m_newContacts
                        activation.IncrementTrialCount("VCard Converter", "VCardConverter", 29)
                    Next
                Catch tE As CTrialException
                Catch E As Exception
                    YSUtil_MsgBox("Error Occurred.  Reason: " & E.Message, MsgBoxResult.Ok, "VCardConverter.ImportVCardFromFile")
                End Try
            End If


            progressLabel.Text = m_newContacts
            progressLabel2.Text = m_updatedExistingContacts
            ImportVCardFromFile = True
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "VCardConverter.ImportVCardFromFile")
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file and turns quoted-printable line-break escapes into real CRLFs, for
    ''' example "A=0D=0AB" becomes A, CRLF, B. Only the first pattern found, in the order tested, is
    ''' replaced, so a file holding both "=0D=0A" and a lone "=0d" keeps the lowercase one. If
    ''' nothing is found, it returns the original path unchanged.
    ''' </summary>
    Private Function FixEncodingMarks(ByVal vcardFileName As String, ByVal myEncoding As System.Text.Encoding) As String
        On Error GoTo ErrHandler

        Dim line As String
        ' Progress marker reported by the error handler to show which stage failed.
        Dim iThisLine As Integer = 2

        Dim sCardFile As StreamReader
        sCardFile = New StreamReader(vcardFileName, myEncoding)
        line = sCardFile.ReadToEnd()
        sCardFile.Close()
        sCardFile.Dispose()
        sCardFile = Nothing

        iThisLine = 4

        Dim correctionsMade As Boolean = False
        If line.Contains("=0D=0A") Then
            line = line.Replace("=0D=0A", vbCrLf)
            correctionsMade = True
        ElseIf line.Contains("=0d=0a") Then
            line = line.Replace("=0d=0a", vbCrLf)
            correctionsMade = True
        ElseIf line.Contains("=0D") Then
            line = line.Replace("=0D", vbCrLf)
            correctionsMade = True
        ElseIf line.Contains("=0d") Then
            line = line.Replace("=0d", vbCrLf)
            correctionsMade = True
        End If

        iThisLine = 6
        'If we have made corrections, save the file out for the rest of processing.
        If correctionsMade Then
            Dim sTempFile As String
            Dim sWriter As StreamWriter

            ' The corrected text goes to a new temporary file. StreamWriter with no encoding
            ' argument writes UTF-8, whatever myEncoding was.
            sTempFile = System.IO.Path.GetTempFileName()
            sWriter = New StreamWriter(sTempFile)
            sWriter.Write(line)
            sWriter.Flush()
            sWriter.Close()
            sWriter.Dispose()
            sWriter = Nothing

            FixEncodingMarks = sTempFile
            WriteToLog("FixEncodingMarks", "Corrected encoding marks into " & sTempFile)
        Else
            FixEncodingMarks = vcardFileName
            Exit Function
        End If

        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred at " & iThisLine & ".  Reason: " & Err.Description, , "VCardConverterFixEncodingMarks")
        ' On any error the caller gets the original file name back, so processing goes on with the
        ' unmodified file.
        FixEncodingMarks = vcardFileName
    End Function

    ''' <summary>
    ''' Reads one card's property lines from the shared reader into a new contact item until
    ''' END:VCARD. Each line is sent to an Import routine chosen by its leading text, and unknown
    ''' properties are logged.
    ''' </summary>
    Private Function ReadFile(ByRef myFile As StreamReader, ByRef olImportFolder As Outlook.MAPIFolder) As Boolean
        On Error GoTo ErrHandler
        ReadFile = False

        Dim line As String
        Dim existingContact As Outlook.ContactItem = Nothing
        ' The item is added to the folder before any property is read. It is saved only at
        ' END:VCARD, and only when it is not merged into an existing contact.
        Dim oContact As Outlook.ContactItem = olImportFolder.Items.Add(Outlook.OlItemType.olContactItem)

        ' Keeps going while a pushback line is pending, even when the stream is already at its
        ' end. If the stream ends with no END:VCARD, the item is never saved.
        While myFile.EndOfStream = False Or m_lookAheadLine <> ""
            'peek at next line to see if it is a wrapped line.

            If m_lookAheadLine <> "" Then
                'There was a wrapped line.
                line = m_lookAheadLine
                m_lookAheadLine = ""
            Else
                line = myFile.ReadLine()
            End If

            'Not sure of length restriction, but certainly we run into wrapped lines.  This attempts to read those.

            line = line.Trim
            ' Stray CR or LF characters are removed after trimming, so the prefix tests below see
            ' a clean property line.
            line = line.Replace(vbCr, "")
            line = line.Replace(vbLf, "")
            ' The Like tests below ignore case under Option Compare Text.

            If line Like "BEGIN:VCARD" Then
                'We are nested.  This must be the signature for a nested business card.
                ReadFile(myFile, olImportFolder)
                'Signature is next

            ElseIf line Like "END:VCARD" Then
                Dim sCntct As Redemption.SafeContactItem
                ' Wraps the unsaved item in a Redemption safe contact so the save, lookup and
                ' merge calls go through that wrapper.
                sCntct = CreateObject("SSOutlook.SSSafeContactItem")
                sCntct.Item = oContact

                'Test if this should be imported by looking for an existing record. 
                If GetSetting(YSUtil_GetAppTitle(), "VCardConverter", "OverwriteWantedImport", True) Then
                    If IsContactPresent(sCntct, olImportFolder, existingContact) Then
                        Dim sCntct1 As Redemption.SafeContactItem = CreateObject("SSOutlook.SSSafeContactItem")
                        sCntct1.Item = existingContact

                        ' The existing contact is merged with the new item's data. The new item
                        ' itself is never saved, and the update counter rises only when
                        ' MergeContacts reports a change.
                        If MergeContacts(sCntct1, sCntct, True) Then
                            m_updatedExistingContacts += 1
                        End If
                        sCntct1 = Nothing
                        existingContact = Nothing
                    Else
                        sCntct.Save()
                        m_newContacts += 1
                    End If
                Else
                    sCntct.Save()
                    m_newContacts += 1
                End If
                sCntct = Nothing

                oContact = Nothing
                ' Returns after a single card, leaving the reader just past END:VCARD for the
                ' caller's loop.
                Exit Function

            ElseIf BeginsWith("VERSION:", line) Then
                'We will assume that all conversions are VCARD conversions.


            ElseIf BeginsWith("NICKNAME", line) Then
                ImportNickName(line, oContact)

            ElseIf BeginsWith("NOTE", line) Then
                Dim noteStr As String = ""

                'NOTE may be wrapped as the collection of textual information gets long.  
                'Looks like it is wrapped with '=' before the line break.  May also contain 'Thumbprint etc.
                While line.EndsWith("=")
                    ' Joins soft line breaks: each line ending in "=" is appended without that
                    ' "=". For example "NOTE:abc=" followed by "def" gives "NOTE:abcdef".
                    ' Continuation lines are not trimmed.
                    noteStr = noteStr & line
                    'CHop off the last character
                    noteStr = noteStr.Substring(0, noteStr.Length - 1)
                    ' At the end of the file there is no further line to add.
                    line = If(myFile.ReadLine(), "")
                End While

                'concat last line to noteStr
                If noteStr <> "" Then
                    line = noteStr & line
                End If

                ImportNote(line, oContact)

            ElseIf BeginsWith("N:", line) Or BeginsWith("N;", line) Then
                ImportN(line, oContact)

            ElseIf BeginsWith("FN", line) Then
                ImportFN(line, oContact)

            ElseIf BeginsWith("ORG", line) Then
                ImportOrg(line, oContact)

            ElseIf BeginsWith("TITLE", line) Then
                ImportTitle(line, oContact)

            ElseIf BeginsWith("TEL", line) Then
                ImportTEL(line, oContact)

            ElseIf BeginsWith("ROLE", line) Then
                ImportRole(line, oContact)

            ElseIf BeginsWith("EMAIL", line) Then
                ImportEmail(line, oContact)

            ElseIf BeginsWith("BDAY", line) Then
                ImportBDay(line, oContact)

            ElseIf BeginsWith("ANNIVERSARY", line) Or
                BeginsWith("X-WAB-WEDDING_ANNIVERSARY", line) Then
                ImportAnniversary(line, oContact)

            ElseIf BeginsWith("X-SPOUSE", line) Or
                BeginsWith("X-WAB-SPOUSE_NAME", line) Then
                ImportSpouse(line, oContact)

            ElseIf BeginsWith("URL", line) Then
                ImportURL(line, oContact)

            ElseIf BeginsWith("ADR", line) Then
                ImportAdr(line, oContact)

            ElseIf BeginsWith("CATEGORIES", line) Then
                ImportCategories(line, oContact)

            ElseIf BeginsWith("PHOTO", line) Then
                ' ImportPhoto receives the reader as well, so it can read further lines of the
                ' encoded photo data itself.
                ImportPhoto(myFile, line, oContact)

            ElseIf BeginsWith("X-SKYPE-PSTNNUMBER", line) Then
                ImportSkypeNumber(line, oContact)

            ElseIf BeginsWith("X-SKYPE-DISPLAYNAME", line) Then
                ImportSkypeDisplayName(line, oContact)

            Else
                ' Any other property, including blank lines, is logged and ignored.
                WriteToLog("ReadFile", "Unknown element: " & line)
            End If

        End While
        Exit Function
ErrHandler:
        ' After showing both messages the function ends, and the contact item is left unsaved.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "VCardConverter.ReadFile")
        YSUtil_MsgBox("Error occurred processing " & oContact.FirstName & " " & oContact.LastName & "; " & oContact.CompanyName, vbOKOnly, "")
    End Function

    ''' <summary>
    ''' Creates an Outlook contact for each DataTable row and then saves it as new or merges it into
    ''' a matching contact, using the same rule as ReadFile. It returns True when every row has been
    ''' processed. On the first error it logs the last progress marker and returns False, keeping
    ''' the counts made up to that row.
    ''' </summary>
    Private Function ImportCSVToOutlookContacts(ByVal dtContacts As DataTable, ByRef olImportFolder As Outlook.MAPIFolder) As Boolean
        On Error GoTo ErrHandler

        Dim existingContact As Outlook.ContactItem = Nothing
        Dim updateExistingContact As Boolean
        Dim updatedExistingContactItem As Boolean
        Dim iThisLine As Integer = 2
        WriteToLog("ImportProcessCSVFile", "Total Outlook Contacts Found:" & dtContacts.Rows.Count & ". Importing CSV contacts to Outlook...")

        For contactno As Integer = 0 To dtContacts.Rows.Count - 1
            iThisLine = 4
            Dim oContact As Outlook.ContactItem = olImportFolder.Items.Add(Outlook.OlItemType.olContactItem)
            iThisLine = 6
            Dim sCntct As Redemption.SafeContactItem
            ' When GenerateOutlookContact returns False, the row is skipped: the item already
            ' added to the folder is neither saved nor counted.
            If CSVConvert.GenerateOutlookContact(dtContacts.Rows(contactno), oContact) Then
                WriteToLog("ImportCSVToOutlookContacts", "Contact number:" & contactno + 1 & " Generated success")
                sCntct = CreateObject("SSOutlook.SSSafeContactItem")
                sCntct.Item = oContact

                ' Read again for every row. When no value is stored it defaults to True, so rows
                ' are checked against existing contacts.
                updateExistingContact = GetSetting(YSUtil_GetAppTitle(), "VCardConverter", "CSVOverwriteWantedImport", True)

                iThisLine = 8
                ' Test if this should be imported by looking for an existing record. 
                If updateExistingContact Then
                    ' When a match is found, existingContact is set to that contact for the merge
                    ' below.
                    updatedExistingContactItem = IsContactPresent(sCntct, olImportFolder, existingContact)

                    '   Test To perform Update to existing contact item
                    iThisLine = 10
                    If updatedExistingContactItem Then
                        Dim sCntct1 As Redemption.SafeContactItem = CreateObject("SSOutlook.SSSafeContactItem")
                        sCntct1.Item = existingContact

                        If MergeContacts(sCntct1, sCntct, True) Then
                            iThisLine = 12
                            m_updatedExistingContacts += 1
                        End If
                        sCntct1 = Nothing
                        existingContact = Nothing

                        iThisLine = 14
                        ' Name columns are checked first so a CSV without them still logs a
                        ' placeholder instead of raising an error.
                        WriteToLog("ImportCSVToOutlookContacts", "Overwrite Contact Imported Success: First Name" & If(dtContacts.Columns.Contains("First Name"), dtContacts.Rows(contactno)("First Name"), "First Name columns not found") &
                                  ", Middle Name: " & If(dtContacts.Columns.Contains("Middle Name"), dtContacts.Rows(contactno)("Middle Name"), "Middle Name columns not found") &
                                  ", Last Name = " & If(dtContacts.Columns.Contains("Last Name"), dtContacts.Rows(contactno)("Last Name"), "Last Name columns not found"))
                    Else
                        iThisLine = 16
                        ' Test To perform Create new contact item
                        sCntct.Save()
                        m_newContacts += 1
                        iThisLine = 18
                        WriteToLog("ImportCSVToOutlookContacts", "New Contact Imported Success: First Name" & If(dtContacts.Columns.Contains("First Name"), dtContacts.Rows(contactno)("First Name"), "First Name columns not found") &
                          ", Middle Name: " & If(dtContacts.Columns.Contains("Middle Name"), dtContacts.Rows(contactno)("Middle Name"), "Middle Name columns not found") &
                          ", Last Name = " & If(dtContacts.Columns.Contains("Last Name"), dtContacts.Rows(contactno)("Last Name"), "Last Name columns not found"))
                    End If
                Else
                    iThisLine = 20
                    ' Test To perform Create new contact item
                    sCntct.Save()
                    m_newContacts += 1
                    iThisLine = 22
                    WriteToLog("ImportCSVToOutlookContacts", "New Contact Imported Success: First Name: " & If(dtContacts.Columns.Contains("First Name"), dtContacts.Rows(contactno)("First Name"), "First Name columns not found") &
                           ", Middle Name: " & If(dtContacts.Columns.Contains("Middle Name"), dtContacts.Rows(contactno)("Middle Name"), "Middle Name columns not found") &
                           ", Last Name: " & If(dtContacts.Columns.Contains("Last Name"), dtContacts.Rows(contactno)("Last Name"), "Last Name columns not found"))

                End If
            End If
            ' Releases the references for this row before the next iteration adds a new item.
            sCntct = Nothing
            oContact = Nothing
        Next

        ' Returns here so the error handler below runs only after a runtime error.
        Return True
ErrHandler:
        ' The error is logged before the message box is shown, so the log keeps it even if the
        ' dialog is dismissed.
        WriteToLog("ImportCSVToOutlookContacts", "Error occurred. lastLineNumber = " & iThisLine & " Reason: " & Err.Description)
        YSUtil_MsgBox("Error occurred. lastLineNumber = " & iThisLine & " Reason: " & Err.Description, vbOKOnly, "VCardConverter.ImportCSVToOutlookContacts")
        Return False

    End Function

End Class
End Namespace
