' Converts contact data in both directions between a late-bound contact object and a DataRow whose
' columns are a fixed set of CSV header names. The Export...ToCSV instance methods each read one
' group of contact properties and write them into a row made by GetCSVHeadersDataTable. Every
' value is wrapped in double quotes with inner quotes doubled, and line breaks in streets, PO
' boxes and the Home and Other countries are escaped as \n. These methods write disjoint columns
' and return the same row, so the order of calls does not change the result. The shared
' GenerateOutlookContact copies non-blank cells back onto a contact and decodes those markers.
' Errors are caught and shown in message boxes, not thrown.
Option Compare Text
Option Explicit On
Imports ElnetoShared

Namespace CSVConverterShared

''' <summary>
''' CSV Convert
''' </summary>
Public Class CSVConvert

#Region "Global CSV Functions"

    ''' <summary>
    ''' Returns the header line as one comma-separated string of unquoted names with no line break
    ''' at the end. It holds the same 93 names, in the same order, as the columns of
    ''' GetCSVHeadersDataTable, so a header written from here lines up with values taken from such a
    ''' row. Adding, removing or renaming a column means changing both lists together. No name
    ''' contains a comma, which is why the names can go out without quotes even though some contain
    ''' an apostrophe or a slash.
    ''' </summary>
    Public Shared Function ExportHeadersToCSV() As String
        Dim ExportHeaders As String = ""

        ExportHeaders = "Title,First Name,Middle Name,Last Name,Suffix,Company,Department," & _
            "Job Title,Business Street,Business Street 2,Business Street 3,Business City,Business State,Business Postal Code," & _
            "Business Country/Region,Home Street,Home Street 2,Home Street 3,Home City,Home State,Home Postal Code,Home Country/Region," & _
            "Other Street,Other Street 2,Other Street 3,Other City,Other State,Other Postal Code,Other Country/Region," & _
            "Assistant's Phone,Business Fax,Business Phone,Business Phone 2,Callback,Car Phone,Company Main Phone,Home Fax," & _
            "Home Phone,Home Phone 2,ISDN,Mobile Phone,Other Fax,Other Phone,Other Phone 2,Pager,Primary Phone,Radio Phone," & _
            "TTY/TDD Phone,Telex,Account,Anniversary,Assistant's Name,Billing Information,Birthday,Business Address PO Box," & _
            "Categories,Children,Directory Server,E-mail Address,E-mail Type,E-mail Display Name,E-mail 2 Address,E-mail 2 Type," & _
            "E-mail 2 Display Name,E-mail 3 Address,E-mail 3 Type,E-mail 3 Display Name,Gender,Government ID Number,Hobby," & _
            "Home Address PO Box,Initials,Internet Free Busy,Keywords,Language,Location,Manager's Name,Mileage,Notes,Office Location," & _
            "Organizational ID Number,Other Address PO Box,Priority,Public,Profession,Referred By,Sensitivity,Spouse,User 1,User 2," & _
            "User 3,User 4,Web Page"

        Return ExportHeaders


    End Function

    ''' <summary>
    ''' Builds a new, empty table on every call, with one column per CSV header and no rows.
    ''' Columns.Add with only a name gives a String column with no default value. A new row
    ''' therefore holds DBNull in every column until an export method writes it. The names are the
    ''' keys that every export and import method indexes by. A name that differs by even one
    ''' character makes the indexer throw, and the export methods then catch that error and show it.
    ''' </summary>
    Public Shared Function GetCSVHeadersDataTable() As System.Data.DataTable
        'add coulumns to the table
        Dim dtf = New System.Data.DataTable
        ' Several columns are never written by any export method in this class: the Street 2 and
        ' Street 3 columns, the Phone 2 columns, Telex, Billing Information, Children, Directory
        ' Server, Government ID Number, Hobby, Keywords, Language, Location, Mileage,
        ' Organizational ID Number, Priority, Public, Referred By and User 1 to User 4. These stay
        ' DBNull unless the caller fills them.
        dtf.Columns.Add("Title")
        dtf.Columns.Add("First Name")
        dtf.Columns.Add("Middle Name")
        dtf.Columns.Add("Last Name")
        dtf.Columns.Add("Suffix")
        dtf.Columns.Add("Company")
        dtf.Columns.Add("Department")
        dtf.Columns.Add("Job Title")
        dtf.Columns.Add("Business Street")
        dtf.Columns.Add("Business Street 2")
        dtf.Columns.Add("Business Street 3")
        dtf.Columns.Add("Business City")
        dtf.Columns.Add("Business State")
        dtf.Columns.Add("Business Postal Code")
        dtf.Columns.Add("Business Country/Region")
        dtf.Columns.Add("Home Street")
        dtf.Columns.Add("Home Street 2")
        dtf.Columns.Add("Home Street 3")
        dtf.Columns.Add("Home City")
        dtf.Columns.Add("Home State")
        dtf.Columns.Add("Home Postal Code")
        dtf.Columns.Add("Home Country/Region")
        dtf.Columns.Add("Other Street")
        dtf.Columns.Add("Other Street 2")
        dtf.Columns.Add("Other Street 3")
        dtf.Columns.Add("Other City")
        dtf.Columns.Add("Other State")
        dtf.Columns.Add("Other Postal Code")
        dtf.Columns.Add("Other Country/Region")
        dtf.Columns.Add("Assistant's Phone")
        dtf.Columns.Add("Business Fax")
        dtf.Columns.Add("Business Phone")
        dtf.Columns.Add("Business Phone 2")
        dtf.Columns.Add("Callback")
        dtf.Columns.Add("Car Phone")
        dtf.Columns.Add("Company Main Phone")
        dtf.Columns.Add("Home Fax")
        dtf.Columns.Add("Home Phone")
        dtf.Columns.Add("Home Phone 2")
        dtf.Columns.Add("ISDN")
        dtf.Columns.Add("Mobile Phone")
        dtf.Columns.Add("Other Fax")
        dtf.Columns.Add("Other Phone")
        dtf.Columns.Add("Other Phone 2")
        dtf.Columns.Add("Pager")
        dtf.Columns.Add("Primary Phone")
        dtf.Columns.Add("Radio Phone")
        dtf.Columns.Add("TTY/TDD Phone")
        dtf.Columns.Add("Telex")
        dtf.Columns.Add("Account")
        dtf.Columns.Add("Anniversary")
        dtf.Columns.Add("Assistant's Name")
        dtf.Columns.Add("Billing Information")
        dtf.Columns.Add("Birthday")
        dtf.Columns.Add("Business Address PO Box")
        dtf.Columns.Add("Categories")
        dtf.Columns.Add("Children")
        dtf.Columns.Add("Directory Server")
        dtf.Columns.Add("E-mail Address")
        dtf.Columns.Add("E-mail Type")
        dtf.Columns.Add("E-mail Display Name")
        dtf.Columns.Add("E-mail 2 Address")
        dtf.Columns.Add("E-mail 2 Type")
        dtf.Columns.Add("E-mail 2 Display Name")
        dtf.Columns.Add("E-mail 3 Address")
        dtf.Columns.Add("E-mail 3 Type")
        dtf.Columns.Add("E-mail 3 Display Name")
        dtf.Columns.Add("Gender")
        dtf.Columns.Add("Government ID Number")
        dtf.Columns.Add("Hobby")
        dtf.Columns.Add("Home Address PO Box")
        dtf.Columns.Add("Initials")
        dtf.Columns.Add("Internet Free Busy")
        dtf.Columns.Add("Keywords")
        dtf.Columns.Add("Language")
        dtf.Columns.Add("Location")
        dtf.Columns.Add("Manager's Name")
        dtf.Columns.Add("Mileage")
        dtf.Columns.Add("Notes")
        dtf.Columns.Add("Office Location")
        dtf.Columns.Add("Organizational ID Number")
        dtf.Columns.Add("Other Address PO Box")
        dtf.Columns.Add("Priority")
        dtf.Columns.Add("Public")
        dtf.Columns.Add("Profession")
        dtf.Columns.Add("Referred By")
        dtf.Columns.Add("Sensitivity")
        dtf.Columns.Add("Spouse")
        dtf.Columns.Add("User 1")
        dtf.Columns.Add("User 2")
        dtf.Columns.Add("User 3")
        dtf.Columns.Add("User 4")
        dtf.Columns.Add("Web Page")

        ' The caller owns the table; nothing here keeps a reference to it.
        Return dtf
    End Function

