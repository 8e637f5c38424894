Imports ElnetoRegistration
Imports Microsoft.Office.Interop
Imports VCardConverter.VCardConverterShared

''' <summary>The vCard jobs (C1 ExportVCard, C2 ExportVCards, C4 ImportFromFile) and the rules they rest on.</summary>
Public Class VCardTests
    Inherits Fixture

    ''' <summary>
    ''' Host add command for the test contact. Its fields cover each property in the version 3.0
    ''' order checked below, from N through URL and BDAY.
    ''' </summary>
    Private Const Ann As String = "add FirstName=Ann LastName=Smith CompanyName=Acme JobTitle=Manager BusinessTelephoneNumber=555-1000 Email1Address=ann@example.org BusinessAddressStreet=""1 Main St"" BusinessAddressCity=Springfield Body=Hello Birthday=1985-03-07 WebPage=http://example.org Categories=Friends"

    ''' <summary>ExportVCard of the contact, its dialogs answered; returns what they said.</summary>
    Private Function ExportVCard(ByVal contact As Object, Optional ByVal messageButton As String = "OK") As String
        ' Calls the module's ExportVCard directly with Documents as the folder, so no folder
        ' dialog opens. messageButton answers any message box, and only the dialog texts are
        ' returned.
        Return Answer(Sub() Host.NewCVCard(Engine).ExportVCard(contact, Documents), messageButton:=messageButton)
    End Function

    Private Function Names(ByVal vcfFile As String) As String()
        ' Gives the property name of each nonblank line: the text before its first colon or
        ' semicolon. For example, a line starting TEL;TYPE=WORK: gives TEL.
        Return File.ReadAllLines(Path.Combine(Documents, vcfFile)).Where(Function(l) l <> "").Select(Function(l) l.Split(":"c, ";"c)(0)).ToArray()
    End Function

    <Fact>
    Public Sub ExportVCardWritesAVersion30Card()
        Run(Ann)
        ExportVCard(Contact(1))
        ' A 3.0 card lists its properties in this fixed order, with CLASS and PRODID before REV.
        Assert.Equal({"BEGIN", "VERSION", "N", "FN", "ORG", "TITLE", "TEL", "NOTE", "EMAIL", "ADR", "LABEL", "CATEGORIES", "URL", "BDAY", "CLASS", "PRODID", "REV", "END"}, Names("Smith, Ann.vcf"))
        Dim text As String = File.ReadAllText(Path.Combine(Documents, "Smith, Ann.vcf"))
        ' N has five parts, last name then first name then three empty ones. FN is first name then
        ' last name. ORG ends with a semicolon for the empty department.
        Assert.Contains("VERSION:3.0" & vbCrLf & "N:Smith;Ann;;;" & vbCrLf & "FN:Ann Smith" & vbCrLf & "ORG:Acme;" & vbCrLf, text)
        ' The birthday is written as eight digits, year, month and day, with no separators, and
        ' CLASS is PUBLIC.
        Assert.Contains("BDAY:19850307" & vbCrLf, text)
        Assert.Contains("CLASS:PUBLIC" & vbCrLf, text)
    End Sub

    <Fact>
    Public Sub OlderVersionWantedWritesVersion21WithoutClassAndProdId()
        Run(Ann)
        Run("setting VCardConverter OlderVersionWanted 1")
        ExportVCard(Contact(1))
        ' With OlderVersionWanted the card is version 2.1, in the same order without CLASS and
        ' PRODID.
        Assert.Equal({"BEGIN", "VERSION", "N", "FN", "ORG", "TITLE", "TEL", "NOTE", "EMAIL", "ADR", "LABEL", "CATEGORIES", "URL", "BDAY", "REV", "END"}, Names("Smith, Ann.vcf"))
        Assert.Contains("VERSION:2.1", File.ReadAllText(Path.Combine(Documents, "Smith, Ann.vcf")))
    End Sub

    <Fact>
    Public Sub ExistingNamesAreNumberedUnlessOverwriteIsWanted()
        Run(Ann)
        ExportVCard(Contact(1))
        ExportVCard(Contact(1))
        ExportVCard(Contact(1))
        ' Three exports of one contact give the FileAs name, then -1 and -2. The ordinal sort puts
        ' the numbered names first because '-' sorts before '.'.
        Assert.Equal({"Smith, Ann-1.vcf", "Smith, Ann-2.vcf", "Smith, Ann.vcf"}, DocumentFiles("*.vcf"))
        Run("setting VCardConverter OverwriteWanted True")
        ' With OverwriteWanted the fourth export replaces the unnumbered file. That file then
        ' holds a single card, so it was rewritten, not appended to.
        ExportVCard(Contact(1))
        Assert.Equal(3, DocumentFiles("*.vcf").Length)
        Assert.Single(File.ReadAllLines(Path.Combine(Documents, "Smith, Ann.vcf")), "BEGIN:VCARD")
    End Sub

    <Fact>
    Public Sub FileAsLineBreaksAndForbiddenCharactersMakeAValidFileName()
        Run("add CompanyName=Acme")
        ' Worked example: a FileAs of two lines with a slash in the first becomes one name, with
        ' an underscore for the slash and ' - ' for the line break.
        Contact(1).FileAs = "Acme/West" & vbCrLf & "Sales"
        ExportVCard(Contact(1))
        Assert.Equal({"Acme_West - Sales.vcf"}, DocumentFiles("*.vcf"))
    End Sub

    <Fact>
    Public Sub ABlankFileAsShowsAMessageAndWritesNoFile()
        Run("add")
        ' A contact added with no fields has a blank FileAs. The message quotes the contact as an
        ' empty name, and no file is written.
        Assert.Equal("VCardConverter.ExportVCard: Error occurred.  FileAs is blank for contact ''", ExportVCard(Contact(1)))
        Assert.Empty(DocumentFiles("*.vcf"))
    End Sub

    <Fact>
    Public Sub AFailedWriteFallsBackToTheFullName()
        Run(Ann)
        ' A 300-character FileAs makes a file name the write cannot use. After the warning, the
        ' card is written under the full name instead.
        Contact(1).FileAs = New String("x"c, 300)
        Assert.StartsWith("VCardConverter.WriteToVCFFile: Warning: Could not write to file", ExportVCard(Contact(1)))
        Assert.Equal({"Ann Smith.vcf"}, DocumentFiles("*.vcf"))
    End Sub

    <Fact>
    Public Sub AUsedUpTrialThrowsToTheCaller()
        Run(Ann)
        UseUpTheTrial()
        ' With the trial used up, ExportVCard throws CTrialException to its caller instead of
        ' showing a dialog, and writes nothing.
        Assert.Throws(Of CTrialException)(Sub() Host.NewCVCard(Engine).ExportVCard(Contact(1), Documents))
        Assert.Empty(DocumentFiles("*.vcf"))
    End Sub

    <Fact>
    Public Sub ExportVCardsWritesTheFolderToContactsVcf()
        AddContactsAndAMail(Ann, "add FirstName=Bob LastName=Jones")
        ' The folder export puts both contacts, and not the mail item, into one Contacts.vcf. A
        ' second export replaces that file without numbering it, unlike the CSV export. The FN
        ' lines follow the folder's order.
        Assert.EndsWith("VCard Converter: Contacts exported:2contact(s) written.", Run("export-vcf " & Documents))
        Run("export-vcf " & Documents)
        Assert.Equal({"Contacts.vcf"}, DocumentFiles("*.vcf"))
        Dim cards = File.ReadAllLines(Path.Combine(Documents, "Contacts.vcf")).Where(Function(l) l.StartsWith("FN:"))
        Assert.Equal({"FN:Ann Smith", "FN:Bob Jones"}, cards)
    End Sub

    <Fact>
    Public Sub ExportVCardsToAnEmptyPathWritesNothingAndReportsNone()
        Run(Ann)
        ' An empty path writes nothing and reports zero contacts.
        Assert.EndsWith("VCard Converter: Contacts exported:0contact(s) written.", Run("export-vcf "))
        Assert.Empty(DocumentFiles("*.vcf"))
    End Sub

    <Fact>
    Public Sub ImportFromFileAddsEachCard()
        ' Card builds 3.0 cards, and two in one file make two contacts. The TEL line typed HOME
        ' and VOICE fills the home number with its space kept, and FileAs is last name, comma,
        ' first name.
        Assert.StartsWith("new: 2, updated: 0", Import(Card("N:Smith;Ann", "ORG:Acme") & Card("N:Jones;Bob", "TEL;TYPE=HOME;VOICE:555 2000")))
        Assert.Equal({"Smith, Ann", "Jones, Bob"}, {Contact(1).FileAs, Contact(2).FileAs})
        Assert.Equal("555 2000", Contact(2).HomeTelephoneNumber)
    End Sub

    <Fact>
    Public Sub MatchingCardsAreMergedAndEachOverwrittenValueReported()
        Dim cards As String = Card("N:Smith;Ann", "ORG:Acme") & Card("N:Jones;Bob", "TEL;TYPE=HOME;VOICE:555 2000")
        Import(cards)
        ' The same cards again match their contacts and change nothing. A changed home number then
        ' updates one contact without adding any.
        Assert.StartsWith("new: 0, updated: 0", Import(cards))
        Assert.StartsWith("new: 0, updated: 1", Import(cards.Replace("555 2000", "555 9999")))
        Assert.Equal(2, Contacts.Items.Count)
        Assert.Equal("555 9999", Contact(2).HomeTelephoneNumber)
        ' The report line is tab-separated and ends with the field, the FileAs and the value that
        ' was overwritten.
        Assert.EndsWith(vbTab & "Overwriting HomeTelephoneNumber for Jones, Bob: 555 2000", File.ReadAllText(DataFolder & "MergeReports.txt").TrimEnd())
    End Sub

    <Fact>
    Public Sub ACardMatchesByItsNamesAndCompanyOrByFileAs()
        Import(Card("N:Smith;Ann", "ORG:Acme") & Card("N:Jones;Bob"))
        ' Worked example: a card with the same names but another company still matches by FileAs
        ' and takes the new company. A new first name under the same last name makes a third
        ' contact.
        Assert.StartsWith("new: 1, updated: 1", Import(Card("N:Smith;Ann", "ORG:Other") & Card("N:Smith;Bob")))
        Assert.Equal({"Other", "Smith, Bob"}, {Contact(1).CompanyName, Contact(3).FileAs})
        ' A card with only names matches the second contact and adds its job title.
        Assert.StartsWith("new: 0, updated: 1", Import(Card("N:Jones;Bob", "TITLE:Chief")))
        Assert.Equal("Chief", Contact(2).JobTitle)
    End Sub

    <Fact>
    Public Sub WithoutOverwriteWantedImportEveryCardIsNew()
        ' Without OverwriteWantedImport no card is matched, so the same card adds a second
        ' contact.
        Run("setting VCardConverter OverwriteWantedImport False")
        Import(Card("N:Smith;Ann"))
        Assert.StartsWith("new: 1, updated: 0", Import(Card("N:Smith;Ann")))
        Assert.Equal(2, Contacts.Items.Count)
    End Sub

    <Fact>
    Public Sub TelephoneLinesGoToTheFieldOfTheirLocationAndType()
        ' One card holds many TEL forms: TYPE= lists, bare 2.1 types, a comma list and a group
        ' prefix before TEL.
        Dim said As String = Import(Card("TEL;TYPE=WORK;VOICE:1", "TEL;WORK;VOICE:2", "TEL;TYPE=WORK;FAX:3", "TEL;TYPE=HOME;FAX:4", "item1.TEL;TYPE=CELL:5",
                    "TEL;TYPE=CAR,VOICE:6", "TEL;ISDN:7", "TEL;PREF:8", "TEL;PAGER:9", "TEL;VOICE;TYPE=HOME:10", "TEL;VOICE:12", "TEL;HOME:13", "TEL;BBS:14"))
        Dim fields() As String = {"BusinessTelephoneNumber", "Business2TelephoneNumber", "BusinessFaxNumber", "HomeFaxNumber", "MobileTelephoneNumber",
                                  "CarTelephoneNumber", "ISDNNumber", "PrimaryTelephoneNumber", "PagerNumber", "HomeTelephoneNumber", "OtherTelephoneNumber"}
        ' The first work voice line fills the business number and the second one the second
        ' business number. Fax lines go by location. CELL, CAR, ISDN, PREF and PAGER each have
        ' their own field. VOICE alone fills the other number. The home number holds 13, from the
        ' later of the two home lines.
        Assert.Equal({"1", "2", "3", "4", "5", "6", "7", "8", "9", "13", "12"}, fields.Select(Function(f) CStr(CallByName(Contact(1), f, CallType.Get))))
        ' A BBS line, which has none of these fields, must not make the import report an error.
        Assert.DoesNotContain("Error", said)
    End Sub

    <Fact>
    Public Sub AddressLinesGoToTheAddressOfTheirType()
        ' ADR parts run: post office box, an unused second part, street, city, region, postal
        ' code, country. A \n inside the home street becomes a line break, and missing trailing
        ' parts leave their fields empty.
        Import(Card("ADR;TYPE=WORK:;;1 Main St;Springfield;IL;62701;USA", "ADR;HOME;ENCODING=QUOTED-PRINTABLE:;;2 Home Rd\nFlat 3;Shelbyville",
                    "ADR;POSTAL;PREF:PO 5;;3 Post Ln;Capital;IL;62000;USA") & Card("ADR;TYPE=PARCEL:;;4 Parcel Way", "ADR:;;5 Plain St;Town") &
               Card("ADR;ENCODING=QUOTED-PRINTABLE:;;6 Coded St;Codeville"))
        Dim first As Outlook.ContactItem = Contact(1)
        Assert.Equal({"1 Main St", "Springfield", "IL", "62701", "USA"}, {first.BusinessAddressStreet, first.BusinessAddressCity, first.BusinessAddressState, first.BusinessAddressPostalCode, first.BusinessAddressCountry})
        Assert.Equal({"2 Home Rd" & vbCrLf & "Flat 3", "Shelbyville", ""}, {first.HomeAddressStreet, first.HomeAddressCity, first.HomeAddressState})
        ' POSTAL fills the mailing address, and its first part becomes the post office box.
        Assert.Equal({"PO 5", "3 Post Ln", "Capital"}, {first.MailingAddressPostOfficeBox, first.MailingAddressStreet, first.MailingAddressCity})
        ' An ADR with no type, whether plain or quoted-printable, fills the business address.
        Assert.Equal({"5 Plain St", "Town"}, {Contact(2).BusinessAddressStreet, Contact(2).BusinessAddressCity})
        Assert.Equal({"6 Coded St", "Codeville"}, {Contact(3).BusinessAddressStreet, Contact(3).BusinessAddressCity})
    End Sub

    <Fact>
    Public Sub NamePartsAndBothDateFormsAreRead()
        ' N's five parts are last name, first name, middle name, title and suffix. An escaped
        ' comma in ORG is kept as a comma, ORG's second part is the department, and ROLE is the
        ' profession.
        Import(Card("N:Smith;Ann;Marie;Dr.;Jr.", "FN:Dr. Ann Smith", "NICKNAME:Annie", "X-SPOUSE:Sam", "ORG:Acme\, Inc;Sales", "ROLE:Engineer", "BDAY:19850307", "ANNIVERSARY:1999-04-12"))
        With Contact(1)
            Assert.Equal({"Smith", "Ann", "Marie", "Dr.", "Jr.", "Dr. Ann Smith", "Annie", "Sam", "Acme, Inc", "Sales", "Engineer"}, {.LastName, .FirstName, .MiddleName, .Title, .Suffix, .FullName, .NickName, .Spouse, .CompanyName, .Department, .Profession})
            ' The birthday in eight compact digits and the anniversary written with dashes are
            ' both read as dates.
            Assert.Equal({#3/7/1985#, #4/12/1999#}, {.Birthday, .Anniversary})
        End With
    End Sub

    <Fact>
    Public Sub QuotedPrintableAndEscapedNotesAreDecoded()
        ' Worked example: the =XX pairs are decoded as UTF-8 bytes and =0D=0A becomes CRLF. A line
        ' ending in = is a soft break, so the next line joins it with nothing between, giving
        ' linetwo. In the plain note, \n is a line break and \, a comma.
        Import(Card("NOTE;ENCODING=QUOTED-PRINTABLE:Caf=C3=A9 line one=0D=0Aline=", "two") & Card("NOTE:first\nsecond\, third"))
        Assert.Equal("Café line one" & vbCrLf & "linetwo", Contact(1).Body)
        Assert.Equal("first" & vbCrLf & "second, third", Contact(2).Body)
    End Sub

    <Fact>
    Public Sub APhotoIsImportedWhereverItStandsAndExportedAgain()
        Dim picture As New Drawing.Bitmap(4, 4)
        Dim stream As New MemoryStream
        picture.Save(stream, Drawing.Imaging.ImageFormat.Png)
        Dim data As String = Convert.ToBase64String(stream.ToArray())
        ' The first photo's base64 is split over a folded line that starts with a space, and TITLE
        ' follows it and must end the photo. The second photo has an empty value, with the data on
        ' the next, unindented line.
        Import(Card("N:Smith;Ann", "PHOTO;ENCODING=b;TYPE=PNG:" & data.Substring(0, 20), " " & data.Substring(20), "TITLE:Chief") & Card("N:Jones;Bob", "PHOTO;ENCODING=BASE64:", data))
        Assert.Equal({True, True}, {Contact(1).HasPicture, Contact(2).HasPicture})
        Assert.Equal("Chief", Contact(1).JobTitle)
        ExportVCard(Contact(1))
        Dim exported() As String = File.ReadAllLines(Path.Combine(Documents, "Smith, Ann.vcf"))
        ' The export writes the base64 on the lines after the PHOTO line. Joined up to the next
        ' property, those lines must give back the same PNG bytes.
        Dim photo As String = String.Concat(exported.SkipWhile(Function(l) Not l.StartsWith("PHOTO")).Skip(1).TakeWhile(Function(l) Not l.Contains(":")))
        Assert.Equal(stream.ToArray(), Convert.FromBase64String(photo))
    End Sub

    <Fact>
    Public Sub TheEncodingSettingPicksHowTheFileIsRead()
        ' With no Encoding setting, the UTF-8 text that Import writes is read intact. With ASCII,
        ' each umlaut's two bytes become two question marks.
        Import(Card("N:Müller;Jürgen"))
        Run("setting ElnetoSoftware Encoding ASCII")
        Import(Card("N:Müller;Jürgen"))
        Assert.Equal({"Müller", "M??ller"}, {Contact(1).LastName, Contact(2).LastName})
    End Sub

    <Fact>
    Public Sub AUsedUpTrialImportsNothing()
        UseUpTheTrial()
        Import(Card("N:Smith;Ann"))
        ' A used-up trial imports no card.
        Assert.Equal(0, Contacts.Items.Count)
    End Sub

    <Fact>
    Public Sub ExportedCardsComeBackWithTheSameFields()
        Run(Ann & " MiddleName=Marie Title=Dr. Suffix=Jr. NickName=Annie Spouse=Sam Profession=Engineer HomeTelephoneNumber=555-2000 MobileTelephoneNumber=555-3000 BusinessFaxNumber=555-4000 PagerNumber=555-5000 OtherTelephoneNumber=555-6000 Business2TelephoneNumber=555-7000 Email2Address=ann2@example.org Email3Address=ann3@example.org HomeAddressStreet=""2 Home Rd"" HomeAddressPostalCode=62565 OtherAddressCity=Capital OtherAddressCountry=USA Anniversary=1999-04-12")
        Dim fields() As String = {"FirstName", "LastName", "MiddleName", "Title", "Suffix", "FullName", "FileAs", "NickName", "Spouse", "CompanyName", "JobTitle", "Profession",
            "BusinessTelephoneNumber", "Business2TelephoneNumber", "HomeTelephoneNumber", "MobileTelephoneNumber", "BusinessFaxNumber", "PagerNumber", "OtherTelephoneNumber",
            "Email1Address", "Email2Address", "Email3Address", "BusinessAddress", "HomeAddress", "Body", "Birthday", "Anniversary", "WebPage", "Categories"}
        ' A backslash and a line break in the notes test the escaping both ways.
        Contact(1).Body = "Saved in C:\notes" & vbCrLf & "Line two"
        Dim original = fields.Select(Function(f) CallByName(Contact(1), f, CallType.Get)).ToArray()
        ' The folder export runs before OlderVersionWanted is set, so Contacts.vcf is a 3.0 file
        ' and the single-contact export is a 2.1 one. Both must restore every field.
        Run("export-vcf " & Documents)
        Run("setting VCardConverter OlderVersionWanted 1")
        ExportVCard(Contact(1))
        For Each exported As String In {"Contacts.vcf", "Smith, Ann.vcf"}
            ' A new engine for each file gives an empty folder each time, so the imported contact
            ' is item 1 and matches nothing.
            Dim other As New Engine(New Outlook.Application)
            other.LoadModule()
            Answer(Sub() Host.Run(other, "import-vcf " & Path.Combine(Documents, exported)))
            Dim imported As Outlook.ContactItem = other.olApp.ActiveExplorer().CurrentFolder.Items(1)
            Assert.Equal(original, fields.Select(Function(f) CallByName(imported, f, CallType.Get)))
        Next
        ' The second line of the single export confirms it was written as 2.1.
        Assert.Equal("VERSION:2.1", File.ReadAllLines(Path.Combine(Documents, "Smith, Ann.vcf"))(1))
    End Sub
End Class
