Option Compare Text
Imports System.Text
Imports ElnetoShared.CYSUtil

Namespace VCardConverterShared
Partial Public Class CVCard

  Private Function ExportFN(ByRef contact As Object) As String
'**********************************************************************************
'Name:          ExportFN
'
'Parameters:    Contact:  Outlook Contact Object
'
'Returns:       Name field in vCard format
'
'Description:    Outputs FN Field
'
'Revisions:     07-05-2009   Created
'               07-16-2009   If Name is not there then use FileAs
'               08-12-2009   Updated to handle FullName
'**********************************************************************************
    Dim RetVal As String

    On Error GoTo LocalError

    RetVal = "FN:"

    If contact.FullName <> "" Then
        RetVal &= contact.FullName
    ElseIf contact.FileAs <> "" Then
        RetVal &= contact.FileAs
    End If
    If Len(RetVal) > 0 Then RetVal += vbCrLf
    ExportFN = RetVal
    Exit Function

LocalError:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ExportFN")
    YSUtil_MsgBox("Error after processing: " & RetVal & " for " & contact.FullNameAndCompany, vbOK, "VCardConverter.ExportFN")

    Exit Function

End Function

Private Function ExportSpouse(ByRef contact As Object) As String
'*********************************************************************************************
'Name:          ExportSpouse
'
'Parameters:    Contact:  Outlook Contact Object
'
'Returns:       Full vCard spouse line
'
'Description:     Outputs the vCard X-SPOUSE line field
'
'Revisions:    8/24/2023   Created
'**********************************************************************************
    
    If Len(contact.Spouse) > 0 Then
        ExportSpouse = "X-SPOUSE:" & contact.Spouse & vbCrLf
    Else
        ExportSpouse = ""
    End If
    Exit Function

End Function

Private Function ExportNickName(ByRef contact As Object) As String
'**********************************************************************************
'Name:          ExportNickname
'
'Parameters:    Contact:  Outlook Contact Object
'
'Returns:       Full NickName Field in vCard format
'
'Description:     Outputs the vCard NICKNAME line field
'
'Revisions:    8/24/2023   Created
'**********************************************************************************
    Dim RetVal As String

    On Error GoTo LocalError

    If Len(contact.nickName) > 0 Then
        RetVal = "NICKNAME:" & contact.nickName
    Else
        RetVal = ""
    End If
    If Len(RetVal) > 0 Then RetVal += vbCrLf
    ExportNickName = RetVal
    Exit Function

LocalError:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ExportNickName")
    YSUtil_MsgBox("Error after processing: " & RetVal & " for " & contact.FullNameAndCompany, vbOK, "VCardConverter.ExportNickName")
    Exit Function
End Function

Private Function ExportOrg(ByRef contact As Object) As String
'**********************************************************************************
'Name:          ExportOrg
'
'Parameters:    Contact:  Outlook Contact Object
'
'Returns:       Organization field in vCard format
'
'Description:    Outputs ORG Field
'
'Revisions:     7/5/2009   Created
'               7/14/2009  Separated Company & Department
'                           Removing trailing spaces
'                           Undoing changed code
'                           Trimming company and department on load from ContactDetails Table
'               5/16/2022  Revised for Outlook contact
'**********************************************************************************
Dim RetVal As String

    On Error GoTo LocalError

    If Len(contact.CompanyName) > 0 Then
        RetVal = "ORG:" & contact.CompanyName & ";"
    Else
        RetVal = ""
    End If
    If Len(RetVal) > 0 Then RetVal += vbCrLf
    ExportOrg = RetVal
    Exit Function

LocalError:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ExportOrg")
    YSUtil_MsgBox("Error after processing: " & RetVal & " for " & contact.FullNameAndCompany, vbOK, "VCardConverter.ExportOrg")
    Exit Function

End Function

Private Function ExportTitle(ByRef contact As Object) As String
'**********************************************************************************
'Name:          ExportTitle
'
'Parameters:    Contact:  Outlook Contact Object
'
'Returns:       Title field in vCard format
'
'Description:    Outputs Title Field
'
'Revisions:     7/5/2009   Created
'               7/14/2009  Undoing changed code
'               5/16/2022  Revised for Outlook Contact
'**********************************************************************************

Dim RetVal As String

    On Error GoTo LocalError

    If Len(contact.JobTitle) > 0 Then
        RetVal = "TITLE:" & contact.JobTitle
    Else
        RetVal = ""
    End If
    If Len(RetVal) > 0 Then RetVal += vbCrLf
    ExportTitle = RetVal
    Exit Function