#End Region

#Region "ADR Functions"

    ' ADR;TYPE=WORK;CHARSET=us-ascii:;===0D=0AIN Office;===0D=0ABurg;===0D=0AGermany
    Public Function ExportADRToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Fills the PO box, street, city, state, postal code and country columns for the business,
        ' home and other addresses. The row is passed ByVal, but DataRow is a reference type, so
        ' the writes land in the caller's row, and the returned value is that same row. The
        ' contact is late-bound, so a property missing on the object shows up only at run time, as
        ' an exception caught below.
        Dim Str As String

        Try
            ' The whole group hangs on the combined address, not on its parts. If BusinessAddress
            ' is empty, all six business columns get an empty quoted field even when a part such
            ' as the city holds text. Len of a Nothing string is 0, so a missing address takes the
            ' same branch as an empty one.
            If Len(contact.BusinessAddress) > 0 Then

                'BusinessAddressPostOfficeBox()
                drContacts("Business Address PO Box") = Chr(34) & DoubleQuotes(EncodeQuotedEncoding(contact.BusinessAddressPostOfficeBox)) & Chr(34)

                'BusinessAddressStreet()
                drContacts("Business Street") = Chr(34) & DoubleQuotes(EncodeQuotedEncoding(contact.BusinessAddressStreet)) & Chr(34)

                'BusinessAddressCity()
                drContacts("Business City") = Chr(34) & DoubleQuotes(Convert.ToString(contact.BusinessAddressCity)) & Chr(34)

                'BusinessAddressState()
                drContacts("Business State") = Chr(34) & DoubleQuotes(Convert.ToString(contact.BusinessAddressState)) & Chr(34)

                'BusinessAddressPostalCode()
                drContacts("Business Postal Code") = Chr(34) & DoubleQuotes(Convert.ToString(contact.BusinessAddressPostalCode)) & Chr(34)

                'BusinessAddressCountry()
                drContacts("Business Country/Region") = Chr(34) & DoubleQuotes(Convert.ToString(contact.BusinessAddressCountry)) & Chr(34)

            Else
                ' An empty address writes two quote characters, which is an empty quoted field,
                ' not DBNull. After this method every one of the eighteen address columns it
                ' handles holds a value.
                drContacts("Business Address PO Box") = Chr(34) & Chr(34)
                drContacts("Business Street") = Chr(34) & Chr(34)
                drContacts("Business City") = Chr(34) & Chr(34)
                drContacts("Business State") = Chr(34) & Chr(34)
                drContacts("Business Postal Code") = Chr(34) & Chr(34)
                drContacts("Business Country/Region") = Chr(34) & Chr(34)
            End If


            'HomeAddress() As String
            If Len(contact.HomeAddress) > 0 Then

                'HomeAddressPostOfficeBox()
                drContacts("Home Address PO Box") = Chr(34) & DoubleQuotes(EncodeQuotedEncoding(contact.HomeAddressPostOfficeBox)) & Chr(34)

                'HomeAddressStreet()
                drContacts("Home Street") = Chr(34) & DoubleQuotes(EncodeQuotedEncoding(contact.HomeAddressStreet)) & Chr(34)

                'HomeAddressCity()
                drContacts("Home City") = Chr(34) & DoubleQuotes(Convert.ToString(contact.HomeAddressCity)) & Chr(34)

                'HomeAddressState()
                drContacts("Home State") = Chr(34) & DoubleQuotes(Convert.ToString(contact.HomeAddressState)) & Chr(34)

                'HomeAddressPostalCode()
                drContacts("Home Postal Code") = Chr(34) & DoubleQuotes(Convert.ToString(contact.HomeAddressPostalCode)) & Chr(34)

                'HomeAddressCountry()
                drContacts("Home Country/Region") = Chr(34) & DoubleQuotes(EncodeQuotedEncoding(contact.HomeAddressCountry)) & Chr(34)
            Else
                drContacts("Home Address PO Box") = Chr(34) & Chr(34)
                drContacts("Home Street") = Chr(34) & Chr(34)
                drContacts("Home City") = Chr(34) & Chr(34)
                drContacts("Home State") = Chr(34) & Chr(34)
                drContacts("Home Postal Code") = Chr(34) & Chr(34)
                drContacts("Home Country/Region") = Chr(34) & Chr(34)
            End If


            'OtherAddress() As String
            If Len(contact.OtherAddress) > 0 Then

                'OtherAddressPostOfficeBox()
                drContacts("Other Address PO Box") = Chr(34) & DoubleQuotes(EncodeQuotedEncoding(contact.OtherAddressPostOfficeBox)) & Chr(34)

                'OtherAddressStreet()
                drContacts("Other Street") = Chr(34) & DoubleQuotes(EncodeQuotedEncoding(contact.OtherAddressStreet)) & Chr(34)

                'OtherAddressCity()
                drContacts("Other City") = Chr(34) & DoubleQuotes(Convert.ToString(contact.OtherAddressCity)) & Chr(34)

                'OtherAddressState()
                drContacts("Other State") = Chr(34) & DoubleQuotes(Convert.ToString(contact.OtherAddressState)) & Chr(34)

                'OtherAddressPostalCode()
                drContacts("Other Postal Code") = Chr(34) & DoubleQuotes(Convert.ToString(contact.OtherAddressPostalCode)) & Chr(34)

                'OtherAddressCountry()
                drContacts("Other Country/Region") = Chr(34) & DoubleQuotes(EncodeQuotedEncoding(contact.OtherAddressCountry)) & Chr(34)
            Else
                drContacts("Other Address PO Box") = Chr(34) & Chr(34)
                drContacts("Other Street") = Chr(34) & Chr(34)
                drContacts("Other City") = Chr(34) & Chr(34)
                drContacts("Other State") = Chr(34) & Chr(34)
                drContacts("Other Postal Code") = Chr(34) & Chr(34)
                drContacts("Other Country/Region") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            ' Inside a Catch, VB also fills the Err object, so Err.Description carries the same
            ' failure as ex. Columns written before the failing step keep their new values.
            ' Columns after it keep whatever the row held before, DBNull for a fresh row.
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportADRToCSV")
            ' This second message reads FullNameAndCompany from the same late-bound contact. It
            ' only succeeds when the object has that member.
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportADRToCSV")
        End Try

        ' The row is returned on success and on failure alike. A failure therefore shows only
        ' through the message boxes, never through the return value.
        Return drContacts
    End Function

