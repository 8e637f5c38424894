' Maps single vCard property lines onto a late-bound contact object, and builds vCard text from
' such an object. Each Import routine takes one raw line and keeps the text after the first colon,
' mostly through GetValue. It writes that text to named contact properties, so a later line for
' the same property can overwrite an earlier one. BeginsWith tests a line against a property-name
' pattern after dropping any "item<n>." group prefix, and it can rewrite the caller's line while
' doing so. ExportContact joins the output of the per-property Export helpers in a fixed order
' between BEGIN and END, choosing version 2.1 or 3.0 from a stored setting. Option Compare Text
' makes the = and Like comparisons in this file case-insensitive.
Option Compare Text

Imports ElnetoShared.CYSUtil
Imports HookLibrary.HookLibrary
Imports ElnetoShared

Namespace VCardConverterShared
Partial Public Class CVCard
    ''' <summary>
    ''' Splits the ORG value at semicolons into company and department and turns each escaped "\,"
    ''' back into a comma. For "ORG;WORK:Acme\, Inc;Sales;" the company becomes "Acme, Inc" and the
    ''' department "Sales", and the trailing empty third element is ignored. Errors are reported in
    ''' two message boxes and then swallowed, so any property already set stays set.
    ''' </summary>
    Private Sub ImportOrg(ByRef strLine As String, ByRef oContact As Object)
        On Error GoTo HandleErr

        'ORG;WORK;CHARSET=utf-8:<company>;<department>;
        Dim I As Short
        Dim processArray() As String
        Dim processThis As String

        ' Only the first colon separates the parameters from the value, so any later colons stay
        ' in the value.
        I = InStr(1, strLine, ":")
        If I > 0 Then
            processThis = Mid(strLine, I + 1)
            processArray = Split(processThis, ";")
            I = UBound(processArray)
            If I >= 0 Then
                oContact.CompanyName = Replace(processArray(0), "\,", ",")
                'hack job:  when this round trip-ed, the company ended up in the name fields as well (I wonder if it was because
                'the vcard was entered under the organization's name in Outlook and then exported.  And, when thrown back
                'into Outlook, it put the company name back into the name fields).
                If oContact.FullName = oContact.CompanyName Then
                    ' Clears the full name when it equals the company name just set, so a contact
                    ' whose name was only the company is not left with the company in its name
                    ' fields as well.
                    oContact.FullName = ""
                End If
            End If
            ' The department is read only when a second semicolon-separated part exists. With
            ' "ORG:Acme" it is left unchanged.
            If I >= 1 Then
                oContact.Department = Replace(processArray(1), "\,", ",")
            End If
        End If
        Exit Sub