LocalError:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ExportTitle")
    YSUtil_MsgBox("Error after processing: " & RetVal & " for " & contact.FullNameAndCompany, vbOK, "VCardConverter.ExportTitle")

    Exit Function

End Function

Private Function ExportRole(ByRef contact As Object) As String
'**********************************************************************************
'Name:          ExportRole
'
'Parameters:    Contact:  Outlook Contact Object
'
'Returns:       Role field in vCard format
'
'Description:    Outputs Role Field
'
'Revisions:     7/5/2009   Created
'               8/12/2009  Handled blank title
'               5/16/2022  Revised for Outlook Contact
'**********************************************************************************
Dim RetVal As String

    On Error GoTo LocalError

    If Len(contact.Profession) > 0 Then
        RetVal = "ROLE:" & contact.Profession
    Else
        RetVal = ""
    End If
    If Len(RetVal) > 0 Then RetVal += vbCrLf
    ExportRole = RetVal
    Exit Function

LocalError:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ExportRole")
    YSUtil_MsgBox("Error after processing: " & RetVal & " for " & contact.FullNameAndCompany, vbOK, "VCardConverter.ExportRole")
    Exit Function

End Function

Private Function ExportTEL(ByRef contact As Object) As String
'********************************************************************************
'Name:          ExportTEL
'
'Parameters:    Contact:  Outlook Contact Object
'
'Returns:       Multiple 'TEL' field in vCard format
'
'Description:   Telephone number in vCard format
'
'Revisions:     7/ 5/2009  Created
'               7/13/2009  Changed EHSCard to ECard references
'               8/12/2009  Handle Other Telephone number, fixed WORK;VOICE for business TelephoneNumber
'               5/16/2022  Modified for Outlook
'               8/24/2023  Correct issue writing the first tel number to the log file line
'********************************************************************************

    Dim RetVal As String
    Dim FoundOne As Boolean

    FoundOne = False
    RetVal = ""

    On Error GoTo LocalError

    If Len(contact.BusinessTelephoneNumber) > 0 Then
        RetVal = "TEL;WORK;VOICE:" & contact.BusinessTelephoneNumber
        FoundOne = True
    End If
    If Len(contact.Business2TelephoneNumber) > 0 Then
        If FoundOne Then
            WriteToLog("ExportTEL", "Business2TelephoneNumber:  " & Len(contact.Business2TelephoneNumber))
            RetVal = RetVal & vbCrLf & "TEL;WORK;VOICE:" & contact.Business2TelephoneNumber
        Else
            WriteToLog("ExportTEL", " Business2TelephoneNumber(Else)" & Len(contact.Business2TelephoneNumber))
            RetVal = RetVal & "TEL;WORK;VOICE:" & contact.Business2TelephoneNumber
            FoundOne = True
        End If
    End If

    If Len(contact.HomeTelephoneNumber) > 0 Then
        If FoundOne Then
            RetVal = RetVal & vbCrLf & "TEL;HOME;VOICE:" & contact.HomeTelephoneNumber
        Else
            RetVal = RetVal & "TEL;HOME;VOICE:" & contact.HomeTelephoneNumber
            FoundOne = True
        End If
    End If

    If Len(contact.BusinessFaxNumber) > 0 Then
        If FoundOne Then
            RetVal = RetVal & vbCrLf & "TEL;WORK;FAX:" & contact.BusinessFaxNumber
        Else
            RetVal = RetVal & "TEL;WORK;FAX:" & contact.BusinessFaxNumber
            FoundOne = True
        End If
    End If

    If Len(contact.MobileTelephoneNumber) > 0 Then
        If FoundOne Then
            RetVal = RetVal & vbCrLf & "TEL;CELL;VOICE:" & contact.MobileTelephoneNumber
        Else
            RetVal = RetVal & "TEL;CELL;VOICE:" & contact.MobileTelephoneNumber
            FoundOne = True
        End If
    End If

    If Len(contact.PagerNumber) > 0 Then
        If FoundOne Then
            RetVal = RetVal & vbCrLf & "TEL;PAGER:" & contact.PagerNumber
        Else
            RetVal = RetVal & "TEL;PAGER:" & contact.PagerNumber
            FoundOne = True
        End If
    End If

    If Len(contact.OtherTelephoneNumber) > 0 Then
        If FoundOne Then
            WriteToLog("ExportTEL", "OtherTelephoneNumber :" & Len(contact.OtherTelephoneNumber))
            RetVal = RetVal & vbCrLf & "TEL;VOICE:" & contact.OtherTelephoneNumber
        Else
            WriteToLog("ExportTEL", "OtherTelephoneNumber (Else):" & Len(contact.OtherTelephoneNumber))
            RetVal = RetVal & "TEL;VOICE:" & contact.OtherTelephoneNumber
            FoundOne = True
        End If
    End If

    If Len(RetVal) > 0 Then RetVal += vbCrLf
    ExportTEL = RetVal
    Exit Function

