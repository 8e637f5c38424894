' Looks up whether a contact already exists in an Outlook folder, writes report, vCard and CSV
' text files, and merges new string or date values into existing ones. IsContactPresent filters a
' Redemption MAPI table of the folder's items by the sought contact's name fields. It scans the
' matching rows, accepts the first row that meets its matching rules, and resolves that row's
' entry ID to the item through m_olNamespace. UpdateStringValue and UpdateDateValue log each
' overwritten value by appending to the report file at m_fullPathName. Option Compare Text makes
' the = and <> string comparisons below case-insensitive.
Option Compare Text

Imports System.Text
imports Redemption
imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports ElnetoShared
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace VCardConverterShared
Partial Public Class CVCard
#Region " Fields:  Private "
#End Region

#Region " Methods:  Private "

#Region " IsContactPresent "
	Private Function IsContactPresent(ByRef lookForContact As Object, _
									  ByRef inFolder As Outlook.MAPIFolder, _
									  ByRef foundContact As Object) As Boolean
									  
		' Five column tags, indices 0 to 4. GetRow returns values in this order, so row(0) to
		' row(4) in the loop depend on it: last name, first name, company, FileAs, entry ID.
		Dim aProps(4) As Integer
		Dim MapiTbl As MAPITable
		Dim fil As Redemption.TableFilter
		Dim fil_or As Redemption.RestrictionOr
		Dim fil_content As Redemption.RestrictionContent
		Dim fil_content2 As Redemption.RestrictionContent
		Dim fil_content3 As Redemption.RestrictionContent
		Dim fil_content4 As Redemption.RestrictionContent

		Dim j As Integer
		Dim objRow As Object = Nothing
		Dim entryIDText As String
		Dim FirstNameFound As Boolean
		Dim LastNameFound As Boolean
		Dim CompanyNameFound As Boolean
		Dim FileAsFound As Boolean
		Dim FoundAndMatched As Boolean
		Dim FileAsMatch As Boolean
		Dim rowFound As Boolean
		Dim cn As Boolean
		Dim Email1Addr As Boolean
		Dim EntryID As Object
		Dim outItems As Outlook.Items

		Dim objItem As Object
		Dim objSafeItem As Object

		Dim FirstNameName As Integer
		Dim LastNameName As Integer
		Dim CompanyNameName As Integer
		Dim FileAsName As Integer
		Dim EntryIDName As Integer

		Dim FullNameName As Integer
		Dim FullName As String

		On Error GoTo err_handler

		' lastLineNumber records the last step reached, and err_handler shows it. After an error
		' the function returns False.
		Dim lastLineNumber As Integer = 2

		FoundAndMatched = False
		EntryID = Nothing
		' An empty folder skips the whole search and returns False with foundContact untouched.
		outItems = inFolder.Items
		lastLineNumber = 4
		If outItems.Count > 0 Then

			lastLineNumber = 6
			MapiTbl = CreateObject("SSOutlook.SSMAPITable")
			MapiTbl.Item = outItems

			lastLineNumber = 8
			' These fixed tags are the ones the filter compares against the sought contact's
			' LastName, FirstName and CompanyName.
			FirstNameName = &H3A06001E
			LastNameName = &H3A11001E
			CompanyNameName = &H3A16001E
			objItem = outItems(1)
			objSafeItem = CreateObject("SSOutlook.SSSafeContactItem")
			objSafeItem.Item = objItem
			' The FileAs tag is resolved at run time from the named property on the sought
			' contact, not fixed like the other tags.
			FileAsName = lookForContact.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H8005) Or 30
			EntryIDName = &HFFF0102

			lastLineNumber = 10
			fil = MapiTbl.Filter
			fil.Clear()
			lastLineNumber = 12
			' Under the OR restriction, a row qualifies if any one non-empty field loosely
			' matches, so the table yields a broad candidate set. The loop below then decides
			' acceptance with exact comparisons.
			fil_or = fil.SetKind(Redemption.RestrictionKind.RES_OR)
			' If all four search fields are empty, no restriction is added, no row is scanned and
			' False is returned.
			Dim foundSomething As Boolean = False
			lastLineNumber = 14
			If lookForContact.LastName <> "" Then
				fil_content = fil_or.Add(RestrictionKind.RES_CONTENT)
				fil_content.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE
				fil_content.ulPropTag = LastNameName
				fil_content.lpProp = lookForContact.LastName
				foundSomething = True
			End If
			lastLineNumber = 16
			If lookForContact.FirstName <> "" Then
				fil_content2 = fil_or.Add(RestrictionKind.RES_CONTENT)
				fil_content2.ulFuzzyLevel = ContentFuzzyLevel.FL_LOOSE
				fil_content2.ulPropTag = FirstNameName
				fil_content2.lpProp = lookForContact.FirstName
				foundSomething = True
			End If
			lastLineNumber = 18
			If lookForContact.CompanyName <> "" Then
				fil_content3 = fil_or.Add(Redemption.RestrictionKind.RES_CONTENT)
				fil_content3.ulFuzzyLevel = ContentFuzzyLevel.FL_LOOSE
				fil_content3.ulPropTag = CompanyNameName
				fil_content3.lpProp = lookForContact.CompanyName
				foundSomething = True
			End If
			lastLineNumber = 20
			If lookForContact.FileAs <> "" Then
				fil_content4 = fil_or.Add(Redemption.RestrictionKind.RES_CONTENT)
				fil_content4.ulFuzzyLevel = ContentFuzzyLevel.FL_LOOSE
				fil_content4.ulPropTag = FileAsName
				fil_content4.lpProp = lookForContact.FileAs
				foundSomething = True
			End If

			lastLineNumber = 22
			aProps(0) = LastNameName
			aProps(1) = FirstNameName
			aProps(2) = CompanyNameName
			aProps(3) = FileAsName
			aProps(4) = EntryIDName

			lastLineNumber = 24
			' The columns must be set before GetRow is called, and their order fixes the row
			' indices used below.
			MapiTbl.Columns = aProps.Clone()


			lastLineNumber = 26
			Call WriteToLog("IsContactPresent", "LookFor FirstName: " & lookForContact.FirstName)
			Call WriteToLog("IsContactPresent", "LookFor LastName: " & lookForContact.LastName)
			Call WriteToLog("IsContactPresent", "LookFor FileAs: " & lookForContact.FileAs)
			Call WriteToLog("IsContactPresent", "LookFor CompanyName: " & lookForContact.CompanyName)
			Call WriteToLog("IsContactPresent", "LookFor FullName: " & lookForContact.FullName)
			Call WriteToLog("IsContactPresent", "LookFor Email1Address: " & lookForContact.Email1Address)

			lastLineNumber = 28

			If foundSomething Then

				' FindFirst and FindNext move through the rows that satisfy the filter. The loop
				' ends when none remain or when a row is accepted.
				rowFound = fil.FindFirst(True)
				Do While rowFound
					lastLineNumber = 30
					Dim row As Object = MapiTbl.GetRow

					' Decide whether to continue looking and when we found match
					lastLineNumber = 32
					' The flags are reset for every row so that a match on an earlier row cannot
					' carry over.
					LastNameFound = False
					FirstNameFound = False
					CompanyNameFound = False

					' When TypeName is "Error", the row has no value for that column, so that
					' field is skipped and cannot match.
					If TypeName(row(0)) <> "Error" Then
						If lookForContact.LastName <> "" Then
							' The comparison is case-insensitive under Option Compare Text. For
							' example, sought "Smith" matches a row holding "SMITH".
							If row(0) = lookForContact.LastName Then
								Call WriteToLog("IsContactPresent", "LastName matched: " & lookForContact.LastName & " and " & row(0))
								LastNameFound = True
							End If
						End If
					End If
					If TypeName(row(1)) <> "Error" Then
						If lookForContact.FirstName <> "" Then
							If row(1) = lookForContact.FirstName Then
								Call WriteToLog("IsContactPresent", "FirstName matched: " & lookForContact.FirstName & " and " & row(1))
								FirstNameFound = True
							End If
						End If
					End If
					If TypeName(row(2)) <> "Error" Then
						If lookForContact.CompanyName <> "" Then
							If row(2) = lookForContact.CompanyName Then
								Call WriteToLog("FindContact", "CompanyName matched: " & lookForContact.CompanyName & " and " & row(2))
								CompanyNameFound = True
							End If
						End If
					End If

					FileAsMatch = False
					If TypeName(row(3)) <> "Error" Then
						If lookForContact.FileAs <> "" Then
							If row(3) = lookForContact.FileAs Then
								Call WriteToLog("FindContact", "FileAs matched: " & lookForContact.FileAs & " and " & row(3))
								FileAsMatch = True
							End If
						End If
					End If

					' Example: sought Ann/Lee/Acme accepts a row Ann/Lee/Acme here. A row
					' Ann/Lee/Beta is rejected by name and can still be accepted only through a
					' FileAs match.
					If LastNameFound And FirstNameFound And CompanyNameFound Then
						FoundAndMatched = True
						EntryID = row(4)
						' Setting rowFound to False ends the loop at the first accepted row.
						rowFound = False

					Else
						' First and last name alone count as a match only when the sought contact
						' has no company name, so a differing company is no match. Otherwise only a
						' FileAs match is accepted.
						If LastNameFound And FirstNameFound And lookForContact.CompanyName = "" Then
							FoundAndMatched = True
							EntryID = row(4)
							rowFound = False
						Else
							If FileAsMatch Then
								FoundAndMatched = True
								EntryID = row(4)
								rowFound = False
							End If
						End If
					End If

					' The cursor advances only while no row has been accepted.
					If rowFound Then
						lastLineNumber = 38
						rowFound = fil.FindNext(True)
					End If


				Loop

				' row(4) holds the entry ID. It is turned into text and resolved to the Outlook
				' item, and foundContact is assigned only on this path.
				If FoundAndMatched Then
					lastLineNumber = 40
					entryIDText = m_utils.HrArrayToString(EntryID)
					lastLineNumber = 42
					foundContact = m_olNamespace.GetItemFromID(entryIDText)
					lastLineNumber = 46
					Call WriteToLog("FindContact", "Found contact: " & foundContact.FirstName & " " & foundContact.LastName & " [" & foundContact.CompanyName & "]")
				End If

				lastLineNumber = 50
				fil_content = Nothing
				fil_content2 = Nothing
				fil_content3 = Nothing
				fil_content4 = Nothing
				fil_or = Nothing
				fil = nothing
				objSafeItem = Nothing
				MapiTbl = Nothing

			End If
		End If
		outItems = Nothing
		Return FoundAndMatched

		err_handler:

		CYSUtil.YSUtil_MsgBox("Error occurred at line " & lastLineNumber & "; Reason: " & Err.Description, 0, "VCardConverter.IsContactPresent")


	End Function