' Reached only through On Error. After the two messages the sub returns normally, so the caller
' cannot tell that the line failed.
HandleErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.ImportOrg")
        YSUtil_MsgBox("Error while processing: " & strLine & " for " & oContact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ImportOrg")
    End Sub
    ''' <summary>
    ''' Stores everything after the first colon as the profession, without the "\," unescaping that
    ''' ImportOrg and ImportTitle apply.
    ''' </summary>
    Private Sub ImportRole(ByRef strLine As String, ByRef oContact As Object)
        'this is the job function of a person (i.e.,financial planner, lawyer)
        'https://en.wikipedia.org/wiki/VCard

        Dim processThis As String

        processThis = GetValue(strLine)
        oContact.Profession = processThis


    End Sub
    ''' <summary>
    ''' Routes one TEL line to a contact phone property. It uses the location keywords (WORK, HOME,
    ''' CELL, CAR, ISDN, PREF, PAGER) and whether the parameter part mentions VOICE or FAX anywhere.
    ''' The parameters before the colon are upper-cased, stripped of "TYPE=", and split at the first
    ''' semicolon. This gives a comma-separated location list and a comma-separated type list, which
    ''' are read index by index. A line that lists several locations can set several properties.
    ''' Errors are shown in message boxes and swallowed.
    ''' </summary>
    Private Sub ImportTEL(ByRef strLine As String, ByRef oContact As Object)
        'https://developers.google.com/gadgets/docs/resources/telephone-ref
        'Google Contacts vcards can be of the following format (note the TYPE= values):
        'TEL;TYPE=HOME;VOICE:<number>
        'TEL;TYPE=HOME;FAX:<number>
        'TEL;TYPE=WORK;VOICE:<number> ext. <extension>
        'TEL;TYPE=OTHER;VOICE:<number>
        'TEL;TYPE=WORK;FAX:<number>
        'TEL;TYPE=CELL;VOICE:<number>

        'Live vcards can be of the following format where the 2nd half is as above:
        'TEL;X-MS-IMADDRESS:
        'TEL;WORK:
        'TEL;CELL:
        'TEL;VOICE:
        'TEL;HOME:

        Dim processThis As String
        Dim type As String
        Dim value As String
        Dim firstPart As String
        Dim loc As Short
        Dim locationArray() As String
        Dim typeArray() As String
        Dim arrayMax As Short
        Dim curLoop As Short
        Dim curType As String


        On Error GoTo HandleErr

        WriteToLog("ImportTEL", "Line: " & strLine)

        ' String.Replace is an ordinal, case-sensitive match, so only the exact lowercase
        ' "charset=utf-8;" is removed. Because strLine is ByRef, this change and the trim below
        ' also alter the caller's string and the text the error handler shows.
        strLine = strLine.Replace("charset=utf-8;", "")

        ' Drops the first four characters, the "TEL;" prefix, so "TEL;TYPE=WORK;VOICE:555" becomes
        ' "TYPE=WORK;VOICE:555".
        strLine = Mid(strLine, 5)
        'charset=utf-8 appears in Google Pixel phones and messes up the rest of the parsing.

        loc = InStr(1, strLine, ":")

        ' A line without a colon sets nothing.
        If loc > 0 Then
            ' For the example above, firstPart is "WORK;VOICE" and processThis is "555". The
            ' number is kept exactly as written, including any "ext." text after it.
            firstPart = Replace(Mid(UCase(strLine), 1, loc - 1), "TYPE=", "")
            processThis = Mid(strLine, loc + 1)
            WriteToLog("ImportTEL", "TelNumber: " & processThis)
            WriteToLog("ImportTEL", "firstPart: " & firstPart)

            ' Only the first semicolon splits. "WORK;VOICE" gives value "WORK" and type "VOICE",
            ' while "HOME,FAX", which has no semicolon, gives value "HOME,FAX" and an empty type.
            loc = InStr(1, firstPart, ";")
            If loc > 0 Then
                type = UCase(Mid(firstPart, loc + 1))
                value = Mid(firstPart, 1, loc - 1)
            Else
                value = firstPart
                type = ""
            End If
            WriteToLog("ImportTEL", "telLocation: " & value)
            WriteToLog("ImportTEL", "telType: " & type)

            locationArray = Split(value, ",")
            ' Each comma-separated location is paired with the type at the same index. A VOICE
            ' with no type at its index, as in "WORK,VOICE", only qualifies the other locations.
            typeArray = Split(type, ",")
            arrayMax = UBound(locationArray)

            ' The VOICE and FAX tests below look at the whole of firstPart, not at the entry for
            ' the current index. So in "HOME,FAX" the FAX entry turns the HOME entry into a home
            ' fax.
            For curLoop = 0 To arrayMax
                curType = UCase(locationArray(curLoop))

                ' The first WORK voice number fills the business phone and any later one goes to
                ' the second business phone. A WORK line with neither VOICE nor FAX overwrites the
                ' business phone. So two "TEL;TYPE=WORK;VOICE" lines fill both fields, while two
                ' "TEL;WORK" lines leave only the second number.
                If curType = "WORK" Then
                    If (InStr(1, UCase(firstPart), "VOICE") > 0 And oContact.BusinessTelephoneNumber = "") Then
                        oContact.BusinessTelephoneNumber = processThis
                    Else
                        If InStr(1, UCase(firstPart), "VOICE") > 0 Then
                            oContact.Business2TelephoneNumber = processThis
                        Else
                            If InStr(1, UCase(firstPart), "FAX") > 0 Then
                                oContact.BusinessFaxNumber = processThis
                            Else
                                oContact.BusinessTelephoneNumber = processThis
                            End If
                        End If
                    End If
                Else
                    ' HOME with FAX becomes the home fax. Every other HOME line, voice or not,
                    ' overwrites the home phone.
                    If curType = "HOME" Then
                        If InStr(1, UCase(firstPart), "VOICE") > 0 Then
                            oContact.HomeTelephoneNumber = processThis
                        Else
                            If InStr(1, UCase(firstPart), "FAX") > 0 Then
                                oContact.HomeFaxNumber = processThis
                            Else
                                oContact.HomeTelephoneNumber = processThis
                            End If
                        End If
                    Else
                        ' For CELL, CAR, ISDN, PREF and PAGER all three branches assign the same
                        ' property, so VOICE or FAX makes no difference and the last such line
                        ' wins.
                        If curType = "CELL" Then
                            If InStr(1, UCase(firstPart), "VOICE") > 0 Then
                                oContact.MobileTelephoneNumber = processThis
                            Else
                                If InStr(1, UCase(firstPart), "FAX") > 0 Then
                                    oContact.MobileTelephoneNumber = processThis
                                Else
                                    oContact.MobileTelephoneNumber = processThis
                                End If
                            End If
                        Else
                            If curType = "CAR" Then
                                If InStr(1, UCase(firstPart), "VOICE") > 0 Then
                                    oContact.CarTelephoneNumber = processThis
                                Else
                                    If InStr(1, UCase(firstPart), "FAX") > 0 Then
                                        oContact.CarTelephoneNumber = processThis
                                    Else
                                        oContact.CarTelephoneNumber = processThis
                                    End If
                                End If
                            Else
                                If curType = "ISDN" Then
                                    If InStr(1, UCase(firstPart), "VOICE") > 0 Then
                                        oContact.ISDNNumber = processThis
                                    Else
                                        If InStr(1, UCase(firstPart), "FAX") > 0 Then
                                            oContact.ISDNNumber = processThis
                                        Else
                                            oContact.ISDNNumber = processThis
                                        End If
                                    End If
                                Else
                                    If curType = "PREF" Then
                                        If InStr(1, UCase(firstPart), "VOICE") > 0 Then
                                            oContact.PrimaryTelephoneNumber = processThis
                                        Else
                                            If InStr(1, UCase(firstPart), "FAX") > 0 Then
                                                oContact.PrimaryTelephoneNumber = processThis
                                            Else
                                                oContact.PrimaryTelephoneNumber = processThis
                                            End If
                                        End If
                                    Else
                                        If curType = "PAGER" Then
                                            If InStr(1, UCase(firstPart), "VOICE") > 0 Then
                                                oContact.PagerNumber = processThis
                                            Else
                                                If InStr(1, UCase(firstPart), "FAX") > 0 Then
                                                    oContact.PagerNumber = processThis
                                                Else
                                                    oContact.PagerNumber = processThis
                                                End If
                                            End If
                                        Else
                                            ' A VOICE location is used only when the type list has
                                            ' an entry at the same index, and that entry then
                                            ' picks the property. For "TEL;VOICE:123" the type is
                                            ' empty, but Split still yields one empty entry at
                                            ' index 0, so the number lands in
                                            ' OtherTelephoneNumber.
                                            If curType = "VOICE" And curLoop <= UBound(typeArray) Then 'live/hotmail
                                                WriteToLog("ImportTEL", "VOICE:" & UCase(typeArray(curLoop)) & "::" & processThis)

                                                If InStr(1, UCase(firstPart), "VOICE") > 0 Then
                                                    ' The type entry is searched for each keyword in
                                                    ' turn and the first hit wins. "TEL;VOICE;CELL:555"
                                                    ' sets the mobile number, and a type naming none of
                                                    ' the keywords falls through to the other number.
                                                    If InStr(1, UCase(typeArray(curLoop)), "WORK") > 0 Then
                                                        oContact.BusinessTelephoneNumber = processThis
                                                    Else
                                                        If InStr(1, UCase(typeArray(curLoop)), "HOME") > 0 Then
                                                            oContact.HomeTelephoneNumber = processThis
                                                        Else
                                                            If InStr(1, UCase(typeArray(curLoop)), "CELL") > 0 Then
                                                                oContact.MobileTelephoneNumber = processThis
                                                            Else
                                                                If InStr(1, UCase(typeArray(curLoop)), "CAR") > 0 Then
                                                                    oContact.CarTelephoneNumber = processThis
                                                                Else
                                                                    If InStr(1, UCase(typeArray(curLoop)), "ISDN") > 0 Then
                                                                        oContact.ISDNNumber = processThis
                                                                    Else
                                                                        If InStr(1, UCase(typeArray(curLoop)), "PREF") > 0 Then
                                                                            oContact.PrimaryTelephoneNumber = processThis
                                                                        Else
                                                                            If InStr(1, UCase(typeArray(curLoop)), "PAGER") > 0 Then
                                                                                oContact.PagerNumber = processThis
                                                                            Else
                                                                                oContact.OtherTelephoneNumber = processThis
                                                                                WriteToLog("ImportTEL", "VOICE: " & processThis & " entered as 'other' number")
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    If InStr(1, UCase(firstPart), "FAX") > 0 Then
                                                        If InStr(1, UCase(typeArray(curLoop)), "WORK") > 0 Then
                                                            oContact.BusinessFaxNumber = processThis
                                                        Else
                                                            If InStr(1, UCase(typeArray(curLoop)), "HOME") > 0 Then
                                                                oContact.HomeFaxNumber = processThis
                                                            Else
                                                                oContact.OtherFaxNumber = processThis
                                                            End If
                                                        End If
                                                    Else
                                                        WriteToLog("ImportTEL", "VOICE:" & processThis & " added as 'other' number")
                                                        oContact.OtherTelephoneNumber = processThis
                                                    End If
                                                End If
                                            Else
                                                ' FAX, BBS, VIDEO, MSG, MODEM, PCS and any unknown
                                                ' location are matched here but set no property.
                                                If curType = "FAX" Then
                                                    'nothing?  this should be handled in "voice" processing above
                                                Else
                                                    If curType = "BBS" Then
                                                        'who uses BBS nowadays?
                                                    Else
                                                        If curType = "VIDEO" Then
                                                            'currently not supported...put in Video number?
                                                        Else
                                                            If curType = "MSG" Then
                                                                'put where??
                                                            Else
                                                                If curType = "MODEM" Then
                                                                    'what is this????
                                                                Else
                                                                    If curType = "PCS" Then
                                                                        'what is THIS????
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        End If
        Exit Sub

' Uses the same swallow-and-continue pattern as ImportOrg. strLine here holds the already trimmed
' text, not the line as it arrived.
HandleErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.ImportTel")
        YSUtil_MsgBox("Error while processing: " & strLine & " for " & oContact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ImportTel")
    End Sub
    ''' <summary>
    ''' Stores the value after the first colon as the job title and turns each "\," back into a
    ''' comma.
    ''' </summary>
    Private Sub ImportTitle(ByRef strLine As String, ByRef oContact As Object)
        'this is the job title of a person (i.e., President, Dean)
        'https://en.wikipedia.org/wiki/VCard
        Dim processThis As String

        processThis = GetValue(strLine)
        oContact.JobTitle = Replace(processThis, "\,", ",")


    End Sub
    ''' <summary>
    ''' Keeps the value verbatim. Only the first colon splits, so a colon inside the address itself
    ''' is preserved.
    ''' </summary>
    Private Sub ImportURL(ByRef strLine As String, ByRef oContact As Object)
        'https://en.wikipedia.org/wiki/VCard
        Dim processThis As String

        processThis = GetValue(strLine)
        oContact.WebPage = processThis


    End Sub
    ''' <summary>
    ''' Clears the last name and files the contact under the display name. Pairing this with the
    ''' number line depends on the caller passing the same contact object for both lines.
    ''' </summary>
    Private Sub ImportSkypeDisplayName(ByRef strLine As String, ByRef oContact As Object)
        'the value held in this is a user name for a Skype user.  In the next line in the vcard is their phone number
        Dim processThis As String

        processThis = GetValue(strLine)
        oContact.LastName = ""
        oContact.FileAs = processThis


    End Sub
    ''' <summary>
    ''' Writes the number to the mobile field. Whichever of this line or a TEL;CELL line is
    ''' processed later decides the stored mobile number.
    ''' </summary>
    Private Sub ImportSkypeNumber(ByRef strLine As String, ByRef oContact As Object)
        'the value held in this is a phone number for a Skype user.  In the prior line in the vcard is the display name
        Dim processThis As String

        processThis = GetValue(strLine)
        oContact.MobileTelephoneNumber = processThis


    End Sub
    ''' <summary>
    ''' Returns everything after the first colon, or an empty string when the line has none; "X:a:b"
    ''' gives "a:b". strLine is ByRef but is not changed here.
    ''' </summary>
    Private Function GetValue(ByRef strLine As String) As String
        On Error GoTo HandleErr

        Dim loc As Short
        Dim processThis As String
        loc = InStr(1, strLine, ":")
        processThis = ""
        If loc > 0 Then
            processThis = Mid(strLine, loc + 1)
        End If
        Return processThis

' The handler path has no Return, so after the messages the function returns Nothing rather than
' an empty string.
HandleErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.GetValue")
        YSUtil_MsgBox("Error while processing: " & strLine, MsgBoxResult.Ok, "VCardConverter.GetValue")
    End Function
    ''' <summary>
    ''' startText is used as a Like pattern, so any wildcard characters in it act as patterns, and
    ''' under Option Compare Text the match ignores case. text is ByRef and is rewritten when it
    ''' carries a group prefix, so the caller continues with the shortened line.
    ''' </summary>
    Private Function BeginsWith(ByRef startText As String, ByRef text As String) As Boolean
        Dim loc As Short
        BeginsWith = False
        ' The length test runs on the line as given, before any group prefix is removed.
        If Len(text) >= Len(startText) Then
            ' A line that starts with "item" is treated as grouped and cut after its first period,
            ' so "item1.TEL;CELL:555" becomes "TEL;CELL:555" before the match. Without a period
            ' the text is left as it is.
            If UCase(Left(text, 4)) Like "ITEM" Then
                loc = InStr(1, text, ".")
                If loc > 0 Then
                    text = Mid(text, loc + 1)
                End If
            End If
            ' Compares only the first Len(startText) characters. So BeginsWith("TEL",
            ' "TEL;CELL:555") is True and BeginsWith("TEL", "TITLE:Dean") is False.
            If Left(text, Len(startText)) Like startText Then
                BeginsWith = True
            End If
        Else
            BeginsWith = False
        End If
    End Function
    ''' <summary>
    ''' Builds one vCard by appending each helper's text in a fixed order. The lines written here
    ''' end with CRLF, and the result runs from BEGIN:VCARD to END:VCARD.
    ''' </summary>
    Private Function ExportContact(ByRef contact As Object) As String
        On Error GoTo HandleErr

        Dim vCardVersion As Integer
        Dim version As String
        Dim vCardText As String

        'BEGIN:VCARD (required if standard is VCARD)
        'VERSION:2.1 (written as text, required)

        'BEGIN:VCARD
        'VERSION:2.1
        'N:<last>;<first>
        'FN:<full name>
        'EMAIL;PREF;INTERNET:<email>
        'UID:<unique id>
        'END:VCARD

        'BEGIN:VCARD
        'VERSION:2.1
        'N:<last>;<first>;;
        'FN:<full name>
        'TEL;WORK:<number>
        'TEL;HOME:<number>
        'TEL;CELL:<number>
        'UID:<unique id>
        'END:VCARD

        'use this one, which has the following tags:
        'BEGIN:VCARD
        'VERSION:3.0    'Google uses 3.0
        'N:<last>;<first>;;;
        'FN:<full name>
        'TEL;TYPE=HOME;VOICE:<number>    'Google uses TYPE; Yahoo does not
        'TEL;TYPE=CELL:<number>
        'TEL;TYPE=WORK;VOICE:<number>
        'TEL;TYPE=WORK:<number>
        'TEL;TYPE=WORK:<number>
        'EMAIL;TYPE=INTERNET:<email>    'Google uses TYPE
        'EMAIL;TYPE=INTERNET:<email>    'Google uses TYPE
        'ADR;TYPE=WORK:;;<street>;<city>;<region>;<postal code>;
        'END:VCARD

        vCardVersion = CInt(GetSetting(YSUtil_GetAppTitle(), "VCardConverter", "OlderVersionWanted", "0"))
        ' The "OlderVersionWanted" setting is read through GetSetting from the application's
        ' settings, with "0" as the default. Any nonzero number selects 2.1 and zero selects 3.0.
        ' A non-numeric value makes CInt raise, which sends control to the handler.
        If vCardVersion <> 0 Then
            version = "VERSION:2.1"
        Else
            version = "VERSION:3.0"
        End If

        ' BEGIN and VERSION must come first, and every property line follows them.
        vCardText = "BEGIN:VCARD" & vbCrLf
        'Replacing the 3.0 -> 2.1 because better compatibility with others (Outlook).
        vCardText = vCardText & version & vbCrLf

        vCardText = vCardText & ExportN(contact)

        vCardText = vCardText & ExportFN(contact)

        vCardText = vCardText & ExportNickName(contact)
        vCardText = vCardText & ExportSpouse(contact)
        vCardText = vCardText & ExportOrg(contact)
        vCardText = vCardText & ExportTitle(contact)
        vCardText = vCardText & ExportRole(contact)
        vCardText = vCardText & ExportTEL(contact)
        vCardText = vCardText & ExportNote(contact)
        vCardText = vCardText & ExportEmail(contact)
        vCardText = vCardText & ExportADR(contact)
        vCardText = vCardText & ExportCategories(contact)
        vCardText = vCardText & ExportURL(contact)
        vCardText = vCardText & ExportBDay(contact)
        vCardText = vCardText & ExportAnniversary(contact)
        vCardText = vCardText & ExportPhoto(contact)
        ' CLASS and PRODID are written only when the version is 3.0.
        If vCardVersion = 0 Then
            vCardText = vCardText & ExportClass(contact)
            vCardText = vCardText & ExportProdID()
        End If

        ' The revision line is written for both versions, just before END:VCARD.
        vCardText = vCardText & ExportRevision()

        vCardText = vCardText & "END:VCARD" & vbCrLf


        Return (vCardText)

' On error the user sees a message built from language strings 51 and 52 around the contact's
' name, followed by the error detail. The function then ends without a Return, so the caller
' receives Nothing instead of partial text.
HandleErr:
        MsgBox(YSUtil_GetHelpForControl(m_langStrings, 51) & contact.FullNameAndCompany & ".  " & YSUtil_GetHelpForControl(m_langStrings, 52), , "VCard Converter")
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description & " while processing for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportContact")
    End Function

End Class
End Namespace