LocalError:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ExportTEL")
    YSUtil_MsgBox("Error after processing: " & RetVal & " for " & contact.FullNameAndCompany, vbOK, "VCardConverter.ExportTEL")
    Exit Function

End Function

Private Function ExportNote(ByRef contact As Object) As String
'************************************************************************************
'Name:          ExportNote
'
'Parameters:    Contact:  Outlook Contact Object
'
'Returns:       Note field(s) in vCard format
'
'Description:   Formats the Note for output
'
'Revisions:     4/22/2009  Original
'               7/13/2009  Changed EHSCard to ECard references
'               7/15/2009  Changed to allow public subs to run without access to interface form
'               7/16/2009  Encode Notes as quoted-printable
'               8/12/2009  Started sizing for quoted-printable
'               5/16/2022  Modified for Outlook
'************************************************************************************
    Dim RetVal As String

    On Error GoTo LocalError

    If Len(contact.Body) > 0 Then
        RetVal = "NOTE;ENCODING=QUOTED-PRINTABLE:" & contact.Body
        RetVal = EncodeQuotedEncoding(RetVal)
    Else
        RetVal = ""
    End If
    If Len(RetVal) > 0 Then RetVal += vbCrLf
    ExportNote = RetVal
    Exit Function

LocalError:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ExportNote")
    YSUtil_MsgBox("Error after processing: " & RetVal & " for " & contact.FullNameAndCompany, vbOK, "VCardConverter.ExportNote")
    Exit Function

End Function

Private Function ExportEmail(ByRef contact As Object) As String
'**********************************************************************************
'Name:          ExportEmail
'
'Parameters:    Contact:  Outlook Contact Object
'
'Returns:       Multiple Email fields in vCard format
'
'Description:    Outputs Email
'                PREF;INTERNET:  takes Email1Address
'                INTERNET: takes Email2 and Email3
'
'Revisions:     7/16/2009   Created
'**********************************************************************************
    Dim RetVal As String
    Dim FoundOne As Boolean

    FoundOne = False
    RetVal = ""

    On Error GoTo LocalError

    If Len(contact.Email1Address) > 0 Then
        RetVal = "EMAIL;PREF;INTERNET:" & contact.Email1Address
        FoundOne = True
    End If
    If Len(contact.Email2Address) > 0 Then
        If FoundOne Then
            RetVal = RetVal & vbCrLf & "EMAIL;INTERNET:" & contact.Email2Address
        Else
            RetVal = RetVal & "EMAIL;INTERNET:" & contact.Email2Address
            FoundOne = True
        End If
    End If
    If Len(contact.Email3Address) > 0 Then
        If FoundOne Then
            RetVal = RetVal & vbCrLf & "EMAIL;INTERNET:" & contact.Email3Address
        Else
            RetVal = RetVal & "EMAIL;INTERNET:" & contact.Email3Address
            FoundOne = True
        End If
    End If

    If Len(RetVal) > 0 Then RetVal += vbCrLf
    ExportEmail = RetVal
    Exit Function

LocalError:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ExportEmail")

    YSUtil_MsgBox("Error after processing: " & RetVal & " for " & contact.FullNameAndCompany, vbOK, "VCardConverter.ExportEmail")
    Exit Function

End Function

Private Function ExportCategories(ByRef contact As Object) As String
'**********************************************************************************
'Name:          ExportCategories
'
'Function:      ExportCategories
'
'Parameters:    contact ->  Outlook Contact Object
'
'Returns:       returns string of vCard formatted Categories
'
'Description:   Processes contact object to return Categories section of vCard
'
'Revisions:     5/16/2022    Created
'**********************************************************************************

    Dim RetVal As String

    On Error GoTo LocalError

    If Len(contact.Categories) > 0 Then
        RetVal = "CATEGORIES:" & contact.Categories & vbCrLf
    Else
        RetVal = ""
    End If

    Return RetVal

LocalError:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "VCardConverter.ExportCategories")

    YSUtil_MsgBox("Error after processing: " & RetVal & " for " & contact.FullNameAndCompany, vbOK, "VCardConverter.ExportCategories")
    Exit Function

End Function

End Class
End Namespace
