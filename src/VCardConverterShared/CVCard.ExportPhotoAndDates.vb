' Builds single vCard property lines (revision, class, URL, photo, birthday, anniversary, product
' id) from a late-bound Outlook contact. Each export function returns either one CRLF-terminated
' line or an empty string, so the caller can join the results directly. The photo takes the
' longest path: ExportPhoto has Outlook forward the contact as a vCard and saves the first
' attachment to a temporary file. GetPhotoPortion then pulls the PHOTO property out of that file,
' and ValidateImage keeps it only if its data decodes as Base64. Most functions show errors
' through YSUtil_MsgBox instead of raising them.
Option Compare Text
Option Explicit On

Imports Microsoft.Office.Interop.Outlook
Imports ElnetoShared.CYSUtil
Imports System.IO
Imports System.Data.SqlClient

Namespace VCardConverterShared

Partial Public Class CVCard
#Region "Export Fields"

    Private Function ExportRevision() As String

        On Error GoTo ErrorHandler

        Dim sRevision As String
        sRevision = "REV:"
        ' DateString gives the current system date, so REV records the date of export, not
        ' anything read from the contact.
        sRevision &= DateString & vbCrLf

        Return sRevision

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.ExportRevision")

    End Function

    Private Function ExportClass(ByRef contact As Object) As String
        On Error GoTo ErrorHandler

        Dim myClassLine As String

        ' The test reads Class, but the value written comes from Sensitivity: normal is PUBLIC,
        ' personal and private are PRIVATE, confidential is CONFIDENTIAL.
        If Len(contact.Class) > 0 Then
            ' Choose is 1-based, so Sensitivity values 0 to 3 are shifted up by one; for example,
            ' Sensitivity 3 picks the fourth entry, CONFIDENTIAL. An index outside 1 to 4 makes
            ' Choose return Nothing, which concatenates as nothing after CLASS:.
            myClassLine = "CLASS:" & Choose(contact.Sensitivity + 1, "PUBLIC", "PRIVATE", "PRIVATE", "CONFIDENTIAL") & vbCrLf
        Else
            myClassLine = ""
        End If

        Return myClassLine

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.ExportClass")
        YSUtil_MsgBox("Error after processing: " & myClassLine & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportCalss")
    End Function

    Private Function ExportURL(ByRef contact As Object) As String
        On Error GoTo ErrorHandler
        Dim myURL As String

        If Len(contact.WebPage) > 0 Then
            ' The web page text is copied into the line unchanged.
            myURL = "URL:" & contact.WebPage & vbCrLf
        Else
            myURL = ""
        End If

        Return myURL

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.ExportURL")
        YSUtil_MsgBox("Error after processing: " & myURL & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportURL")
    End Function

    Private Function ExportPhoto(ByRef contact As Object) As String
        On Error GoTo ErrorHandler

        Dim myPhotoPortion As String

        If contact.HasPicture Then
            ' The photo comes from the vCard file Outlook generates for the contact rather than
            ' from the contact object itself, and only attachment 1 is read.
            Dim myMailItem As MailItem = contact.ForwardAsVcard
            Dim myAttachment As Attachment = myMailItem.Attachments.Item(1)

            ' GetTempFileName creates an empty file with a unique name. SaveAsFile writes the
            ' vCard into it, and DeleteFile removes it once the photo text has been read.
            Dim myVCardFilePath As String = My.Computer.FileSystem.GetTempFileName()
            myAttachment.SaveAsFile(myVCardFilePath)
            myAttachment = Nothing

            myPhotoPortion = GetPhotoPortion(myVCardFilePath)

            My.Computer.FileSystem.DeleteFile(myVCardFilePath)

            myMailItem = Nothing
        Else
            myPhotoPortion = ""
        End If

        Return myPhotoPortion

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.ExportPhoto")
        YSUtil_MsgBox("Error during processing for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportURL")
    End Function

    Private Function GetPhotoPortion(ByVal myVCardFilePath As String) As String
        On Error GoTo ErrorHandler

        Dim myReader As StreamReader
        Dim myLine As String
        Dim myPhotoPortion As String
        Dim PhotoFound As Boolean

        myPhotoPortion = ("")

        If My.Computer.FileSystem.FileExists(myVCardFilePath) Then
            myReader = New IO.StreamReader(myVCardFilePath)

            PhotoFound = False

            Do While Not myReader.EndOfStream
                myLine = myReader.ReadLine

                ' A line starting with PHOTO in any case starts a new portion and replaces
                ' anything collected so far. Later lines are appended until one contains a colon,
                ' which is taken as the next property. Folded Base64 lines have no colon, so they
                ' stay, indentation included. For example, "PHOTO;ENCODING=b;TYPE=JPEG:/9j/4AAQ",
                ' " SkZJRg", "END:VCARD" yields the first two lines.
                If myLine.StartsWith("PHOTO", StringComparison.InvariantCultureIgnoreCase) Then
                    myPhotoPortion = myLine & vbCrLf
                    PhotoFound = True
                Else
                    If PhotoFound Then
                        If myLine.Contains(":") Then
                            Exit Do
                        Else
                            myPhotoPortion = myPhotoPortion & myLine & vbCrLf
                        End If
                    End If
                End If

            Loop

            myReader.Close()
            myReader.Dispose()
            myReader = Nothing

            ' The portion is returned only if its data decodes; otherwise the contact gets no
            ' PHOTO line.
            If ValidateImage(myPhotoPortion) = False Then
                myPhotoPortion = ""
            End If

        End If

        Return myPhotoPortion

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.GetPhotoPortion")
        If Not myReader Is Nothing Then
            myReader.Close()
            myReader = Nothing
        End If

    End Function

    ''' <summary>
    ''' Takes everything after the last colon in the portion, including the CRLFs and indentation of
    ''' folded lines. It returns True only if Convert.FromBase64String accepts that text; because
    ''' the decoder ignores whitespace, folding does not fail the check. The decoded bytes are never
    ''' inspected as an image.
    ''' </summary>
    Private Function ValidateImage(ByVal myPhotoPortion As String) As Boolean
        On Error GoTo ErrorHandler

        Dim myBase64Image As String
        Dim myStartIndexofBase64Image As Integer
        Dim myImageBytes As Byte()


        ' Setting the result first lets the handler return False through the function name when
        ' decoding throws.
        ValidateImage = False

        myStartIndexofBase64Image = myPhotoPortion.LastIndexOf(":")
        myBase64Image = myPhotoPortion.Substring(myStartIndexofBase64Image + 1)

        myImageBytes = Convert.FromBase64String(myBase64Image)

        Return True


ErrorHandler:
        Return ValidateImage

    End Function

    Private Function ExportBDay(ByRef contact As Object) As String
        On Error GoTo ErrorHandler

        Dim myBDay As String = ""

        ' A birthday that is present but not a date leaves myBDay at its empty initial value.
        If Len(contact.Birthday) > 0 Then
            If IsDate(contact.Birthday) Then
                Dim myDate As Date
                myDate = contact.Birthday
                ' Builds a yyyymmdd value, adding a leading zero to a one-digit month or day; for
                ' example, 7 March 1985 gives BDAY:19850307.
                myBDay = "BDAY:" & Year(myDate)

                ' A year of 4501 produces no BDAY line at all. Under Option Compare Text this
                ' comparison is case-insensitive.
                If myBDay = "BDAY:4501" Then
                    myBDay = ""
                Else
                    If Len(Convert.ToString(Month(myDate))) = 1 Then
                        myBDay = myBDay & "0" & Month(myDate)
                    Else
                        myBDay = myBDay & Month(myDate)
                    End If

                    If Len(Convert.ToString(Day(myDate))) = 1 Then
                        myBDay = myBDay & "0" & Day(myDate)
                    Else
                        myBDay = myBDay & Day(myDate)
                    End If

                    myBDay &= vbCrLf
                End If
            End If
        Else
            myBDay = ""
        End If

        Return myBDay

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.ExportBDay")
        YSUtil_MsgBox("Error after processing: " & myBDay & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportBDay")

    End Function

    Private Function ExportAnniversary(ByRef contact As Object) As String
        On Error GoTo ErrorHandler

        Dim myAnniversary As String = ""

        If Len(contact.Anniversary) > 0 Then
            If IsDate(contact.Anniversary) Then
                Dim myDate As Date
                myDate = contact.Anniversary
                ' Follows the same steps as ExportBDay; for example, 25 December 2010 gives
                ' ANNIVERSARY:20101225, and year 4501 gives no line.
                myAnniversary = "ANNIVERSARY:" & Year(myDate)

                If myAnniversary = "ANNIVERSARY:4501" Then
                    myAnniversary = ""
                Else
                    If Len(Convert.ToString(Month(myDate))) = 1 Then
                        myAnniversary = myAnniversary & "0" & Month(myDate)
                    Else
                        myAnniversary = myAnniversary & Month(myDate)
                    End If

                    If Len(Convert.ToString(Day(myDate))) = 1 Then
                        myAnniversary = myAnniversary & "0" & Day(myDate)
                    Else
                        myAnniversary = myAnniversary & Day(myDate)
                    End If

                    myAnniversary &= vbCrLf
                End If
            End If
        End If

        Return myAnniversary

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.ExportAnniversary")
        YSUtil_MsgBox("Error after processing: " & myAnniversary & " for " & contact.FullNameAndCompany, MsgBoxResult.Ok, "VCardConverter.ExportAnniversary")

    End Function

    Private Function ExportProdID() As String


        ExportProdID = "PRODID:-//Elneto Software//Vcard Converter Version " & My.Application.Info.Version.ToString & "//EN" & vbCrLf

    End Function

#End Region

End Class
End Namespace