#End Region

#Region "Details Functions"

    'NoteCategories
    Public Function ExportDetailsToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Fills seven columns, each on its own length test: Office Location, Manager's Name,
        ' Assistant's Name, Anniversary, Internet Free Busy, Spouse and Gender. An empty property
        ' writes an empty quoted field, so no column handled here is left as DBNull after a
        ' successful call.
        Dim Str As String

        Try


            'OfficeLocation
            If Len(contact.OfficeLocation) > 0 Then
                drContacts("Office Location") = Chr(34) & DoubleQuotes(Convert.ToString(contact.OfficeLocation)) & Chr(34)
            Else
                drContacts("Office Location") = Chr(34) & Chr(34)
            End If


            'ManagerName
            'Contact Name: Manager's Name
            If Len(contact.ManagerName) > 0 Then
                drContacts("Manager's Name") = Chr(34) & DoubleQuotes(Convert.ToString(contact.ManagerName)) & Chr(34)
            Else
                drContacts("Manager's Name") = Chr(34) & Chr(34)
            End If

            'AssistantName
            If Len(contact.AssistantName) > 0 Then
                drContacts("Assistant's Name") = Chr(34) & DoubleQuotes(Convert.ToString(contact.AssistantName)) & Chr(34)
            Else
                drContacts("Assistant's Name") = Chr(34) & Chr(34)
            End If

            'Anniversary
            If Len(contact.Anniversary) > 0 Then
                ' Anniversary is written as whatever text Convert.ToString gives for the property,
                ' with no date check. ExportBDayToCSV checks its value with IsDate. If the
                ' property holds a Date, the text follows the current culture's date format.
                drContacts("Anniversary") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Anniversary)) & Chr(34)
            Else
                drContacts("Anniversary") = Chr(34) & Chr(34)
            End If

            'InternetFreeBusyAddress
            If Len(contact.InternetFreeBusyAddress) > 0 Then
                drContacts("Internet Free Busy") = Chr(34) & DoubleQuotes(Convert.ToString(contact.InternetFreeBusyAddress)) & Chr(34)
            Else
                drContacts("Internet Free Busy") = Chr(34) & Chr(34)
            End If

            'Spouse
            If Len(contact.Spouse) > 0 Then
                drContacts("Spouse") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Spouse)) & Chr(34)
            Else
                drContacts("Spouse") = Chr(34) & Chr(34)
            End If

            'Gender
            If Len(contact.Gender) > 0 Then
                ' Gender is written as the text form of whatever the property returns, for example
                ' an enumeration or a number. No mapping to a label is done here.
                drContacts("Gender") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Gender)) & Chr(34)
            Else
                drContacts("Gender") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportDetailsToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportDetailsToCSV")
        End Try

        Return drContacts
    End Function

#End Region

#Region "N Functions"

    ' CSV Header
    '"Title","First Name","Middle Name","Last Name","Suffix","Company",...
    Public Function ExportNToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Writes the name parts and the initials without any length test. Convert.ToString turns
        ' Nothing into an empty string, so an empty name part still ends up as an empty quoted
        ' field. The result therefore matches what the other methods write in their empty branch.
        Dim Str As String

        Try
            ' The property is spelled title in lowercase. VB late binding looks up member names
            ' without regard to case, so this still reaches the contact's Title member.
            ' GenerateOutlookContact uses the same spelling.
            drContacts("Title") = Chr(34) & DoubleQuotes(Convert.ToString(contact.title)) & Chr(34)
            drContacts("First Name") = Chr(34) & DoubleQuotes(Convert.ToString(contact.FirstName)) & Chr(34)
            drContacts("Middle Name") = Chr(34) & DoubleQuotes(Convert.ToString(contact.MiddleName)) & Chr(34)
            drContacts("Last Name") = Chr(34) & DoubleQuotes(Convert.ToString(contact.LastName)) & Chr(34)
            drContacts("Suffix") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Suffix)) & Chr(34)
            drContacts("Initials") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Initials)) & Chr(34)

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportNTOCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportNToCSV")
        End Try

        Return drContacts
    End Function


#End Region


#Region "Org Functions"

    Public Function ExportOrgToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Writes only the Company column, from CompanyName; the Department column is filled by
        ' ExportDepartmentToCSV.
        Dim Str As String

        Try
            '/Company()
            If Len(contact.CompanyName) > 0 Then
                drContacts("Company") = Chr(34) & DoubleQuotes(Convert.ToString(contact.CompanyName)) & Chr(34)
            Else
                drContacts("Company") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportOrgToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportOrgToCSV")
        End Try

        Return drContacts
    End Function

#End Region

#Region "Title Functions"

    ' TITLE;ENCODING=us ascii:Packaging Specialist - Financial Handling
    Public Function ExportTitleToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Writes the Job Title column from JobTitle. An empty or Nothing title writes an empty
        ' quoted field.
        Dim Str As String

        Try
            If Len(contact.JobTitle) > 0 Then
                drContacts("Job Title") = Chr(34) & DoubleQuotes(Convert.ToString(contact.JobTitle)) & Chr(34)
            Else
                drContacts("Job Title") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportTitleToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportTitleToCSV")
        End Try

        Return drContacts

    End Function

#End Region

#Region "Role Functions"

    ' ROLE:BUDO=20=20FIT=20=20=20=20TICS=
    Public Function ExportRoleToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Writes the Profession column from the contact's Profession property; no other column is
        ' touched.
        Dim Str As String

        Try
            If Len(contact.Profession) > 0 Then
                drContacts("Profession") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Profession)) & Chr(34)
            Else
                drContacts("Profession") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportRoleTOCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportRoleToCSV")
        End Try

        Return drContacts
    End Function

#End Region

#Region "Department Functions"

    ' Department()
    Public Function ExportDepartmentToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Writes the Department column from Department, using the same empty-field rule as the
        ' other single-column methods.
        Dim Str As String

        Try
            If Len(contact.Department) > 0 Then
                drContacts("Department") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Department)) & Chr(34)
            Else
                drContacts("Department") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportDepartmentTOCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportDepartmentToCSV")
        End Try

        Return drContacts
    End Function

#End Region