#End Region

#Region " WriteToReportFile "
	''' <summary>
	''' Appends to an existing report file or creates a new one, writing one line per call that is
	''' prefixed with the current date and time and a tab. Errors are not caught here, so they reach
	''' the caller's handler, if any.
	''' </summary>
	Private Sub WriteToReportFile(ByRef fullPathName As String, _
								  ByRef Content As String)

		Dim objStrW As System.IO.StreamWriter
		If My.Computer.FileSystem.FileExists(fullPathName) Then
			objStrW = New System.IO.StreamWriter(fullPathName, True)
		Else
			objStrW = New System.IO.StreamWriter(fullPathName, False)
		End If

		objStrW.WriteLine(Now & vbTab & Content)
		objStrW.Close()


	End Sub
#End Region

#Region " WriteToVCFFile "
	''' <summary>
	''' Writes the whole content plus a line terminator in the system default encoding. Returns True
	''' on success.
	''' </summary>
	Private Function WriteToVCFFile(ByRef fullPathName As String, _
									ByRef Content As String) As Boolean
		On Error GoTo err_handler
		Dim objStrW As System.IO.StreamWriter
		objStrW = New System.IO.StreamWriter(fullPathName, False, System.Text.Encoding.Default)

		objStrW.WriteLine(Content)
		objStrW.Close()

		Return True
		' On failure a warning is shown and False is returned. An existing file (OverwriteWanted) is replaced.
		err_handler:
		CYSUtil.YSUtil_MsgBox("Warning: Could not write to file '" & fullPathName & "'.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.WriteToVCFFile")
		Err.Clear()
		' A file opened before the failure is closed; an error in closing it is passed over.
		On Error GoTo -1
		On Error Resume Next
		objStrW.Close()
	End Function
#End Region

#Region " WriteToCSVFile "
	''' <summary>
	''' Appends one line per call and creates the file on the first call, so repeated calls build up
	''' the CSV rows in call order. Uses the system default encoding.
	''' </summary>
	Private Function WriteToCSVFile(ByRef fullPathName As String, _
									ByRef Content As String) As Boolean
		On Error GoTo err_handler
		Dim objStrW As System.IO.StreamWriter
		If My.Computer.FileSystem.FileExists(fullPathName) Then
			objStrW = New System.IO.StreamWriter(fullPathName, True, System.Text.Encoding.Default)
		Else
			objStrW = New System.IO.StreamWriter(fullPathName, False, System.Text.Encoding.Default)
		End If

		objStrW.WriteLine(Content)
		objStrW.Close()

		Return True
		' On failure a warning is shown and the function falls through, returning False.
		err_handler:
		CYSUtil.YSUtil_MsgBox("Warning: Could not write to file '" & fullPathName & "'.  Reason: " & Err.Description, MsgBoxResult.Ok, "VCardConverter.WriteToCSVFile")
		Err.Clear()
	End Function
#End Region

#Region " UpdateStringValue "
	''' <summary>
	''' Merges newValue into originalValue, which is passed ByRef and so also changes in the caller.
	''' An empty newValue changes nothing, and writeIt keeps the caller's value. An empty original
	''' takes the new value without logging. An equal value sets writeIt False. A different value
	''' logs the old one and replaces it. Example: original "Acme", new "Beta" writes "Overwriting
	''' Company for X: Acme" and returns "Beta" with writeIt True.
	''' </summary>
	Private Function UpdateStringValue(ByRef who As String, _
									   ByRef valueName As String, _
									   ByRef newValue As String, _
									   ByRef originalValue As String, _
									   ByRef writeIt As Boolean) As String
		If newValue <> "" Then
			writeIt = True
			If originalValue <> "" Then
				' Equality is case-insensitive, so "acme" versus "Acme" counts as unchanged and
				' nothing is logged.
				If newValue <> originalValue Then
					Call WriteToReportFile(m_fullPathName, "Overwriting " & valueName & " for " & who & ": " & originalValue)
				Else
					writeIt = False
				End If
			End If
			If writeIt Then
				originalValue = newValue
			End If
		End If
		Return originalValue
	End Function
#End Region

#Region " UpdateDateValue "
	''' <summary>
	''' Date counterpart of UpdateStringValue, in which CDate("1/1/4501") plays the part of the
	''' empty string.
	''' </summary>
	Private Function UpdateDateValue(ByRef who As String, _
								       ByRef valueName As String, _
								       ByRef newValue As Date, _
								       ByRef originalValue As Date, _
								       ByRef writeIt As Boolean) As Date
		' A new value equal to the marker date is ignored entirely, and an original equal to it is
		' replaced without a report line.
		If newValue <> CDate("1/1/4501") Then
			writeIt = True
			If originalValue <> CDate("1/1/4501") Then
				If newValue <> originalValue Then
					' Unlike the string version, the report line gives both the old and the new
					' value.
					Call WriteToReportFile(m_fullPathName, "Overwriting " & valueName & " for " & who & ": " & originalValue & " with " & newValue)
				Else
					writeIt = False
				End If
			End If
			If writeIt Then
				originalValue = newValue
			End If
		End If
		Return originalValue
	End Function
#End Region

#End Region

End Class
End Namespace
