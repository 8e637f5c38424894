' Exports Outlook contacts into a chosen folder, either as a single vCard file or as a CSV file.
' ExportVCardContacts and ExportCSVContacts each walk the Outlook item collection, wrap every item
' in a late-bound SSOutlook.SSSafeContactItem, skip items whose type is not ContactItem, write the
' exported text through a StreamWriter and return the number of contacts written.
' ExportContactToCSV fills one DataRow group by group through CSVConvert, while ExportADR and
' ExportN build vCard text lines. In trial mode a zero result from IsTrialCountDone stops either
' export before any file is opened, and otherwise the trial count is incremented once per item.
Option Compare Text
Option Strict Off
Option Explicit On

Imports VCardConverter.UtilityLibraryCommon
Imports VCardConverter.UtilityLibraryShared
Imports ElnetoShared
Imports C1.Win.C1SuperTooltip
Imports Microsoft.Office.Interop

Namespace VCardConverterShared
Partial Public Class CVCard

    ''' <summary>
    ''' Each CSVConvert call receives the row returned by the call before it. If one call throws,
    ''' the later groups are skipped and the partly filled row is still returned after the two
    ''' message boxes.
    ''' </summary>
    Private Function ExportContactToCSV(ByRef contact As Object, ByVal drContacts As DataRow) As DataRow
        Try
            Dim cCSV As New CSVConverterShared.CSVConvert

            drContacts = cCSV.ExportNToCSV(contact, drContacts)
            drContacts = cCSV.ExportOrgToCSV(contact, drContacts)
            drContacts = cCSV.ExportTitleToCSV(contact, drContacts)
            drContacts = cCSV.ExportRoleToCSV(contact, drContacts)
            drContacts = cCSV.ExportTELToCSV(contact, drContacts)
            drContacts = cCSV.ExportNoteToCSV(contact, drContacts)
            drContacts = cCSV.ExportEmailToCSV(contact, drContacts)
            drContacts = cCSV.ExportADRToCSV(contact, drContacts)
            drContacts = cCSV.ExportCategoriesToCSV(contact, drContacts)
            drContacts = cCSV.ExportURLToCSV(contact, drContacts)
            drContacts = cCSV.ExportDepartmentToCSV(contact, drContacts)
            drContacts = cCSV.ExportBDayToCSV(contact, drContacts)
            drContacts = cCSV.ExportDetailsToCSV(contact, drContacts)
        Catch ex As Exception
            ' The first box is built from localized strings 51 and 52 around the contact's name.
            ' The second box gives the base exception for diagnosis.
            MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 51) & contact.FullNameAndCompany & ".  " & CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 52), MsgBoxStyle.OkOnly, "VCard Converter")
            CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & ex.GetBaseException.ToString & " while processing for " & contact.FullNameAndCompany, , "VCardConverter.ExportContactToCSV")
        End Try
        Return (drContacts)
    End Function

    ''' <summary>
    ''' Returns how many ContactItem entries were written to Contacts.vcf, converted to Short. Items
    ''' of other types are skipped and not counted.
    ''' </summary>
    Private Function ExportVCardContacts(ByRef oContacts As Outlook.Items, ByRef winFolder As String) As Short

        Dim objOLContact As Object
        Dim i As Integer
        Dim oOutFile As System.IO.StreamWriter = Nothing
        Dim objVCardX As ElnetoRegistration.CActivation
        Dim iTrialCounter As Integer
        Dim iContactExportCount As Integer = 0
        Const VCARD_CONVERTER_TYPE As Integer = 29

        Try

            objVCardX = New ElnetoRegistration.CActivation("VCardConverter", VCARD_CONVERTER_TYPE)
            iTrialCounter = 0

            If objVCardX.IsInTrialMode Then
                WriteToLog("ExportVCards", "IsInTrial: True")
                iTrialCounter = objVCardX.IsTrialCountDone("VCard Converter", "VCardConverter", VCARD_CONVERTER_TYPE)
                ' Exit Function still runs Finally, so this early exit returns 0 and creates no
                ' file.
                If iTrialCounter = 0 Then
                    Exit Function
                End If
            End If

            ' Always Contacts.vcf, replaced on every run. The overwrite setting used for CSV is
            ' not consulted here. On .NET Framework Encoding.Default is the system ANSI code page,
            ' not UTF-8.
            oOutFile = New System.IO.StreamWriter(winFolder & "\Contacts.vcf", append:=False, encoding:=System.Text.Encoding.Default)

            ' The Outlook Items collection is 1-based, so the loop runs from 1 to Count inclusive.
            For i = 1 To oContacts.Count

                objOLContact = CreateObject("SSOutlook.SSSafeContactItem")
                objOLContact.Item = oContacts.Item(i)

                ' This compares Outlook type names as text. Because of Option Compare Text, the
                ' comparison ignores case.
                If CYSUtil.OutlookTypeName(objOLContact.Item) = "ContactItem" Then
                    oOutFile.Write(ExportContact(objOLContact))
                    iContactExportCount = iContactExportCount + 1
                End If

                objOLContact = Nothing

                'Start Trial Mode
                If iTrialCounter <> 0 Then
                    objVCardX.IncrementTrialCount("VCard Converter", "VCardConverter", VCARD_CONVERTER_TYPE)
                End If

                'Next End Trial mode

            Next i

        Catch objTrialEx As ElnetoRegistration.CTrialException
            'Do nothing
        Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "VCardConverter.ExportVCardContacts")
        Finally
            ' Finally runs on normal completion, on the early trial exit, after a CTrialException
            ' that is silently swallowed, and after the generic error box. In each of these cases
            ' a file that was opened is flushed and closed, and the count written so far is
            ' returned.
            If oOutFile IsNot Nothing Then
                oOutFile.Flush()
                oOutFile.Close()
            End If
            ' CType to Short throws OverflowException once more than 32,767 contacts have been
            ' written.
            ExportVCardContacts = CType(iContactExportCount, Short)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same trial and loop flow as ExportVCardContacts. It also chooses a non-clashing
    ''' file name and writes a header line first. lastLineNumber records progress, and only its last
    ''' value appears in the error box.
    ''' </summary>
    Private Function ExportCSVContacts(ByRef oContacts As Outlook.Items, ByRef winFolder As String) As Short

        Dim i As Integer
        Dim objVCardX As ElnetoRegistration.CActivation
        Dim iTrialCounter As Integer
        Dim iContactExportCount As Integer = 0
        Const VCARD_CONVERTER_TYPE As Integer = 29

        Dim objOLContact As Object
        Dim columns As String = String.Empty
        Dim cntcts As DataTable
        ' Checkpoint values rise in steps of two, from 2 up to 18. The value shown in an error
        ' tells which stage the export had reached.
        Dim lastLineNumber As Integer = 2

        Dim cntct As DataRow
        Dim oOutFile As System.IO.StreamWriter = Nothing

        Try

            objVCardX = New ElnetoRegistration.CActivation("VCardConverter", VCARD_CONVERTER_TYPE)
            iTrialCounter = 0
            If objVCardX.IsInTrialMode Then
                WriteToLog("ExportCSVContacts", "IsInTrial: True")
                iTrialCounter = objVCardX.IsTrialCountDone("VCard Converter", "VCardConverter", VCARD_CONVERTER_TYPE)
                If iTrialCounter = 0 Then
                    Exit Function
                End If
            End If

            lastLineNumber = 4

            ' Reads the overwrite choice from the VB registry settings and defaults to False when
            ' the value is absent.
            Dim bOverwrite As Boolean = CType(GetSetting(CYSUtil.YSUtil_GetAppTitle, "VCardConverter", "ExportOverwriteWanted", CStr(False)), Boolean)
            Dim fileName As String = "Contacts"

            If bOverwrite = False Then
                Dim szFilename As String = String.Empty
                Dim suffix As Integer = 0
                szFilename = fileName
                ' Appends -1, -2 and so on until no file has that name. For example, if
                ' Contacts.csv and Contacts-1.csv both exist, the export goes to Contacts-2.csv.
                Do While CYSUtil.YSUtil_FileExists(winFolder & "\" & szFilename & ".csv")
                    suffix = suffix + 1
                    szFilename = fileName & "-" & suffix
                Loop
                fileName = szFilename
            End If

            lastLineNumber = 6

            ' When overwrite is wanted, fileName stays Contacts, and append:=False replaces any
            ' existing Contacts.csv.
            oOutFile = New System.IO.StreamWriter(winFolder & "\" & fileName & ".csv", append:=False, encoding:=System.Text.Encoding.Default)
            ' The header ends in CR LF, whereas each data row written below ends in a bare LF.
            oOutFile.Write(CSVConverterShared.CSVConvert.ExportHeadersToCSV() & vbCrLf)

            cntcts = CSVConverterShared.CSVConvert.GetCSVHeadersDataTable
            ' A single row is created once and reused for every contact. It is never added to
            ' cntcts and only serves as a column-shaped buffer.
            cntct = cntcts.NewRow()

            lastLineNumber = 8

            For i = 1 To oContacts.Count

                lastLineNumber = 10

                With cntct

                    objOLContact = CreateObject("SSOutlook.SSSafeContactItem")
                    objOLContact.Item = oContacts.Item(i)

                    lastLineNumber = 12
                    If CYSUtil.OutlookTypeName(objOLContact.Item) = "ContactItem" Then
                        lastLineNumber = 14
                        ' The reassignment keeps the row returned by ExportContactToCSV as the
                        ' buffer for the next contact.
                        cntct = ExportContactToCSV(objOLContact, cntct)
                        ' String.Join adds no quoting, so the line is the row's values exactly as
                        ' CSVConvert left them, separated by commas.
                        oOutFile.Write(String.Join(",", cntct.ItemArray) + ControlChars.Lf)
                        WriteToLog("ExportCSVContacts Index = " & i, String.Join(",", cntct.ItemArray) + ControlChars.Lf)
                        iContactExportCount = iContactExportCount + 1
                        lastLineNumber = 16
                    End If

                    objOLContact = Nothing

                    'Start Trial Mode
                    If iTrialCounter <> 0 Then
                        objVCardX.IncrementTrialCount("VCard Converter", "VCardConverter", VCARD_CONVERTER_TYPE)
                    End If
                    'Next End Trial mode

                    lastLineNumber = 18

                End With
            Next i

        Catch objTrialEx As ElnetoRegistration.CTrialException
            'Do nothing
        Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & ex.Message, , "VCardConverter.ExportCSVContacts")
        Finally
            If oOutFile IsNot Nothing Then
                oOutFile.Flush()
                oOutFile.Close()
            End If
            ExportCSVContacts = CType(iContactExportCount, Short)
        End Try
    End Function

    ''' <summary>
    ''' Builds up to three ADR lines, each followed by a LABEL line, in this order: WORK from the
    ''' business address, HOME, then POSTAL from the other address. Each ADR value has the fields PO
    ''' box, an empty field, street, city, state, postal code and country. bAnyAddress keeps a CRLF
    ''' from appearing before the first ADR line. When none of the three addresses exists, the
    ''' result is an empty string.
    ''' </summary>
    Private Function ExportADR(ByRef contact As Object) As String
        Dim sAddress As String
        Dim bAnyAddress As Boolean = False

        sAddress = ""
        On Error GoTo MyErrorHandler

        If Len(contact.BusinessAddress) > 0 Then

            sAddress = "ADR;WORK;ENCODING=QUOTED-PRINTABLE:"
            sAddress = sAddress & EncodeQuotedEncoding(contact.BusinessAddressPostOfficeBox) & ";"
            sAddress = sAddress & ";"
            sAddress = sAddress & EncodeQuotedEncoding(contact.BusinessAddressStreet) & ";"
            sAddress = sAddress & contact.BusinessAddressCity & ";"
            sAddress = sAddress & contact.BusinessAddressState & ";"
            sAddress = sAddress & contact.BusinessAddressPostalCode & ";"
            ' For the work address, only CRLF in the country is turned into =0D=0A. The home and
            ' other branches instead pass the country through EncodeQuotedEncoding.
            sAddress = sAddress & Replace(contact.BusinessAddressCountry, vbCrLf, "=0D=0A", 1, , CompareMethod.Text)
            sAddress = sAddress & vbCrLf & "LABEL;WORK;ENCODING=QUOTED-PRINTABLE:" & EncodeQuotedEncoding(contact.BusinessAddress)
            ' The label ends with a quoted-printable line break followed by the country, which is
            ' appended unencoded.
            sAddress = sAddress & "=0D=0A" & contact.BusinessAddressCountry

            bAnyAddress = True
        End If

        If Len(contact.HomeAddress) > 0 Then
            If bAnyAddress = True Then
                sAddress = sAddress & vbCrLf & "ADR;HOME;ENCODING=QUOTED-PRINTABLE:"
            Else
                sAddress = sAddress & "ADR;HOME;ENCODING=QUOTED-PRINTABLE:"
                bAnyAddress = True
            End If
            sAddress = sAddress & EncodeQuotedEncoding(contact.HomeAddressPostOfficeBox) & ";"
            sAddress = sAddress & ";"
            sAddress = sAddress & EncodeQuotedEncoding(contact.HomeAddressStreet) & ";"
            sAddress = sAddress & contact.HomeAddressCity & ";"
            sAddress = sAddress & contact.HomeAddressState & ";"
            sAddress = sAddress & contact.HomeAddressPostalCode & ";"
            sAddress = sAddress & EncodeQuotedEncoding(contact.HomeAddressCountry)
            sAddress = sAddress & vbCrLf & "LABEL;HOME;ENCODING=QUOTED-PRINTABLE:" & EncodeQuotedEncoding(contact.HomeAddress)
            sAddress = sAddress & "=0D=0A" & contact.HomeAddressCountry
        End If

        If Len(contact.OtherAddress) > 0 Then
            If bAnyAddress = True Then
                sAddress = sAddress & vbCrLf & "ADR;POSTAL;ENCODING=QUOTED-PRINTABLE:"
            Else
                sAddress = sAddress & "ADR;POSTAL;ENCODING=QUOTED-PRINTABLE:"
                bAnyAddress = True
            End If
            sAddress = sAddress & EncodeQuotedEncoding(contact.OtherAddressPostOfficeBox) & ";"
            sAddress = sAddress & ";"
            sAddress = sAddress & EncodeQuotedEncoding(contact.OtherAddressStreet) & ";"
            sAddress = sAddress & contact.OtherAddressCity & ";"
            sAddress = sAddress & contact.OtherAddressState & ";"
            sAddress = sAddress & contact.OtherAddressPostalCode & ";"
            sAddress = sAddress & EncodeQuotedEncoding(contact.OtherAddressCountry)
            sAddress = sAddress & vbCrLf & "LABEL;POSTAL;ENCODING=QUOTED-PRINTABLE:" & EncodeQuotedEncoding(contact.OtherAddress)
            sAddress = sAddress & "=0D=0A" & contact.OtherAddressCountry
        End If

        ' A trailing CRLF is added only when at least one address was written, so the empty result
        ' stays empty.
        If Len(sAddress) > 0 Then
            sAddress = sAddress & vbCrLf
        End If

        ' This Return keeps the normal path from falling into the error handler.
        Return sAddress

' After an error the function ends without a Return, so it yields Nothing.
MyErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "VCardConverter.ExportADR")
        CYSUtil.YSUtil_MsgBox("Error after processing: " & sAddress & " for " & contact.FullNameAndCompany, , "VCardConverter.ExportADR")

    End Function

    ''' <summary>
    ''' Builds the N line in the order last; first; middle; title; suffix. For example, last name
    ''' Doe and first name Jane with the other fields empty give "N:Doe;Jane;;;".
    ''' </summary>
    Private Function ExportN(ByRef contact As Object) As String
        Dim sN As String

        On Error GoTo MyErrorHandler
        sN = "N:"

        sN = sN & contact.LastName & ";"
        sN = sN & contact.FirstName & ";"
        sN = sN & contact.MiddleName & ";"
        sN = sN & contact.title & ";"
        sN = sN & contact.Suffix

        ' The text always starts with "N:", so this test always passes and CRLF is always
        ' appended.
        If Len(sN) > 0 Then
            sN = sN & vbCrLf
        End If

        Return sN

' Like ExportADR, the function returns Nothing after the two boxes.
MyErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "VCardConverter.ExportN")
        CYSUtil.YSUtil_MsgBox("Error after processing: " & sN & " for " & contact.FullNameAndCompany, , "VCardConverter.ExportN")
    End Function
End Class
End Namespace
