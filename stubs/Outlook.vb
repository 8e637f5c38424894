' Stand-in for Microsoft.Office.Interop.Outlook: Outlook, the host program, which can't be had here.
' It keeps one Contacts folder in memory with the explorers on it and does for the project's code
' what Outlook does: a saved item goes into its folder with an EntryID, a contact makes its FullName,
' FileAs and addresses from their parts, and ForwardAsVcard writes the contact's vCard with its picture.
Imports System.IO
Imports System.Linq

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
        olContactItem = 2
    End Enum

    Public Enum OlObjectClass
        olContact = 40
    End Enum

    Public Enum OlSensitivity
        olNormal = 0
    End Enum

    Public Class Application
        Private ReadOnly m_namespace As New [NameSpace]

        Public ReadOnly Property Explorers As New Explorers
        ''' <summary>
        ''' A fixed "16.0"; Outlook's Version gives the installed Outlook's full version, including
        ''' its build number.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"

        Public Sub New()
            ' Every Application here starts with one explorer on Contacts; Outlook started through
            ' automation may have no explorer until one is opened.
            Explorers.Add(m_namespace.Contacts)
        End Sub

        ''' <summary>
        ''' The type is ignored; Outlook accepts only "MAPI" here.
        ''' </summary>
        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return m_namespace
        End Function

        ''' <summary>The explorer opened last has the focus.</summary>
        Public Function ActiveExplorer() As Explorer
            ' Outlook gives the topmost explorer window, which need not be the one opened last,
            ' and gives Nothing when there is no explorer.
            Return Explorers(Explorers.Count)
        End Function
    End Class

    Public Class [NameSpace]
        Friend ReadOnly Contacts As New MAPIFolder("Contacts")

        ''' <summary>
        ''' Only the Contacts folder is searched, there is no optional store ID, and a missing ID
        ''' throws ArgumentException; Outlook looks the ID up in the store and raises a COM error.
        ''' </summary>
        Public Function GetItemFromID(ByVal entryID As String) As Object
            For i As Integer = 1 To Contacts.Items.Count
                If Contacts.Items(i).EntryID = entryID Then Return Contacts.Items(i)
            Next
            Throw New ArgumentException("No item has the EntryID " & entryID)
        End Function
    End Class

    ''' <summary>What Outlook's collections have: Count and a 1-based Item.</summary>
    Public MustInherit Class OutlookCollection(Of T)
        Friend ReadOnly m_list As New List(Of T)

        Public Function Count() As Integer
            Return m_list.Count
        End Function

        ''' <summary>
        ''' An index outside the list throws ArgumentOutOfRangeException here, where Outlook raises
        ''' a COM error.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return m_list(index - 1)
            End Get
        End Property
    End Class

    Public Class Explorers
        Inherits OutlookCollection(Of Explorer)

        Public Function Add(ByVal folder As MAPIFolder) As Explorer
            m_list.Add(New Explorer With {.CurrentFolder = folder})
            Return Item(Count())
        End Function
    End Class

    Public Class Explorer
        Public Property CurrentFolder As MAPIFolder
        Public ReadOnly Property Selection As New Selection

        Public Sub ClearSelection()
            Selection.m_list.Clear()
        End Sub

        Public Sub AddToSelection(ByVal item As Object)
            Selection.m_list.Add(item)
        End Sub
    End Class

    Public Class Selection
        Inherits OutlookCollection(Of Object)
    End Class

    Public Class Inspector
    End Class

    Public Class MAPIFolder
        Public ReadOnly Property Name As String
        Public ReadOnly Property Items As Items

        Public Sub New(ByVal folderName As String)
            Name = folderName
            Items = New Items(Me)
        End Sub
    End Class

    Public Class Items
        Inherits OutlookCollection(Of Object)
        Private ReadOnly m_folder As MAPIFolder

        Friend Sub New(ByVal folder As MAPIFolder)
            m_folder = folder
        End Sub

        ''' <summary>A new item belongs to the folder but is in it only once it is saved.</summary>
        Public Function Add(ByVal type As OlItemType) As Object
            ' Any type other than olContactItem gives a MailItem here; Outlook makes an item of
            ' the type asked for.
            If type = OlItemType.olContactItem Then Return New ContactItem(m_folder)
            Return New MailItem(m_folder)
        End Function

        Friend Sub Put(ByVal item As Object)
            m_list.Add(item)
        End Sub
    End Class

    ''' <summary>What every Outlook item has: its folder, its EntryID and Save.</summary>
    Public MustInherit Class OutlookItem
        Private ReadOnly m_folder As MAPIFolder
        Public ReadOnly Property EntryID As String = ""

        Protected Sub New(ByVal folder As MAPIFolder)
            m_folder = folder
        End Sub

        Public Sub Save()
            If _EntryID = "" Then
                _EntryID = Guid.NewGuid().ToString("N").ToUpperInvariant()
                m_folder.Items.Put(Me)
            End If
        End Sub
    End Class

    Public Class MailItem
        Inherits OutlookItem
        Public ReadOnly Property Attachments As New Attachments

        Friend Sub New(ByVal folder As MAPIFolder)
            MyBase.New(folder)
        End Sub
    End Class

    Public Class Attachments
        Inherits OutlookCollection(Of Attachment)
    End Class

    Public Class Attachment
        Private ReadOnly m_content As String

        Friend Sub New(ByVal content As String)
            m_content = content
        End Sub

        Public Sub SaveAsFile(ByVal path As String)
            ' The text is written as UTF-8 without a byte-order mark; Outlook saves the
            ' attachment's own bytes.
            File.WriteAllText(path, m_content)
        End Sub
    End Class

    Public Class ContactItem
        Inherits OutlookItem

        Private m_fullName As String = ""
        Private m_fileAs As String = ""
        Private m_picture As Byte()

        Friend Sub New(ByVal folder As MAPIFolder)
            MyBase.New(folder)
        End Sub

        Public Property Account As String = ""
        Public Property Anniversary As Date = #1/1/4501#
        Public Property AssistantName As String = ""
        Public Property AssistantTelephoneNumber As String = ""
        Public Property BillingInformation As String = ""
        Public Property Birthday As Date = #1/1/4501#
        Public Property Body As String = ""
        Public Property Business2TelephoneNumber As String = ""
        Public Property BusinessAddressCity As String = ""
        Public Property BusinessAddressCountry As String = ""
        Public Property BusinessAddressPostalCode As String = ""
        Public Property BusinessAddressPostOfficeBox As String = ""
        Public Property BusinessAddressState As String = ""
        Public Property BusinessAddressStreet As String = ""
        Public Property BusinessFaxNumber As String = ""
        Public Property BusinessHomePage As String = ""
        Public Property BusinessTelephoneNumber As String = ""
        Public Property CallbackTelephoneNumber As String = ""
        Public Property CarTelephoneNumber As String = ""
        Public Property Categories As String = ""
        Public Property Children As String = ""
        Public Property Companies As String = ""
        Public Property CompanyMainTelephoneNumber As String = ""
        Public Property CompanyName As String = ""
        Public Property ComputerNetworkName As String = ""
        Public Property CustomerID As String = ""
        Public Property Department As String = ""
        Public Property Email1Address As String = ""
        Public Property Email1AddressType As String = ""
        Public Property Email1DisplayName As String = ""
        Public Property Email2Address As String = ""
        Public Property Email2AddressType As String = ""
        Public Property Email2DisplayName As String = ""
        Public Property Email3Address As String = ""
        Public Property Email3AddressType As String = ""
        Public Property Email3DisplayName As String = ""
        Public Property FirstName As String = ""
        Public Property FTPSite As String = ""
        Public Property Gender As String = ""
        Public Property GovernmentIDNumber As String = ""
        Public Property Hobby As String = ""
        Public Property Home2TelephoneNumber As String = ""
        Public Property HomeAddressCity As String = ""
        Public Property HomeAddressCountry As String = ""
        Public Property HomeAddressPostalCode As String = ""
        Public Property HomeAddressPostOfficeBox As String = ""
        Public Property HomeAddressState As String = ""
        Public Property HomeAddressStreet As String = ""
        Public Property HomeFaxNumber As String = ""
        Public Property HomeTelephoneNumber As String = ""
        Public Property Initials As String = ""
        Public Property InternetFreeBusyAddress As String = ""
        Public Property ISDNNumber As String = ""
        Public Property JobTitle As String = ""
        Public Property Language As String = ""
        Public Property LastName As String = ""
        Public Property MailingAddressCity As String = ""
        Public Property MailingAddressCountry As String = ""
        Public Property MailingAddressPostalCode As String = ""
        Public Property MailingAddressPostOfficeBox As String = ""
        Public Property MailingAddressState As String = ""
        Public Property MailingAddressStreet As String = ""
        Public Property ManagerName As String = ""
        Public Property MiddleName As String = ""
        Public Property Mileage As String = ""
        Public Property MobileTelephoneNumber As String = ""
        Public Property NetMeetingAlias As String = ""
        Public Property NetMeetingServer As String = ""
        Public Property NickName As String = ""
        Public Property OfficeLocation As String = ""
        Public Property OrganizationalIDNumber As String = ""
        Public Property OtherAddressCity As String = ""
        Public Property OtherAddressCountry As String = ""
        Public Property OtherAddressPostalCode As String = ""
        Public Property OtherAddressPostOfficeBox As String = ""
        Public Property OtherAddressState As String = ""
        Public Property OtherAddressStreet As String = ""
        Public Property OtherFaxNumber As String = ""
        Public Property OtherTelephoneNumber As String = ""
        Public Property PagerNumber As String = ""
        Public Property PersonalHomePage As String = ""
        Public Property PrimaryTelephoneNumber As String = ""
        Public Property Profession As String = ""
        Public Property RadioTelephoneNumber As String = ""
        Public Property ReferredBy As String = ""
        Public Property Sensitivity As OlSensitivity = OlSensitivity.olNormal
        Public Property Spouse As String = ""
        Public Property Suffix As String = ""
        Public Property TelexNumber As String = ""
        Public Property Title As String = ""
        Public Property TTYTDDTelephoneNumber As String = ""
        Public Property User1 As String = ""
        Public Property User2 As String = ""
        Public Property User3 As String = ""
        Public Property User4 As String = ""
        Public Property UserCertificate As String = ""
        Public Property WebPage As String = ""
        Public Property YomiCompanyName As String = ""
        Public Property YomiFirstName As String = ""
        Public Property YomiLastName As String = ""

        Public ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olContact

        ''' <summary>Until it is set, the name parts joined.</summary>
        Public Property FullName As String
            Get
                If m_fullName <> "" Then Return m_fullName
                Return JoinParts(" ", Title, FirstName, MiddleName, LastName, Suffix)
            End Get
            Set(ByVal value As String)
                m_fullName = value
            End Set
        End Property

        ''' <summary>Until it is set, "LastName, FirstName", else FullName, else CompanyName.</summary>
        Public Property FileAs As String
            Get
                If m_fileAs <> "" Then Return m_fileAs
                If LastName <> "" Then Return JoinParts(", ", LastName, FirstName)
                If FullName <> "" Then Return FullName
                Return CompanyName
            End Get
            Set(ByVal value As String)
                m_fileAs = value
            End Set
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return FullName
            End Get
        End Property

        Public ReadOnly Property FullNameAndCompany As String
            Get
                Return FullName & vbCrLf & CompanyName
            End Get
        End Property

        Public Property BusinessAddress As String
            Get
                Return MakeAddress(BusinessAddressStreet, BusinessAddressCity, BusinessAddressState, BusinessAddressPostalCode, BusinessAddressCountry)
            End Get
            Set(ByVal value As String)
                KeepAddress(value, BusinessAddress)
            End Set
        End Property

        Public Property HomeAddress As String
            Get
                Return MakeAddress(HomeAddressStreet, HomeAddressCity, HomeAddressState, HomeAddressPostalCode, HomeAddressCountry)
            End Get
            Set(ByVal value As String)
                KeepAddress(value, HomeAddress)
            End Set
        End Property

        Public Property OtherAddress As String
            Get
                Return MakeAddress(OtherAddressStreet, OtherAddressCity, OtherAddressState, OtherAddressPostalCode, OtherAddressCountry)
            End Get
            Set(ByVal value As String)
                KeepAddress(value, OtherAddress)
            End Set
        End Property

        Public ReadOnly Property HasPicture As Boolean
            Get
                Return m_picture IsNot Nothing
            End Get
        End Property

        Public Sub AddPicture(ByVal path As String)
            m_picture = File.ReadAllBytes(path)
        End Sub

        ''' <summary>A mail whose attachment is this contact's vCard, the picture as a folded base64 PHOTO block.</summary>
        Public Function ForwardAsVcard() As MailItem
            ' Only N, FN and PHOTO are written; Outlook's vCard also carries the contact's other
            ' fields, such as its company, phone numbers, e-mail addresses and postal addresses.
            Dim card As String = "BEGIN:VCARD" & vbCrLf & "VERSION:2.1" & vbCrLf & "N:" & LastName & ";" & FirstName & vbCrLf & "FN:" & FullName & vbCrLf
            If HasPicture Then
                card &= "PHOTO;ENCODING=BASE64:" & vbCrLf
                Dim data As String = Convert.ToBase64String(m_picture)
                For i As Integer = 0 To data.Length - 1 Step 76
                    card &= "  " & data.Substring(i, Math.Min(76, data.Length - i)) & vbCrLf
                Next
            End If
            ' The mail has no folder, so calling Save on it fails here with a null reference;
            ' Outlook saves such a mail to Drafts.
            Dim mail As New MailItem(Nothing)
            mail.Attachments.m_list.Add(New Attachment(card & "END:VCARD" & vbCrLf))
            Return mail
        End Function

        Private Shared Function JoinParts(ByVal separator As String, ByVal ParamArray parts() As String) As String
            Return String.Join(separator, parts.Where(Function(part) part <> ""))
        End Function

        ''' <summary>Outlook parses a new address into its parts; the project only writes back, as a ByRef argument, the one it read.</summary>
        Private Shared Sub KeepAddress(ByVal value As String, ByVal current As String)
            If value <> current Then Throw New NotSupportedException("The stand-in does not parse a new address into its parts.")
        End Sub

        ''' <summary>The street; the city, state and postal code; the country, on lines.</summary>
        Private Shared Function MakeAddress(ByVal street As String, ByVal city As String, ByVal state As String, ByVal postalCode As String, ByVal country As String) As String
            Return JoinParts(vbCrLf, street, JoinParts(", ", city, JoinParts(" ", state, postalCode)), country)
        End Function
    End Class

End Namespace