#Region "Telephone Functions"

    Public Function ExportTELToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Fills seventeen columns, each with its own length test: sixteen telephone and fax
        ' numbers plus Account. Business Phone 2, Home Phone 2, Other Phone 2 and Telex are not
        ' written here. None of the numbers is reformatted; each is written as the property's text
        ' with only its quotes doubled.
        Dim Str As String

        Try
            ' BusinessTelephoneNumber() As String
            If Len(contact.BusinessTelephoneNumber) > 0 Then
                drContacts("Business Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.BusinessTelephoneNumber)) & Chr(34)
            Else
                drContacts("Business Phone") = Chr(34) & Chr(34)
            End If

            ' BusinessFaxNumber() As String
            If Len(contact.BusinessFaxNumber) > 0 Then
                drContacts("Business Fax") = Chr(34) & DoubleQuotes(Convert.ToString(contact.BusinessFaxNumber)) & Chr(34)
            Else
                drContacts("Business Fax") = Chr(34) & Chr(34)
            End If


            ' HomeTelephoneNumber() As String
            If Len(contact.HomeTelephoneNumber) > 0 Then
                drContacts("Home Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.HomeTelephoneNumber)) & Chr(34)
            Else
                drContacts("Home Phone") = Chr(34) & Chr(34)
            End If

            ' HomeFaxNumber() As String
            If Len(contact.HomeFaxNumber) > 0 Then
                drContacts("Home Fax") = Chr(34) & DoubleQuotes(Convert.ToString(contact.HomeFaxNumber)) & Chr(34)
            Else
                drContacts("Home Fax") = Chr(34) & Chr(34)
            End If

            ' OtherTelephoneNumber() As String
            If Len(contact.OtherTelephoneNumber) > 0 Then
                drContacts("Other Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.OtherTelephoneNumber)) & Chr(34)
            Else
                drContacts("Other Phone") = Chr(34) & Chr(34)
            End If

            'Contact Name: Other Fax
            'Outlook Field Name: OTHERFAX
            'vCard Name: OTHER;FAX
            ' OtherFaxNumber() As String
            If Len(contact.OtherFaxNumber) > 0 Then
                drContacts("Other Fax") = Chr(34) & DoubleQuotes(Convert.ToString(contact.OtherFaxNumber)) & Chr(34)
            Else
                drContacts("Other Fax") = Chr(34) & Chr(34)
            End If

            ' Contact Name: Mobile Phone
            ' VCard Name: CELL
            ' System.Data.DataRow: Mobile Phone
            ' MobileTelephoneNumber()
            If Len(contact.MobileTelephoneNumber) > 0 Then
                ' Mobile Phone is read from MobileTelephoneNumber; the column name and the
                ' property name differ, so both must be kept in step when either changes.
                drContacts("Mobile Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.MobileTelephoneNumber)) & Chr(34)
            Else
                drContacts("Mobile Phone") = Chr(34) & Chr(34)
            End If

            'PagerNumber() As String
            If Len(contact.PagerNumber) > 0 Then
                drContacts("Pager") = Chr(34) & DoubleQuotes(Convert.ToString(contact.PagerNumber)) & Chr(34)
            Else
                drContacts("Pager") = Chr(34) & Chr(34)
            End If

            'AssistentTelephoneNumber() As String
            If Len(contact.AssistantTelephoneNumber) > 0 Then
                drContacts("Assistant's Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.AssistantTelephoneNumber)) & Chr(34)
            Else
                drContacts("Assistant's Phone") = Chr(34) & Chr(34)
            End If


            ' CallbackTelephoneNumber() As String
            If Len(contact.CallbackTelephoneNumber) > 0 Then
                drContacts("Callback") = Chr(34) & DoubleQuotes(Convert.ToString(contact.CallbackTelephoneNumber)) & Chr(34)
            Else
                drContacts("Callback") = Chr(34) & Chr(34)
            End If

            'CarTelephoneNumber() As String
            If Len(contact.CarTelephoneNumber) > 0 Then
                drContacts("Car Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.CarTelephoneNumber)) & Chr(34)
            Else
                drContacts("Car Phone") = Chr(34) & Chr(34)
            End If

            ' CompanyMainTelephoneNumber() As String
            If Len(contact.CompanyMainTelephoneNumber) > 0 Then
                drContacts("Company Main Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.CompanyMainTelephoneNumber)) & Chr(34)
            Else
                drContacts("Company Main Phone") = Chr(34) & Chr(34)
            End If

            'ISDNNumber() As String
            If Len(contact.ISDNNumber) > 0 Then
                drContacts("ISDN") = Chr(34) & DoubleQuotes(Convert.ToString(contact.ISDNNumber)) & Chr(34)
            Else
                drContacts("ISDN") = Chr(34) & Chr(34)
            End If


            'RadioTelephoneNumber() As String
            If Len(contact.RadioTelephoneNumber) > 0 Then
                drContacts("Radio Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.RadioTelephoneNumber)) & Chr(34)
            Else
                drContacts("Radio Phone") = Chr(34) & Chr(34)
            End If


            ' PrimaryTelephoneNumber() As String
            If Len(contact.PrimaryTelephoneNumber) > 0 Then
                drContacts("Primary Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.PrimaryTelephoneNumber)) & Chr(34)
            Else
                drContacts("Primary Phone") = Chr(34) & Chr(34)
            End If

            'TtyTddTelephoneNumber() As String
            If Len(contact.TTYTDDTelephoneNumber) > 0 Then
                drContacts("TTY/TDD Phone") = Chr(34) & DoubleQuotes(Convert.ToString(contact.TTYTDDTelephoneNumber)) & Chr(34)
            Else
                drContacts("TTY/TDD Phone") = Chr(34) & Chr(34)
            End If

            ' TELEX
            'Contact Name: Account
            'Outlook Field Name: ACCOUNT
            'vCard Name: TELEX
            If Len(contact.Account) > 0 Then
                ' Account is filled in this telephone method, and the Telex column is left
                ' untouched. GenerateOutlookContact still reads a Telex column into TelexNumber
                ' when a row has one.
                drContacts("Account") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Account)) & Chr(34)
            Else
                drContacts("Account") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportTELToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportTELToCSV")
        End Try

        Return drContacts
    End Function

#End Region

#Region "Note Functions"

    ' NOTE;ENCODING=us ascii:ICAL=20Data:=0D=0ASeries=20All
    Public Function ExportNoteToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Copies the contact's Body into the Notes column. Unlike the streets, the note is not
        ' passed through EncodeQuotedEncoding. Its line breaks stay as real CR/LF characters
        ' inside the quoted field, and GenerateOutlookContact copies Notes back without decoding.
        Dim Str As String

        Try
            'Note()
            If Len(contact.Body) > 0 Then
                drContacts("Notes") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Body)) & Chr(34)
            Else
                drContacts("Notes") = Chr(34) & Chr(34)
            End If


        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportNoteToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportNoteToCSV")
        End Try

        Return drContacts
    End Function

#End Region

#Region "Email Functions"

    ' "E-mail Address","E-mail Type","E-mail Display Name","E-mail 2 Address", ...
    Public Function ExportEmailToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Handles the three e-mail slots the same way: each slot is gated on its own address.
        Dim Str As String

        Try
            ' Email1Address()
            If Len(contact.Email1Address) > 0 Then
                ' The type and display name are written only together with a non-empty address. A
                ' display name whose address is empty is dropped, and all three columns of that
                ' slot get empty quoted fields.
                drContacts("E-mail Address") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Email1Address)) & Chr(34)
                drContacts("E-mail Type") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Email1AddressType)) & Chr(34)
                drContacts("E-mail Display Name") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Email1DisplayName)) & Chr(34)
            Else
                drContacts("E-mail Address") = Chr(34) & Chr(34)
                drContacts("E-mail Type") = Chr(34) & Chr(34)
                drContacts("E-mail Display Name") = Chr(34) & Chr(34)
            End If

            ' Email2Address()
            If Len(contact.Email2Address) > 0 Then
                ' The second slot is gated on Email2Address alone, so it is filled even when the
                ' first slot is empty. The slots are not shifted to close gaps.
                drContacts("E-mail 2 Address") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Email2Address)) & Chr(34)
                drContacts("E-mail 2 Type") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Email2AddressType)) & Chr(34)
                drContacts("E-mail 2 Display Name") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Email2DisplayName)) & Chr(34)
            Else
                drContacts("E-mail 2 Address") = Chr(34) & Chr(34)
                drContacts("E-mail 2 Type") = Chr(34) & Chr(34)
                drContacts("E-mail 2 Display Name") = Chr(34) & Chr(34)
            End If

            ' Email3Address() 
            If Len(contact.Email3Address) > 0 Then
                drContacts("E-mail 3 Address") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Email3Address)) & Chr(34)
                drContacts("E-mail 3 Type") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Email3AddressType)) & Chr(34)
                drContacts("E-mail 3 Display Name") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Email3DisplayName)) & Chr(34)
            Else
                drContacts("E-mail 3 Address") = Chr(34) & Chr(34)
                drContacts("E-mail 3 Type") = Chr(34) & Chr(34)
                drContacts("E-mail 3 Display Name") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportEmailToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportEmailToCSV")
        End Try

        Return drContacts
    End Function

