' Copies contact data field by field from one late-bound contact object into another, then
' optionally persists the target. For each field it hands the target's FileAs, a field label, the
' incoming value and the current value to UpdateStringValue or UpdateDateValue, and writes
' whatever comes back onto the target. Each call reports through the ByRef changed flag, and those
' reports are folded into a single anyChanged flag. Save runs only when the caller allows saving
' and at least one field reported a change. The errorLocal progress marker tags each group of
' fields, and a single error handler reports it if any step fails.
#Region "Imports"

Imports System.Drawing
Imports ElnetoShared
Imports System.Runtime.InteropServices
Imports VCardConverter.VCardConverterShared

#End Region

Namespace VCardConverterShared
Partial Public Class CVCard
#Region "Private Member Functions"

    ''' <summary>
    ''' Both contacts are typed Object, so every property read, write and the Save call are resolved
    ''' by name at run time. A member the object lacks fails only when that line is reached, and it
    ''' then lands in Err_Handler. The method returns True only when saveIt is True, some field
    ''' reported a change, and Save completed without error. In every other case it returns False.
    ''' That includes a merge with changes when saveIt is False, so a caller that passes False
    ''' cannot learn from the result whether anything changed.
    ''' </summary>
    Private Function MergeContacts(ByRef originalContact As Object,
                                   ByRef newContact As Object,
                           Optional ByRef saveIt As Boolean = True) As Boolean
        ' Any runtime error from this point on jumps to Err_Handler, with no Resume. This covers a
        ' missing member, a failure inside an Update call, or a failure in Save. The remaining
        ' fields are then skipped, and any assignments already made stay on originalContact. Save
        ' is not called.
        On Error GoTo Err_Handler
        ' anyChanged is the running flag for the whole merge. It only ever goes from False to True
        ' here, so one changed field anywhere in the list is enough to trigger the save.
        Dim anyChanged As Boolean = False
        ' changed is passed ByRef to each Update call and read right after it. Only anyChanged
        ' carries the result across fields.
        Dim changed As Boolean = False
        ' errorLocal marks progress and is the number shown in the error message. It is not a
        ' source line number. Several fields share a value, so a reported number narrows a failure
        ' only to a group of fields. For example, any failure from BusinessAddressCountry through
        ' BusinessAddressStreet reports 20.
        Dim errorLocal As Integer = 2

        ' Account
        originalContact.Account = UpdateStringValue(originalContact.FileAs, "Account", newContact.Account, originalContact.Account, changed)
        ' This If repeats after every field. Since changed is never reset here, each Update call
        ' is relied on to set it to True or False. Otherwise a True left over from an earlier
        ' field would be counted again, although anyChanged would already be True by then.
        If changed = True Then
            anyChanged = True
        End If

        ' Values set before a field identify that field or its group. An error on the Anniversary
        ' line reports 4, and an error on Account reports 2.
        errorLocal = 4

        ' Anniversary
        originalContact.Anniversary = UpdateDateValue(originalContact.FileAs, "Anniversary", newContact.Anniversary, originalContact.Anniversary, changed)
        ' Only Anniversary and Birthday go through UpdateDateValue. Every other field in this
        ' method uses UpdateStringValue.
        If changed = True Then
            anyChanged = True
        End If

        ' The Update return value is always written back onto originalContact, even when changed
        ' comes back False. So every property setter in the list runs on each merge, not only the
        ' setters of changed fields.
        errorLocal = 6

        ' Assistant Name
        originalContact.AssistantName = UpdateStringValue(originalContact.FileAs, "AssistantName", newContact.AssistantName, originalContact.AssistantName, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 8

        ' Assistant Phone
        originalContact.AssistantTelephoneNumber = UpdateStringValue(originalContact.FileAs, "AssistantTelephoneNumber", newContact.AssistantTelephoneNumber, originalContact.AssistantTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 10

        ' Billing Info
        originalContact.BillingInformation = UpdateStringValue(originalContact.FileAs, "BillingInformation", newContact.BillingInformation, originalContact.BillingInformation, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 12

        ' Birthday
        originalContact.Birthday = UpdateDateValue(originalContact.FileAs, "Birthday", newContact.Birthday, originalContact.Birthday, changed)
        ' Example trace. If Birthday is the first field to report a change, changed is True here
        ' and anyChanged becomes True. It then stays True even if every later field reports False,
        ' so Save still runs at the end when saveIt is True.
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 14

        ' Body
        originalContact.Body = UpdateStringValue(originalContact.FileAs, "Body", newContact.Body, originalContact.Body, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 16

        ' Business 2 Phone
        originalContact.Business2TelephoneNumber = UpdateStringValue(originalContact.FileAs, "Business2TelephoneNumber", newContact.Business2TelephoneNumber, originalContact.Business2TelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 18

        ' Business Address City
        originalContact.BusinessAddressCity = UpdateStringValue(originalContact.FileAs, "BusinessAddressCity", newContact.BusinessAddressCity, originalContact.BusinessAddressCity, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 20

        ' Business Address Country
        originalContact.BusinessAddressCountry = UpdateStringValue(originalContact.FileAs, "BusinessAddressCountry", newContact.BusinessAddressCountry, originalContact.BusinessAddressCountry, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 20 is assigned again here and before the next three fields. An error in any of the five
        ' fields from BusinessAddressCountry to BusinessAddressStreet shows the same number.
        errorLocal = 20

        ' Business Address Postal Code
        originalContact.BusinessAddressPostalCode = UpdateStringValue(originalContact.FileAs, "BusinessAddressPostalCode", newContact.BusinessAddressPostalCode, originalContact.BusinessAddressPostalCode, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 20

        ' Business Address Post Office Box
        originalContact.BusinessAddressPostOfficeBox = UpdateStringValue(originalContact.FileAs, "BusinessAddressPostOfficeBox", newContact.BusinessAddressPostOfficeBox, originalContact.BusinessAddressPostOfficeBox, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 20

        ' Business Address State
        originalContact.BusinessAddressState = UpdateStringValue(originalContact.FileAs, "BusinessAddressState", newContact.BusinessAddressState, originalContact.BusinessAddressState, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 20

        ' Business Address Street
        originalContact.BusinessAddressStreet = UpdateStringValue(originalContact.FileAs, "BusinessAddressStreet", newContact.BusinessAddressStreet, originalContact.BusinessAddressStreet, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 30 covers BusinessFaxNumber, BusinessHomePage, BusinessTelephoneNumber,
        ' CallbackTelephoneNumber and CarTelephoneNumber.
        errorLocal = 30

        ' Business Fax
        originalContact.BusinessFaxNumber = UpdateStringValue(originalContact.FileAs, "BusinessFaxNumber", newContact.BusinessFaxNumber, originalContact.BusinessFaxNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 30

        ' Business Home Page
        originalContact.BusinessHomePage = UpdateStringValue(originalContact.FileAs, "BusinessHomePage", newContact.BusinessHomePage, originalContact.BusinessHomePage, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 30

        ' Business Phone
        originalContact.BusinessTelephoneNumber = UpdateStringValue(originalContact.FileAs, "BusinessTelephoneNumber", newContact.BusinessTelephoneNumber, originalContact.BusinessTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 30

        ' CallBack
        originalContact.CallbackTelephoneNumber = UpdateStringValue(originalContact.FileAs, "CallbackTelephoneNumber", newContact.CallbackTelephoneNumber, originalContact.CallbackTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 30

        ' Car Phone
        originalContact.CarTelephoneNumber = UpdateStringValue(originalContact.FileAs, "CarTelephoneNumber", newContact.CarTelephoneNumber, originalContact.CarTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 40 covers Categories, Children, Companies, CompanyMainTelephoneNumber and CompanyName.
        errorLocal = 40

        ' Categories
        originalContact.Categories = UpdateStringValue(originalContact.FileAs, "Categories", newContact.Categories, originalContact.Categories, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 40

        ' Children
        originalContact.Children = UpdateStringValue(originalContact.FileAs, "Children", newContact.Children, originalContact.Children, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 40

        ' Companies
        originalContact.Companies = UpdateStringValue(originalContact.FileAs, "Companies", newContact.Companies, originalContact.Companies, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 40

        ' Company Main Phone
        originalContact.CompanyMainTelephoneNumber = UpdateStringValue(originalContact.FileAs, "CompanyMainTelephoneNumber", newContact.CompanyMainTelephoneNumber, originalContact.CompanyMainTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 40

        ' Company Name
        originalContact.CompanyName = UpdateStringValue(originalContact.FileAs, "CompanyName", newContact.CompanyName, originalContact.CompanyName, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 50 covers ComputerNetworkName, CustomerID and Department.
        errorLocal = 50

        ' Computer Network Name
        originalContact.ComputerNetworkName = UpdateStringValue(originalContact.FileAs, "ComputerNetworkName", newContact.ComputerNetworkName, originalContact.ComputerNetworkName, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 50

        ' Customer ID
        originalContact.CustomerID = UpdateStringValue(originalContact.FileAs, "CustomerID", newContact.CustomerID, originalContact.CustomerID, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 50

        ' Department
        originalContact.Department = UpdateStringValue(originalContact.FileAs, "Department", newContact.Department, originalContact.Department, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' From here on the numbers step by two per field for a stretch, so a reported value from
        ' 58 up to 116 mostly points at a single field.
        errorLocal = 58

        ' Email 1
        originalContact.Email1Address = UpdateStringValue(originalContact.FileAs, "Email1Address", newContact.Email1Address, originalContact.Email1Address, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 60

        ' Email 1 Type
        originalContact.Email1AddressType = UpdateStringValue(originalContact.FileAs, "Email1AddressType", newContact.Email1AddressType, originalContact.Email1AddressType, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' No further marker is set until FTPSite. A failure on Email2Address, Email2AddressType,
        ' Email3Address or Email3AddressType therefore reports 64.
        errorLocal = 64

        ' Email 2
        originalContact.Email2Address = UpdateStringValue(originalContact.FileAs, "Email2Address", newContact.Email2Address, originalContact.Email2Address, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Email 2 Type
        originalContact.Email2AddressType = UpdateStringValue(originalContact.FileAs, "Email2AddressType", newContact.Email2AddressType, originalContact.Email2AddressType, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Email 3
        originalContact.Email3Address = UpdateStringValue(originalContact.FileAs, "Email3Address", newContact.Email3Address, originalContact.Email3Address, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Email 3 Type
        originalContact.Email3AddressType = UpdateStringValue(originalContact.FileAs, "Email3AddressType", newContact.Email3AddressType, originalContact.Email3AddressType, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 78 covers only the FTPSite field.
        errorLocal = 78

        ' FTP site
        originalContact.FTPSite = UpdateStringValue(originalContact.FileAs, "FTPSite", newContact.FTPSite, originalContact.FTPSite, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 80 is replaced by 82 on the next line before anything can fail, so 80 can never appear
        ' in an error message.
        errorLocal = 80

        ' 82 covers GovernmentIDNumber.
        errorLocal = 82

        ' Government ID Number
        originalContact.GovernmentIDNumber = UpdateStringValue(originalContact.FileAs, "GovernmentIDNumber", newContact.GovernmentIDNumber, originalContact.GovernmentIDNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 84

        ' Hobby
        originalContact.Hobby = UpdateStringValue(originalContact.FileAs, "Hobby", newContact.Hobby, originalContact.Hobby, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Home telephone, address and fax fields each get their own marker, from 86 through 102.
        errorLocal = 86

        ' Home 2 Phone
        originalContact.Home2TelephoneNumber = UpdateStringValue(originalContact.FileAs, "Home2TelephoneNumber", newContact.Home2TelephoneNumber, originalContact.Home2TelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 88

        ' Home Address City
        originalContact.HomeAddressCity = UpdateStringValue(originalContact.FileAs, "HomeAddressCity", newContact.HomeAddressCity, originalContact.HomeAddressCity, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 90

        ' Home Address Country
        originalContact.HomeAddressCountry = UpdateStringValue(originalContact.FileAs, "HomeAddressCountry", newContact.HomeAddressCountry, originalContact.HomeAddressCountry, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 92

        ' Home Address Postal Code
        originalContact.HomeAddressPostalCode = UpdateStringValue(originalContact.FileAs, "HomeAddressPostalCode", newContact.HomeAddressPostalCode, originalContact.HomeAddressPostalCode, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 94

        ' Home Address Post Office Box
        originalContact.HomeAddressPostOfficeBox = UpdateStringValue(originalContact.FileAs, "HomeAddressPostOfficeBox", newContact.HomeAddressPostOfficeBox, originalContact.HomeAddressPostOfficeBox, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 96

        ' Home Address State
        originalContact.HomeAddressState = UpdateStringValue(originalContact.FileAs, "HomeAddressState", newContact.HomeAddressState, originalContact.HomeAddressState, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 98

        ' Home Address Street
        originalContact.HomeAddressStreet = UpdateStringValue(originalContact.FileAs, "HomeAddressStreet", newContact.HomeAddressStreet, originalContact.HomeAddressStreet, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 100

        ' Home Fax
        originalContact.HomeFaxNumber = UpdateStringValue(originalContact.FileAs, "HomeFaxNumber", newContact.HomeFaxNumber, originalContact.HomeFaxNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 102

        ' Home Phone
        originalContact.HomeTelephoneNumber = UpdateStringValue(originalContact.FileAs, "HomeTelephoneNumber", newContact.HomeTelephoneNumber, originalContact.HomeTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 106 is likewise overwritten at once by 108, so only 108 can be reported for the Initials
        ' field.
        errorLocal = 106

        errorLocal = 108

        ' Initials
        originalContact.Initials = UpdateStringValue(originalContact.FileAs, "Initials", newContact.Initials, originalContact.Initials, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 110

        ' Internet Free Busy Address
        originalContact.InternetFreeBusyAddress = UpdateStringValue(originalContact.FileAs, "InternetFreeBusyAddress", newContact.InternetFreeBusyAddress, originalContact.InternetFreeBusyAddress, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 112

        ' ISDN
        originalContact.ISDNNumber = UpdateStringValue(originalContact.FileAs, "ISDNNumber", newContact.ISDNNumber, originalContact.ISDNNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        errorLocal = 114

        ' Job Title
        originalContact.JobTitle = UpdateStringValue(originalContact.FileAs, "JobTitle", newContact.JobTitle, originalContact.JobTitle, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 116 is the last marker until NickName. It covers Language, all six MailingAddress
        ' fields, ManagerName, MiddleName, Mileage, MobileTelephoneNumber and both NetMeeting
        ' fields. A failure in any of these thirteen fields reports 116.
        errorLocal = 116

        ' Language
        originalContact.Language = UpdateStringValue(originalContact.FileAs, "Language", newContact.Language, originalContact.Language, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Mailing Address City
        originalContact.MailingAddressCity = UpdateStringValue(originalContact.FileAs, "MailingAddressCity", newContact.MailingAddressCity, originalContact.MailingAddressCity, changed)
        ' The mailing address fields are merged one by one, like the business and home address
        ' blocks. Each reports its own change through the same changed flag.
        If changed = True Then
            anyChanged = True
        End If

        ' Mailing Address Country
        originalContact.MailingAddressCountry = UpdateStringValue(originalContact.FileAs, "MailingAddressCountry", newContact.MailingAddressCountry, originalContact.MailingAddressCountry, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Mailing Address Postal Code
        originalContact.MailingAddressPostalCode = UpdateStringValue(originalContact.FileAs, "MailingAddressPostalCode", newContact.MailingAddressPostalCode, originalContact.MailingAddressPostalCode, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Mailing Address Post Office Box
        originalContact.MailingAddressPostOfficeBox = UpdateStringValue(originalContact.FileAs, "MailingAddressPostOfficeBox", newContact.MailingAddressPostOfficeBox, originalContact.MailingAddressPostOfficeBox, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Mailing Address State
        originalContact.MailingAddressState = UpdateStringValue(originalContact.FileAs, "MailingAddressState", newContact.MailingAddressState, originalContact.MailingAddressState, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Mailing Address Street
        originalContact.MailingAddressStreet = UpdateStringValue(originalContact.FileAs, "MailingAddressStreet", newContact.MailingAddressStreet, originalContact.MailingAddressStreet, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Manager's Name
        originalContact.ManagerName = UpdateStringValue(originalContact.FileAs, "ManagerName", newContact.ManagerName, originalContact.ManagerName, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Middle Name
        originalContact.MiddleName = UpdateStringValue(originalContact.FileAs, "MiddleName", newContact.MiddleName, originalContact.MiddleName, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Mileage
        originalContact.Mileage = UpdateStringValue(originalContact.FileAs, "Mileage", newContact.Mileage, originalContact.Mileage, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Mobile Phone
        originalContact.MobileTelephoneNumber = UpdateStringValue(originalContact.FileAs, "MobileTelephoneNumber", newContact.MobileTelephoneNumber, originalContact.MobileTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' NetMeeting Alias
        originalContact.NetMeetingAlias = UpdateStringValue(originalContact.FileAs, "NetMeetingAlias", newContact.NetMeetingAlias, originalContact.NetMeetingAlias, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' NetMeeting Server
        originalContact.NetMeetingServer = UpdateStringValue(originalContact.FileAs, "NetMeetingServer", newContact.NetMeetingServer, originalContact.NetMeetingServer, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' The markers jump to 360 here and then to 380, 400, 500 and beyond. They follow no fixed
        ' step, so only the values in the code tell which block a number belongs to.
        errorLocal = 360

        ' nick name
        originalContact.nickName = UpdateStringValue(originalContact.FileAs, "NickName", newContact.nickName, originalContact.nickName, changed)
        ' The property is spelled nickName, but the label passed is "NickName". Visual Basic
        ' resolves late-bound member names without regard to case, so both spellings reach the
        ' same property. Only the label string carries the capitalised form.
        If changed = True Then
            anyChanged = True
        End If

        ' 380 covers every field from OfficeLocation through PrimaryTelephoneNumber. That spans
        ' fifteen fields, including the six OtherAddress fields, OtherFaxNumber,
        ' OtherTelephoneNumber, PagerNumber and PersonalHomePage.
        errorLocal = 380

        ' Office Location
        originalContact.OfficeLocation = UpdateStringValue(originalContact.FileAs, "OfficeLocation", newContact.OfficeLocation, originalContact.OfficeLocation, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Organizational ID Number
        originalContact.OrganizationalIDNumber = UpdateStringValue(originalContact.FileAs, "OrganizationalIDNumber", newContact.OrganizationalIDNumber, originalContact.OrganizationalIDNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Other Address City
        originalContact.OtherAddressCity = UpdateStringValue(originalContact.FileAs, "OtherAddressCity", newContact.OtherAddressCity, originalContact.OtherAddressCity, changed)
        ' The OtherAddress fields follow the same write-back pattern as the business, home and
        ' mailing address blocks. Each is passed its own label so UpdateStringValue can tell which
        ' field it is handling.
        If changed = True Then
            anyChanged = True
        End If

        ' Other Address Country
        originalContact.OtherAddressCountry = UpdateStringValue(originalContact.FileAs, "OtherAddressCountry", newContact.OtherAddressCountry, originalContact.OtherAddressCountry, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Other Address Postal Code
        originalContact.OtherAddressPostalCode = UpdateStringValue(originalContact.FileAs, "OtherAddressPostalCode", newContact.OtherAddressPostalCode, originalContact.OtherAddressPostalCode, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Other Address Post Office Box
        originalContact.OtherAddressPostOfficeBox = UpdateStringValue(originalContact.FileAs, "OtherAddressPostOfficeBox", newContact.OtherAddressPostOfficeBox, originalContact.OtherAddressPostOfficeBox, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Other Address State
        originalContact.OtherAddressState = UpdateStringValue(originalContact.FileAs, "OtherAddressState", newContact.OtherAddressState, originalContact.OtherAddressState, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Other Address Street
        originalContact.OtherAddressStreet = UpdateStringValue(originalContact.FileAs, "OtherAddressStreet", newContact.OtherAddressStreet, originalContact.OtherAddressStreet, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Other Fax
        originalContact.OtherFaxNumber = UpdateStringValue(originalContact.FileAs, "OtherFaxNumber", newContact.OtherFaxNumber, originalContact.OtherFaxNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Other Phone
        originalContact.OtherTelephoneNumber = UpdateStringValue(originalContact.FileAs, "OtherTelephoneNumber", newContact.OtherTelephoneNumber, originalContact.OtherTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Pager
        originalContact.PagerNumber = UpdateStringValue(originalContact.FileAs, "PagerNumber", newContact.PagerNumber, originalContact.PagerNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Personal Home Page
        originalContact.PersonalHomePage = UpdateStringValue(originalContact.FileAs, "PersonalHomePage", newContact.PersonalHomePage, originalContact.PersonalHomePage, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Primary Phone
        originalContact.PrimaryTelephoneNumber = UpdateStringValue(originalContact.FileAs, "PrimaryTelephoneNumber", newContact.PrimaryTelephoneNumber, originalContact.PrimaryTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 400 covers Profession, RadioTelephoneNumber, ReferredBy, Spouse, Suffix, TelexNumber,
        ' title and TTYTDDTelephoneNumber.
        errorLocal = 400

        ' Profession
        originalContact.Profession = UpdateStringValue(originalContact.FileAs, "Profession", newContact.Profession, originalContact.Profession, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Radio Phone
        originalContact.RadioTelephoneNumber = UpdateStringValue(originalContact.FileAs, "RadioTelephoneNumber", newContact.RadioTelephoneNumber, originalContact.RadioTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Referred By
        originalContact.ReferredBy = UpdateStringValue(originalContact.FileAs, "ReferredBy", newContact.ReferredBy, originalContact.ReferredBy, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Spouse
        originalContact.Spouse = UpdateStringValue(originalContact.FileAs, "Spouse", newContact.Spouse, originalContact.Spouse, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Suffix
        originalContact.Suffix = UpdateStringValue(originalContact.FileAs, "Suffix", newContact.Suffix, originalContact.Suffix, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Telex
        originalContact.TelexNumber = UpdateStringValue(originalContact.FileAs, "TelexNumber", newContact.TelexNumber, originalContact.TelexNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' title
        originalContact.title = UpdateStringValue(originalContact.FileAs, "Title", newContact.title, originalContact.title, changed)
        ' As with nickName, the property is read and written as title while the label passed is
        ' "Title". Case does not matter for late-bound access.
        If changed = True Then
            anyChanged = True
        End If

        ' TTY/TDD Phone
        originalContact.TTYTDDTelephoneNumber = UpdateStringValue(originalContact.FileAs, "TTYTDDTelephoneNumber", newContact.TTYTDDTelephoneNumber, originalContact.TTYTDDTelephoneNumber, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 500 covers only User1.
        errorLocal = 500

        originalContact.User1 = UpdateStringValue(originalContact.FileAs, "User1", newContact.User1, originalContact.User1, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 502 covers User2, User3 and User4, since no marker is set between them.
        errorLocal = 502

        originalContact.User2 = UpdateStringValue(originalContact.FileAs, "User2", newContact.User2, originalContact.User2, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' User 3
        originalContact.User3 = UpdateStringValue(originalContact.FileAs, "User3", newContact.User3, originalContact.User3, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' User 4
        originalContact.User4 = UpdateStringValue(originalContact.FileAs, "User4", newContact.User4, originalContact.User4, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' 520 covers UserCertificate, WebPage and the three Yomi name fields.
        errorLocal = 520

        ' User Certificate
        originalContact.UserCertificate = UpdateStringValue(originalContact.FileAs, "UserCertificate", newContact.UserCertificate, originalContact.UserCertificate, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Web Page
        originalContact.WebPage = UpdateStringValue(originalContact.FileAs, "WebPage", newContact.WebPage, originalContact.WebPage, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Company Yomi
        originalContact.YomiCompanyName = UpdateStringValue(originalContact.FileAs, "YomiCompanyName", newContact.YomiCompanyName, originalContact.YomiCompanyName, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' First Name Yomi
        originalContact.YomiFirstName = UpdateStringValue(originalContact.FileAs, "YomiFirstName", newContact.YomiFirstName, originalContact.YomiFirstName, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Last Name Yomi
        originalContact.YomiLastName = UpdateStringValue(originalContact.FileAs, "YomiLastName", newContact.YomiLastName, originalContact.YomiLastName, changed)
        If changed = True Then
            anyChanged = True
        End If

        ' Once every field has been processed, 600 is the marker for the save step. An error from
        ' Save is reported as 600.
        errorLocal = 600


        ' Returning False is set explicitly here. If Err_Handler is reached before this point, the
        ' function still returns False, because False is the default for a Boolean function
        ' result.
        MergeContacts = False

        ' When saveIt is False, the merged values stay on originalContact in memory and the method
        ' returns False even if anyChanged is True. Persisting them is then left to the caller.
        If saveIt Then
            ' With no field reporting a change, Save is skipped and the result stays False. This
            ' avoids writing back a contact whose values were all reported unchanged.
            If anyChanged Then
                ' Save is the only step that persists the merged values, and it runs at most once
                ' per merge, after all fields. If it raises, control goes to Err_Handler and the
                ' result remains False.
                originalContact.Save()
                ' True is set only after Save returns, so a True result means Save completed
                ' without raising.
                MergeContacts = True
            End If
        End If
        ' This exit keeps the normal path from falling through into Err_Handler and showing a
        ' message after a successful merge.
        Exit Function

' The handler is reached only through On Error GoTo. Err_Handler's message reports errorLocal,
' which holds the last marker assigned before the failure.
Err_Handler:
        Dim sMsg As String = "Error occurred at line " & errorLocal & ".  Reason: " & Err.Description
        ' The error is shown to the user through CYSUtil.YSUtil_MsgBox rather than rethrown.
        ' Callers therefore see only the False return value, not an exception.
        CYSUtil.YSUtil_MsgBox(sMsg, MsgBoxResult.Ok, "VCardConverter.MergeContacts")
        ' Leaving here ends the merge with no Resume and no retry. Fields after the failing one
        ' are not merged, and the function returns False.
        Exit Function
    End Function

#End Region

End Class
End Namespace
