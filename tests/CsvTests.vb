Imports Microsoft.Office.Interop
Imports VCardConverter.CSVConverterShared

''' <summary>The CSV jobs (C3 ExportToCSV, C5 ImportFromCSVFile) and the rules they rest on.</summary>
Public Class CsvTests
    Inherits Fixture

    ''' <summary>
    ''' Host add command for the test contact. Each Name=Value pair sets that contact property. The
    ''' export test looks for its company and web page in the CSV row.
    ''' </summary>
    Private Const Ann As String = "add FirstName=Ann LastName=Smith CompanyName=Acme BusinessTelephoneNumber=555-1000 Email1Address=ann@example.org WebPage=http://example.org"

    <Fact>
    Public Sub ExportToCSVWritesTheHeaderAndAQuotedRowPerContact()
        ' Two contacts and then a mail item go into the folder. The count of 2 in the summary and
        ' the three lines in the file show that the item which is no contact is passed over.
        AddContactsAndAMail(Ann, "add FirstName=Bob LastName=Jones")
        Assert.EndsWith("VCard Converter: Contacts exported:2contact(s) written.", Run("export-csv " & Documents))
        Dim lines() As String = File.ReadAllLines(Path.Combine(Documents, "Contacts.csv"))
        Assert.Equal(3, lines.Length)
        ' The first line must equal the converter's own header text exactly, so this test follows
        ' any change to its column list.
        Assert.Equal(CSVConvert.ExportHeadersToCSV(), lines(0))
        ' Every value is quoted, empty ones included. An empty column shows as a pair of quotes,
        ' so the positions of later columns stay fixed.
        Assert.StartsWith(""""",""Ann"","""",""Smith"","""",""Acme"",", lines(1))
        ' The web page is the last value of the row.
        Assert.EndsWith(",""http://example.org""", lines(1))
        Assert.StartsWith(""""",""Bob"","""",""Jones"",", lines(2))
    End Sub

    <Fact>
    Public Sub ExistingCsvFilesAreNumberedUnlessOverwriteIsWanted()
        Run(Ann)
        Run("export-csv " & Documents)
        Run("export-csv " & Documents)
        ' The first export writes Contacts.csv, and the second finds it and writes Contacts-1.csv.
        ' DocumentFiles sorts ordinally, and '-' sorts before '.', so the numbered name comes
        ' first.
        Assert.Equal({"Contacts-1.csv", "Contacts.csv"}, DocumentFiles("*.csv"))
        ' With ExportOverwriteWanted set, the third export replaces Contacts.csv instead of adding
        ' Contacts-2.csv, so the count stays at two.
        Run("setting VCardConverter ExportOverwriteWanted True")
        Run("export-csv " & Documents)
        Assert.Equal(2, DocumentFiles("*.csv").Length)
    End Sub

    <Fact>
    Public Sub AUsedUpTrialExportsNoCsv()
        Run(Ann)
        UseUpTheTrial()
        ' Once the trial is used up, the export still reports its summary, with zero written, and
        ' leaves no file.
        Assert.EndsWith("Contacts exported:0contact(s) written.", Run("export-csv " & Documents))
        Assert.Empty(DocumentFiles("*.csv"))
    End Sub

    <Fact>
    Public Sub ImportFromCSVFileMakesAContactOfEachRow()
        ' Header names pick the field for each column. The vbLf right after the counts shows the
        ' host's output ends there, because Run joins it to the dialog texts with one line feed.
        ' FileAs is built as last name, comma, first name.
        Assert.StartsWith("new: 2, updated: 0" & vbLf, Import("First Name,Last Name,E-mail Address,Web Page" & vbCrLf & """Ann"",""Smith"",""ann@example.org"",""http://example.org""" & vbCrLf & """Bob"",""Jones"","""",""""" & vbCrLf, "csv"))
        Assert.Equal({"Smith, Ann", "ann@example.org", "http://example.org"}, {Contact(1).FileAs, Contact(1).Email1Address, Contact(1).WebPage})
        ' The second row's empty quoted values still make a contact; the row is not skipped.
        Assert.Equal("Jones, Bob", Contact(2).FileAs)
    End Sub

    <Fact>
    Public Sub MatchingRowsAreMergedUnlessCsvOverwriteIsNotWanted()
        Dim rows As String = "First Name,Last Name,Business Phone" & vbCrLf & """Ann"",""Smith"",""555-1000""" & vbCrLf
        Import(rows, "csv")
        ' Importing the same row again finds the existing contact, and with no value changed it
        ' counts as neither new nor updated.
        Assert.StartsWith("new: 0, updated: 0", Import(rows, "csv"))
        ' Only a changed value counts as an update: the row with a new number updates the one
        ' contact.
        Assert.StartsWith("new: 0, updated: 1", Import(rows.Replace("555-1000", "555-9999"), "csv"))
        Assert.Equal("555-9999", Contact(1).BusinessTelephoneNumber)
        ' The last line of the merge report names the field and the contact's FileAs, and keeps
        ' the old value that was replaced.
        Assert.EndsWith("Overwriting BusinessTelephoneNumber for Smith, Ann: 555-1000", File.ReadAllText(DataFolder & "MergeReports.txt").TrimEnd())
        ' With CSVOverwriteWantedImport False no row is matched, so the same row adds a second
        ' contact.
        Run("setting VCardConverter CSVOverwriteWantedImport False")
        Assert.StartsWith("new: 1, updated: 0", Import(rows, "csv"))
        Assert.Equal(2, Contacts.Items.Count)
    End Sub

    <Fact>
    Public Sub TheReaderTakesEmptyUnquotedAndDoubledQuoteValuesShortRowsAndAValueAcrossLines()
        ' Five rows test the reader: a quoted value holding a CRLF, empty unquoted values between
        ' commas, a row with one value more than the header, a row of only two values, unquoted
        ' values, and doubled quotes inside quotes.
        Import("First Name,Last Name,Notes,Web Page" & vbCrLf &
               """Ann"",""Smith"",""Line one" & vbCrLf & "Line two"",""http://example.org""" & vbCrLf &
               """Bob"",,""Note"",," & vbCrLf &
               """Cy"",""Short""" & vbCrLf &
               "Dan,Plain,," & vbCrLf &
               "Eve,Quote,""Say """"hi"""""",""x """"y""""""" & vbCrLf, "csv")
        ' Five contacts show that the line break inside quotes did not start a new row.
        Assert.Equal(5, Contacts.Items.Count)
        Assert.Equal({"Ann", "Smith", "Line one" & vbCrLf & "Line two", "http://example.org"}, {Contact(1).FirstName, Contact(1).LastName, Contact(1).Body, Contact(1).WebPage})
        Assert.Equal({"Bob", "", "Note", ""}, {Contact(2).FirstName, Contact(2).LastName, Contact(2).Body, Contact(2).WebPage})
        Assert.Equal({"Cy", "Short"}, {Contact(3).FirstName, Contact(3).LastName})
        Assert.Equal({"Dan", "Plain", ""}, {Contact(4).FirstName, Contact(4).LastName, Contact(4).Body})
        ' Each pair of quotes inside a quoted value reads back as one quote, and the single
        ' closing quote ends the value.
        Assert.Equal({"Eve", "Quote", "Say ""hi""", "x ""y"""}, {Contact(5).FirstName, Contact(5).LastName, Contact(5).Body, Contact(5).WebPage})
    End Sub

    <Fact>
    Public Sub AHeaderWithNoNamesImportsNothing()
        ' The header is one quoted empty name, so no column has a field and the data row makes no
        ' contact.
        Import("""""" & vbCrLf & """Ann""" & vbCrLf, "csv")
        Assert.Equal(0, Contacts.Items.Count)
    End Sub

    <Fact>
    Public Sub AUsedUpTrialImportsNoCsv()
        UseUpTheTrial()
        ' A used-up trial stops the CSV import before any row is added.
        Import("First Name,Last Name" & vbCrLf & """Ann"",""Smith""" & vbCrLf, "csv")
        Assert.Equal(0, Contacts.Items.Count)
    End Sub

    <Fact>
    Public Sub AFolderExportedToCsvComesBackWithTheSameFields()
        ' The source contact gets a wide set of fields, including a birthday, categories and both
        ' business and home address parts.
        Run(Ann & " MiddleName=Marie Title=Dr. Suffix=Jr. Department=Sales JobTitle=Manager HomeTelephoneNumber=555-2000 MobileTelephoneNumber=555-3000 Email2Address=ann2@example.org BusinessAddressStreet=""1 Main St"" BusinessAddressCity=Springfield HomeAddressCountry=USA Birthday=1985-03-07 Spouse=Sam Profession=Engineer Categories=Friends")
        Contact(1).Body = "Line one" & vbCrLf & "He said ""hi"""
        ' The notes and the street get a CRLF, a quote and a backslash. The writer has to quote
        ' these characters so the reader can restore them.
        Contact(1).BusinessAddressStreet = "1 Main St" & vbCrLf & "Bldg 4\North"
        Dim fields() As String = {"FirstName", "LastName", "MiddleName", "Title", "Suffix", "FullName", "FileAs", "CompanyName", "Department", "JobTitle", "Profession", "Spouse",
            "BusinessTelephoneNumber", "HomeTelephoneNumber", "MobileTelephoneNumber", "Email1Address", "Email2Address", "BusinessAddress", "HomeAddress", "Body", "Birthday", "Anniversary", "Categories", "WebPage"}
        ' Values are read through CallByName before the export, so derived ones such as FullName,
        ' FileAs and the whole BusinessAddress are compared too.
        Dim original = fields.Select(Function(f) CallByName(Contact(1), f, CallType.Get)).ToArray()
        Run("export-csv " & Documents)
        ' A second engine on a new application has an empty folder, so the imported contact is its
        ' first item and cannot merge into the source. Answer is used here because Run always
        ' drives the fixture's own engine.
        Dim other As New Engine(New Outlook.Application)
        other.LoadModule()
        Answer(Sub() Host.Run(other, "import-csv " & Path.Combine(Documents, "Contacts.csv")))
        Dim imported As Outlook.ContactItem = other.olApp.ActiveExplorer().CurrentFolder.Items(1)
        Assert.Equal(original, fields.Select(Function(f) CallByName(imported, f, CallType.Get)))
    End Sub
End Class