#End Region

#Region "Categories Functions"

    Public Function ExportCategoriesToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Writes the Categories column from the contact's text as it stands. Any separators
        ' already inside that text stay part of the one quoted field.
        Dim Str As String

        Try
            'Categories
            If Len(contact.Categories) > 0 Then
                drContacts("Categories") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Categories)) & Chr(34)
            Else
                drContacts("Categories") = Chr(34) & Chr(34)
            End If


        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportCategoriesToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportCategoriesToCSV")
        End Try


        Return drContacts
    End Function

#End Region


#Region "Class Functions"

    Public Function ExportClassToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Writes only the Sensitivity column.
        Dim Str As String

        Try
            ' Class
            ' Sensitivity
            If Len(contact.Class) > 0 Then
                ' Whether a value is written depends on Class, but the value written is
                ' Sensitivity. When Class is empty, the column gets an empty quoted field whatever
                ' Sensitivity holds.
                drContacts("Sensitivity") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Sensitivity)) & Chr(34)
            Else
                drContacts("Sensitivity") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportClassToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportCalssToCSV")
        End Try

        Return drContacts
    End Function

#End Region

#Region "URL Functions"

    ' URL;ENCODING=us=20ascii:columbia.edu
    Public Function ExportURLToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Writes the Web Page column from WebPage, with quotes doubled but no other escaping of
        ' the address text.
        Dim Str As String

        Try
            'URL()
            'WebPage()
            If Len(contact.WebPage) > 0 Then
                drContacts("Web Page") = Chr(34) & DoubleQuotes(Convert.ToString(contact.WebPage)) & Chr(34)
            Else
                drContacts("Web Page") = Chr(34) & Chr(34)
            End If


        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportURLToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportURLToCSV")
        End Try

        Return drContacts
    End Function

#End Region

#Region "BDAY Functions"

    ' BDAY:1965-10-26
    Public Function ExportBDayToCSV(ByRef contact As Object, ByVal drContacts As System.Data.DataRow) As System.Data.DataRow
        ' Writes the Birthday column. Unlike the other single-column methods, it has three
        ' outcomes instead of two.
        Dim Str As String

        Try
            'BDAY()
            'Birthday()
            If Len(contact.Birthday) > 0 Then
                ' A non-empty birthday that IsDate rejects matches neither branch, so the Birthday
                ' cell keeps its earlier value, which is DBNull on a fresh row. An empty birthday
                ' writes an empty quoted field. Only a value IsDate accepts is written.
                If IsDate(contact.Birthday) Then
                    ' If the property holds a Date, Convert.ToString formats it with the current
                    ' culture. The text in the CSV therefore depends on the machine's regional
                    ' settings.
                    drContacts("Birthday") = Chr(34) & DoubleQuotes(Convert.ToString(contact.Birthday)) & Chr(34)
                End If
            Else
                drContacts("Birthday") = Chr(34) & Chr(34)
            End If

        Catch ex As Exception
            Str = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(Str, MsgBoxResult.Ok, "VCardConverter.ExportBDayToCSV")
            CYSUtil.YSUtil_MsgBox("Error after processing: " & ex.GetBaseException.ToString & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportBDayToCSV")
        End Try

        Return drContacts
    End Function

#End Region

    ''' <summary>
    ''' Shared, so it needs no instance, unlike the export methods. It copies cells from one row
    ''' onto an existing late-bound contact object, which the caller creates and saves. It returns
    ''' True only when every step has run. On False, the assignments made before the failure remain
    ''' on the contact.
    ''' </summary>
    Public Shared Function GenerateOutlookContact(ByVal drContact As System.Data.DataRow, ByRef oContact As Object) As Boolean
        Dim bResult As Boolean = False
        ' A progress marker that only appears in the error message. The values rise but are not
        ' consecutive; they jump from 26 to 40. A message showing 8 means the failure came after
        ' the marker was set to 8 and before it became 10, that is, in the Business City, State or
        ' Postal Code step.
        Dim iLastLine As Integer = 2

        Try
            ' Every field below follows the same rule. It is copied only when the table has that
            ' column and the cell's trimmed text is non-empty. A missing column, an empty cell,
            ' whitespace or DBNull (which Convert.ToString turns into "") leaves the contact's
            ' current value alone. A blank cell therefore never clears data already on the
            ' contact. The value written is the raw cell, not the trimmed text, so surrounding
            ' spaces are kept; streets and countries get back the line breaks that the export
            ' writes as "\n".
            If drContact.Table.Columns.Contains("Title") AndAlso Convert.ToString(drContact("Title")).Trim().Length > 0 Then
                ' The cell is passed as an Object, and the late-bound property set converts it to
                ' the contact's type. A value the contact rejects throws and ends the whole
                ' method.
                oContact.title = drContact("Title")
            End If

            If drContact.Table.Columns.Contains("First Name") AndAlso Convert.ToString(drContact("First Name")).Trim().Length > 0 Then
                oContact.FirstName = drContact("First Name")
            End If

            If drContact.Table.Columns.Contains("Middle Name") AndAlso Convert.ToString(drContact("Middle Name")).Trim().Length > 0 Then
                oContact.MiddleName = drContact("Middle Name")
            End If

            iLastLine = 4
            ' AndAlso short-circuits, so a table without the column is never indexed by that name.
            ' Indexing a missing column would throw and abort the import.
            If drContact.Table.Columns.Contains("Last Name") AndAlso Convert.ToString(drContact("Last Name")).Trim().Length > 0 Then
                oContact.LastName = drContact("Last Name")
            End If

            If drContact.Table.Columns.Contains("Suffix") AndAlso Convert.ToString(drContact("Suffix")).Trim().Length > 0 Then
                oContact.Suffix = drContact("Suffix")
            End If

            If drContact.Table.Columns.Contains("Company") AndAlso Convert.ToString(drContact("Company")).Trim().Length > 0 Then
                oContact.CompanyName = drContact("Company")
            End If

            iLastLine = 6
            If drContact.Table.Columns.Contains("Department") AndAlso Convert.ToString(drContact("Department")).Trim().Length > 0 Then
                oContact.Department = drContact("Department")
            End If

            If drContact.Table.Columns.Contains("Job Title") AndAlso Convert.ToString(drContact("Job Title")).Trim().Length > 0 Then
                oContact.JobTitle = drContact("Job Title")
            End If
            ' Business Adresse
            If drContact.Table.Columns.Contains("Business Street") AndAlso Convert.ToString(drContact("Business Street")).Trim().Length > 0 Then
                ' The guard has already ruled out DBNull, which CStr would reject, so CStr only
                ' sees text. DecodeQuotedEncoding turns the text 1 Main St\nSuite 2 back into two
                ' lines, reversing ExportADRToCSV.
                oContact.BusinessAddressStreet = DecodeQuotedEncoding(CStr(drContact("Business Street")))
            End If

            iLastLine = 8
            If drContact.Table.Columns.Contains("Business City") AndAlso Convert.ToString(drContact("Business City")).Trim().Length > 0 Then
                oContact.BusinessAddressCity = drContact("Business City")
            End If

            If drContact.Table.Columns.Contains("Business State") AndAlso Convert.ToString(drContact("Business State")).Trim().Length > 0 Then
                oContact.BusinessAddressState = drContact("Business State")
            End If

            If drContact.Table.Columns.Contains("Business Postal Code") AndAlso Convert.ToString(drContact("Business Postal Code")).Trim().Length > 0 Then
                oContact.BusinessAddressPostalCode = drContact("Business Postal Code")
            End If

            iLastLine = 10
            If drContact.Table.Columns.Contains("Business Country/Region") AndAlso Convert.ToString(drContact("Business Country/Region")).Trim().Length > 0 Then
                ' Business Country/Region is copied without decoding, which matches ExportADRToCSV
                ' writing it without EncodeQuotedEncoding. The home and other countries are
                ' decoded below.
                oContact.BusinessAddressCountry = drContact("Business Country/Region")
            End If

            ' Home Adresse
            If drContact.Table.Columns.Contains("Home Street") AndAlso Convert.ToString(drContact("Home Street")).Trim().Length > 0 Then
                oContact.HomeAddressStreet = DecodeQuotedEncoding(CStr(drContact("Home Street")))
            End If

            If drContact.Table.Columns.Contains("Home City") AndAlso Convert.ToString(drContact("Home City")).Trim().Length > 0 Then
                oContact.HomeAddressCity = drContact("Home City")
            End If

            iLastLine = 12
            If drContact.Table.Columns.Contains("Home State") AndAlso Convert.ToString(drContact("Home State")).Trim().Length > 0 Then
                oContact.HomeAddressState = drContact("Home State")
            End If

            If drContact.Table.Columns.Contains("Home Postal Code") AndAlso Convert.ToString(drContact("Home Postal Code")).Trim().Length > 0 Then
                oContact.HomeAddressPostalCode = drContact("Home Postal Code")
            End If

            If drContact.Table.Columns.Contains("Home Country/Region") AndAlso Convert.ToString(drContact("Home Country/Region")).Trim().Length > 0 Then
                ' Decoded because the export escapes the home country, so a country written over
                ' two lines comes back over two lines.
                oContact.HomeAddressCountry = DecodeQuotedEncoding(CStr(drContact("Home Country/Region")))
            End If

            ' Other Adresse
            iLastLine = 14
            If drContact.Table.Columns.Contains("Other Street") AndAlso Convert.ToString(drContact("Other Street")).Trim().Length > 0 Then
                oContact.OtherAddressStreet = DecodeQuotedEncoding(CStr(drContact("Other Street")))
            End If

            If drContact.Table.Columns.Contains("Other City") AndAlso Convert.ToString(drContact("Other City")).Trim().Length > 0 Then
                oContact.OtherAddressCity = drContact("Other City")
            End If

            If drContact.Table.Columns.Contains("Other State") AndAlso Convert.ToString(drContact("Other State")).Trim().Length > 0 Then
                oContact.OtherAddressState = drContact("Other State")
            End If

            iLastLine = 16
            If drContact.Table.Columns.Contains("Other Postal Code") AndAlso Convert.ToString(drContact("Other Postal Code")).Trim().Length > 0 Then
                oContact.OtherAddressPostalCode = drContact("Other Postal Code")
            End If

            If drContact.Table.Columns.Contains("Other Country/Region") AndAlso Convert.ToString(drContact("Other Country/Region")).Trim().Length > 0 Then
                ' Decoded for the same reason as the home country. The Other Street 2 and Street 3
                ' columns are not read at all.
                oContact.OtherAddressCountry = DecodeQuotedEncoding(CStr(drContact("Other Country/Region")))
            End If

            ' The PO box columns, read further down, are copied raw even though the export escapes
            ' them. A PO box that had a line break therefore comes back with the literal text \n.
            If drContact.Table.Columns.Contains("Assistant's Phone") AndAlso Convert.ToString(drContact("Assistant's Phone")).Trim().Length > 0 Then
                oContact.AssistantTelephoneNumber = drContact("Assistant's Phone")
            End If

            iLastLine = 18
            If drContact.Table.Columns.Contains("Business Fax") AndAlso Convert.ToString(drContact("Business Fax")).Trim().Length > 0 Then
                oContact.BusinessFaxNumber = drContact("Business Fax")
            End If

            If drContact.Table.Columns.Contains("Business Phone") AndAlso Convert.ToString(drContact("Business Phone")).Trim().Length > 0 Then
                oContact.BusinessTelephoneNumber = drContact("Business Phone")
            End If

            If drContact.Table.Columns.Contains("Callback") AndAlso Convert.ToString(drContact("Callback")).Trim().Length > 0 Then
                oContact.CallbackTelephoneNumber = drContact("Callback")
            End If

            iLastLine = 20
            If drContact.Table.Columns.Contains("Car Phone") AndAlso Convert.ToString(drContact("Car Phone")).Trim().Length > 0 Then
                oContact.CarTelephoneNumber = drContact("Car Phone")
            End If

            If drContact.Table.Columns.Contains("Company Main Phone") AndAlso Convert.ToString(drContact("Company Main Phone")).Trim().Length > 0 Then
                oContact.CompanyMainTelephoneNumber = drContact("Company Main Phone")
            End If

            If drContact.Table.Columns.Contains("Home Fax") AndAlso Convert.ToString(drContact("Home Fax")).Trim().Length > 0 Then
                oContact.HomeFaxNumber = drContact("Home Fax")
            End If

            iLastLine = 22
            If drContact.Table.Columns.Contains("Home Phone") AndAlso Convert.ToString(drContact("Home Phone")).Trim().Length > 0 Then
                oContact.HomeTelephoneNumber = drContact("Home Phone")
            End If

            If drContact.Table.Columns.Contains("ISDN") AndAlso Convert.ToString(drContact("ISDN")).Trim().Length > 0 Then
                oContact.ISDNNumber = drContact("ISDN")
            End If

            If drContact.Table.Columns.Contains("Mobile Phone") AndAlso Convert.ToString(drContact("Mobile Phone")).Trim().Length > 0 Then
                oContact.MobileTelephoneNumber = drContact("Mobile Phone")
            End If

            iLastLine = 24
            If drContact.Table.Columns.Contains("Other Fax") AndAlso Convert.ToString(drContact("Other Fax")).Trim().Length > 0 Then
                oContact.OtherFaxNumber = drContact("Other Fax")
            End If

            If drContact.Table.Columns.Contains("Other Phone") AndAlso Convert.ToString(drContact("Other Phone")).Trim().Length > 0 Then
                oContact.OtherTelephoneNumber = drContact("Other Phone")
            End If

            If drContact.Table.Columns.Contains("Pager") AndAlso Convert.ToString(drContact("Pager")).Trim().Length > 0 Then
                oContact.PagerNumber = drContact("Pager")
            End If

            iLastLine = 26
            If drContact.Table.Columns.Contains("Primary Phone") AndAlso Convert.ToString(drContact("Primary Phone")).Trim().Length > 0 Then
                oContact.PrimaryTelephoneNumber = drContact("Primary Phone")
            End If

            ' The marker jumps here from 26 to 40, so the numbers cannot be read as a count of
            ' steps.
            iLastLine = 40
            If drContact.Table.Columns.Contains("Radio Phone") AndAlso Convert.ToString(drContact("Radio Phone")).Trim().Length > 0 Then
                oContact.RadioTelephoneNumber = drContact("Radio Phone")
            End If

            iLastLine = 41
            If drContact.Table.Columns.Contains("TTY/TDD Phone") AndAlso Convert.ToString(drContact("TTY/TDD Phone")).Trim().Length > 0 Then
                oContact.TTYTDDTelephoneNumber = drContact("TTY/TDD Phone")
            End If

            iLastLine = 42
            If drContact.Table.Columns.Contains("Telex") AndAlso Convert.ToString(drContact("Telex")).Trim().Length > 0 Then
                ' Telex is read into TelexNumber although no export method here writes the Telex
                ' column. The value can only come from a row filled elsewhere.
                oContact.TelexNumber = drContact("Telex")
            End If
            iLastLine = 43

            If drContact.Table.Columns.Contains("Account") AndAlso Convert.ToString(drContact("Account")).Trim().Length > 0 Then
                oContact.Account = drContact("Account")
            End If

            iLastLine = 44
            ' Beyond the blank test, the exact text 0/0/00 is skipped as a non-date. Under Option
            ' Compare Text these comparisons ignore case. Any other text, valid date or not, is
            ' handed to the contact's Anniversary setter, which may throw.
            If drContact.Table.Columns.Contains("Anniversary") AndAlso Convert.ToString(drContact("Anniversary")).Trim().Length > 0 Then
                ' 2005-09-29 Change to avoid concatenation errors
                If drContact("Anniversary") <> "" AndAlso drContact("Anniversary") <> "0/0/00" Then
                    oContact.Anniversary = drContact("Anniversary")
                End If
            End If

            iLastLine = 45
            If drContact.Table.Columns.Contains("Assistant's Name") AndAlso Convert.ToString(drContact("Assistant's Name")).Trim().Length > 0 Then
                oContact.AssistantName = drContact("Assistant's Name")
            End If

            iLastLine = 46
            If drContact.Table.Columns.Contains("Billing Information") AndAlso Convert.ToString(drContact("Billing Information")).Trim().Length > 0 Then
                oContact.BillingInformation = drContact("Billing Information")
            End If

            iLastLine = 47
            If drContact.Table.Columns.Contains("Birthday") AndAlso Convert.ToString(drContact("Birthday")).Trim().Length > 0 Then
                ' 2005-09-29 Change to avoid concatenation errors
                If Convert.ToString(drContact("Birthday")) <> "" AndAlso Convert.ToString(drContact("Birthday")) <> "0/0/00" Then
                    ' Uses the same rule as Anniversary, except that the cell is converted with
                    ' Convert.ToString before the comparison.
                    oContact.Birthday = drContact("Birthday")
                End If
            End If

            iLastLine = 48
            If drContact.Table.Columns.Contains("Business Address PO Box") AndAlso Convert.ToString(drContact("Business Address PO Box")).Trim().Length > 0 Then
                oContact.BusinessAddressPostOfficeBox = drContact("Business Address PO Box")
            End If

            iLastLine = 49
            If drContact.Table.Columns.Contains("Categories") AndAlso Convert.ToString(drContact("Categories")).Trim().Length > 0 Then
                oContact.Categories = drContact("Categories")
            End If

            iLastLine = 50
            If drContact.Table.Columns.Contains("Children") AndAlso Convert.ToString(drContact("Children")).Trim().Length > 0 Then
                oContact.Children = drContact("Children")
            End If

            iLastLine = 51
            ' Each e-mail field is tested on its own, unlike the export, which ties type and
            ' display name to the address. A row with a display name but no address still sets
            ' Email1DisplayName.
            If drContact.Table.Columns.Contains("E-mail Address") AndAlso Convert.ToString(drContact("E-mail Address")).Trim().Length > 0 Then
                oContact.Email1Address = drContact("E-mail Address")
            End If

            iLastLine = 52
            If drContact.Table.Columns.Contains("E-mail Type") AndAlso Convert.ToString(drContact("E-mail Type")).Trim().Length > 0 Then
                oContact.Email1AddressType = drContact("E-mail Type")
            End If

            iLastLine = 53
            If drContact.Table.Columns.Contains("E-mail Display Name") AndAlso Convert.ToString(drContact("E-mail Display Name")).Trim().Length > 0 Then
                oContact.Email1DisplayName = drContact("E-mail Display Name")
            End If

            iLastLine = 54
            If drContact.Table.Columns.Contains("E-mail 2 Address") AndAlso Convert.ToString(drContact("E-mail 2 Address")).Trim().Length > 0 Then
                oContact.Email2Address = drContact("E-mail 2 Address")
            End If

            iLastLine = 55
            If drContact.Table.Columns.Contains("E-mail 2 Type") AndAlso Convert.ToString(drContact("E-mail 2 Type")).Trim().Length > 0 Then
                oContact.Email2AddressType = drContact("E-mail 2 Type")
            End If

            iLastLine = 56
            If drContact.Table.Columns.Contains("E-mail 2 Display Name") AndAlso Convert.ToString(drContact("E-mail 2 Display Name")).Trim().Length > 0 Then
                oContact.Email2DisplayName = drContact("E-mail 2 Display Name")
            End If

            iLastLine = 57
            If drContact.Table.Columns.Contains("E-mail 3 Address") AndAlso Convert.ToString(drContact("E-mail 3 Address")).Trim().Length > 0 Then
                oContact.Email3Address = drContact("E-mail 3 Address")
            End If

            iLastLine = 58
            If drContact.Table.Columns.Contains("E-mail 3 Type") AndAlso Convert.ToString(drContact("E-mail 3 Type")).Trim().Length > 0 Then
                oContact.Email3AddressType = drContact("E-mail 3 Type")
            End If

            iLastLine = 59
            If drContact.Table.Columns.Contains("E-mail 3 Display Name") AndAlso Convert.ToString(drContact("E-mail 3 Display Name")).Trim().Length > 0 Then
                oContact.Email3DisplayName = drContact("E-mail 3 Display Name")
            End If

            iLastLine = 61
            If drContact.Table.Columns.Contains("Home Address PO Box") AndAlso Convert.ToString(drContact("Home Address PO Box")).Trim().Length > 0 Then
                oContact.HomeAddressPostOfficeBox = drContact("Home Address PO Box")
            End If

            iLastLine = 62
            If drContact.Table.Columns.Contains("Initials") AndAlso Convert.ToString(drContact("Initials")).Trim().Length > 0 Then
                oContact.Initials = drContact("Initials")
            End If

            iLastLine = 63
            If drContact.Table.Columns.Contains("Internet Free Busy") AndAlso Convert.ToString(drContact("Internet Free Busy")).Trim().Length > 0 Then
                oContact.InternetFreeBusyAddress = drContact("Internet Free Busy")
            End If

            iLastLine = 64
            If drContact.Table.Columns.Contains("Language") AndAlso Convert.ToString(drContact("Language")).Trim().Length > 0 Then
                oContact.Language = drContact("Language")
            End If

            iLastLine = 65
            If drContact.Table.Columns.Contains("Office Location") AndAlso Convert.ToString(drContact("Office Location")).Trim().Length > 0 Then
                oContact.OfficeLocation = drContact("Office Location")
            End If

            iLastLine = 66
            If drContact.Table.Columns.Contains("Manager's Name") AndAlso Convert.ToString(drContact("Manager's Name")).Trim().Length > 0 Then
                oContact.ManagerName = drContact("Manager's Name")
            End If

            iLastLine = 67
            If drContact.Table.Columns.Contains("Mileage") AndAlso Convert.ToString(drContact("Mileage")).Trim().Length > 0 Then
                oContact.Mileage = drContact("Mileage")
            End If

            iLastLine = 68
            If drContact.Table.Columns.Contains("Notes") AndAlso Convert.ToString(drContact("Notes")).Trim().Length > 0 Then
                ' The Notes column goes to Body as it stands. Real line breaks inside the cell are
                ' kept, and a literal \n is not turned into a line break.
                oContact.Body = drContact("Notes")
            End If

            iLastLine = 69
            If drContact.Table.Columns.Contains("Organizational ID Number") AndAlso Convert.ToString(drContact("Organizational ID Number")).Trim().Length > 0 Then
                oContact.OrganizationalIDNumber = drContact("Organizational ID Number")
            End If

            iLastLine = 70
            If drContact.Table.Columns.Contains("Other Address PO Box") AndAlso Convert.ToString(drContact("Other Address PO Box")).Trim().Length > 0 Then
                oContact.OtherAddressPostOfficeBox = drContact("Other Address PO Box")
            End If

            iLastLine = 71
            If drContact.Table.Columns.Contains("Profession") AndAlso Convert.ToString(drContact("Profession")).Trim().Length > 0 Then
                oContact.Profession = drContact("Profession")
            End If

            iLastLine = 72
            If drContact.Table.Columns.Contains("Spouse") AndAlso Convert.ToString(drContact("Spouse")).Trim().Length > 0 Then
                ' Spouse and Web Page are converted to String before assignment. Every other field
                ' passes the cell Object and leaves the conversion to the late-bound setter.
                oContact.Spouse = Convert.ToString(drContact("Spouse"))
            End If

            iLastLine = 73
            If drContact.Table.Columns.Contains("Web Page") AndAlso Convert.ToString(drContact("Web Page")).Trim().Length > 0 Then
                oContact.WebPage = Convert.ToString(drContact("Web Page"))
            End If

            iLastLine = 74
            ' Reached only when no assignment threw.
            bResult = True
        Catch ex As Exception
            ' The first argument 0 is passed as the button setting. The marker in the message
            ' narrows the failure down to the few fields between two markers.
            CYSUtil.YSUtil_MsgBox("Error Occurred LastLineNumber = " & iLastLine & " Reason: " & ex.GetBaseException.ToString, 0, "VCardConverter.GenerateOutlookContact")
            ' This message reads the names back from the contact as it stands after the partial
            ' update. It can therefore show new values from the row next to old values the import
            ' never reached.
            CYSUtil.YSUtil_MsgBox("Error Occurred for Contact -  " & oContact.FirstName & " " & oContact.LastName & "; " & oContact.CompanyName, 0, "")
            bResult = False

        End Try

        ' True only on a full pass. False means the contact may already hold some of the row's
        ' values.
        Return bResult
    End Function
#Region "Helper Functions"

    ''' <summary>
    ''' Two markers are turned back into vbNewLine: the quoted-printable pair "=0D=0A" and the
    ''' two-character text "\n" that EncodeQuotedEncoding writes. CompareMethod.Text makes the match
    ''' case-insensitive, so "=0d=0a" and "\N" are also converted. For example,
    ''' "Line1=0d=0aLine2\NLine3" becomes three lines. The doubled backslash that
    ''' EncodeQuotedEncoding writes becomes one again, and the text is cut at it first, so
    ''' "C:\\new" stays "C:\new".
    ''' </summary>
    Private Shared Function DecodeQuotedEncoding(ByRef text As String) As String
        ' Changes only seen using compare mode vs. binary mode
        Return String.Join("\", Array.ConvertAll(Split(Replace(text, "=0D=0A", vbNewLine, , , CompareMethod.Text), "\\"), Function(part) Replace(part, "\n", vbNewLine, , , CompareMethod.Text)))
    End Function

    ''' <summary>
    ''' Order matters here. vbNewLine (CR+LF) is replaced first, so a Windows line break becomes one
    ''' "\n" instead of two. Only then are lone CR and lone LF replaced. For example, "A" &amp;
    ''' vbCrLf &amp; "B" &amp; vbLf &amp; "C" becomes the single line "A\nB\nC". If vbCr or vbLf
    ''' were replaced first, the CR+LF pair would turn into "\n\n". A backslash is doubled before
    ''' all of them, so that text such as "C:\new" is not read back as a line break.
    ''' </summary>
    Private Function EncodeQuotedEncoding(ByRef text As String) As String
        ' Changes only seen using compare mode vs. binary mode
        Return Replace(Replace(Replace(Replace(text, "\", "\\"), vbNewLine, "\n", , , CompareMethod.Text), vbCr, "\n", , , CompareMethod.Text), vbLf, "\n", , , CompareMethod.Text)
    End Function

    ''' <summary>
    ''' Handles the reserved characters ; and ,
    ''' </summary>
    ''' <param name="text"></param>
    ''' <returns></returns>
    ''' <remarks>Not usd at this time, no support for ; or , characters</remarks>
    Private Function EscapeCharacters(ByRef text As String) As String
        ' Puts a backslash before each ";" and each ",", as UnEscapeCharacters reads them back.
        Return Replace(Replace(text, ";", "\;"), ",", "\,")
    End Function

    ''' <summary>
    ''' Doubles each double quote, as a value inside CSV quotes must: He said "hi" becomes
    ''' He said ""hi"".
    ''' </summary>
    Private Function DoubleQuotes(ByVal text As String) As String
        ' Only quotes are escaped. Commas and line breaks are left in place, because each caller
        ' wraps the result in quotes, and a quoted CSV field may hold them. Without the outer
        ' quotes, a comma in a value would split the field.
        Return Replace(text, Chr(34), Chr(34) & Chr(34))
    End Function

    ''' <summary>
    ''' Handles the reserved characters ; and ,
    ''' </summary>
    '''<param name="text"></param>
    ''' <returns></returns>
    ''' <remarks>Not usd at this time, no support for ; or , characters</remarks>
    Private Function UnEscapeCharacters(ByRef text As String) As String
        ' Reverses EscapeCharacters: a\;b\,c becomes a;b,c. The two patterns cannot overlap, so
        ' the order of the two replacements does not change the result.
        Return Replace(Replace(text, "\;", ";"), "\,", ",")
    End Function

#End Region


End Class
End Namespace
