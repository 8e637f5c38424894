' Moves Outlook contacts between Outlook folders and files: it exports a folder's contacts as
' vCard or CSV files, writes one contact to a .vcf file, and imports vCard or CSV files into a
' chosen Outlook folder. The caller sets OutlookVersion, LangStrings and olApp first.
' OutlookVersion decides whether a contact is read directly or through a wrapper COM object, and
' LangStrings supplies the user messages by numeric key. Single-contact export and CSV import
' check the trial state before working and add to the trial count afterward. CSV import parses the
' file into a DataTable and passes it to ImportCSVToOutlookContacts, sharing the new and updated
' counters with that step.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports ElnetoShared.CYSUtil
Imports C1.Win.C1SuperTooltip
Imports ElnetoShared.CLog
Imports ElnetoRegistration.CActivation
Imports ElnetoRegistration.CTrialException
Imports System.Runtime.InteropServices
Imports MERGEINFO

Namespace VCardConverterShared
Partial Public Class CVCard

	''' <summary>
	''' Only its first two characters are read, by UsingOutlook2003OrBetter, so it is expected to
	''' look like "9.0...", "10.0..." or "16.0...".
	''' </summary>
	Private m_olVersion As String
	''' <summary>
	''' Passed to YSUtil_GetHelpForControl with numeric keys, such as 29 and 30, to build the user
	''' messages. It must be set before any export shows a result.
	''' </summary>
	Private m_langStrings As Dictionary(Of String, String)

	Private m_fullPathName As String
	Private m_uniqueId As Integer
	Private m_olApp As Outlook.Application
	Private m_olNamespace As [NameSpace]
	Private m_utils As Redemption.MAPIUtils

	''' <summary>
	''' CSV import resets both counters before parsing and shows them in the two progress labels at
	''' the end. Only m_newContacts decides how many trial units are charged.
	''' </summary>
	Private m_updatedExistingContacts As Integer
	Private m_newContacts As Integer

	Private m_lookAheadLine As String

	''' <summary>
	''' These are the positions of the parts of a vCard ADR value, in the standard
	''' semicolon-separated order.
	''' </summary>
	Private Const ADR_PO_BOX As Short = 0
	Private Const ADR_EXTENDED_ADDRESS As Short = 1
	Private Const ADR_STREET As Short = 2
	Private Const ADR_CITY As Short = 3
	Private Const ADR_STATE As Short = 4
	Private Const ADR_POSTAL_CODE As Short = 5
	Private Const ADR_COUNTRY As Short = 6

	''' <summary>
	''' These are the positions of the parts of a vCard N value, in its semicolon-separated order.
	''' </summary>
	Private Const N_FAMILY_NAME As Short = 0
	Private Const N_GIVEN_NAME As Short = 1
	Private Const N_ADDITIONAL_NAME As Short = 2
	Private Const N_HONORIFIC_PREFIX As Short = 3
	Private Const N_HONORIFIC_SUFFIX As Short = 4

#Region "Windows API calls"
	Private Declare Function GetActiveWindow Lib "user32" () As Int32
	Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
#End Region

	Private Sub Class_Initialize()
		m_fullPathName = YSUtil_GetAppDataFolder(False) & "MergeReports.txt"
		' This is a late-bound creation by ProgID, so construction throws if that COM class is not
		' registered.
		m_utils = CreateObject("SSOutlook.SSMapiUtils")
	End Sub

	Public Sub New()
		MyBase.New()
		Class_Initialize()
	End Sub

	Private Sub Class_Terminate()
		m_olNamespace = Nothing
		m_olApp = Nothing
		m_utils = Nothing
	End Sub
	Public Property OutlookVersion() As String
		Get
			Return m_olVersion
		End Get
		Set(Value As String)
			m_olVersion = Value
		End Set
	End Property

	Public Property LangStrings() As Dictionary(Of String, String)
		Get
			Return m_langStrings
		End Get
		Set(Value As Dictionary(Of String, String))
			m_langStrings = Value
		End Set
	End Property
	''' <summary>
	''' Setting it also caches the MAPI namespace. Passing Nothing fails on the GetNamespace call.
	''' </summary>
	Public WriteOnly Property olApp() As Outlook.Application

		Set(Value As Outlook.Application)
			m_olApp = Value
			m_olNamespace = m_olApp.GetNamespace("MAPI")

		End Set
	End Property

	''' <summary>
	''' Traces: "9.0.0" gives "9." and False; "10.0" gives 10 and False; "11.0" or "16.0" give True.
	''' A value such as "8." is numeric but matches no case, so it stays False.
	''' </summary>
	Private Function UsingOutlook2003OrBetter() As Boolean
		On Error GoTo ErrHandler
		Dim majorRelease As String
		UsingOutlook2003OrBetter = False
		majorRelease = Left(m_olVersion, 2)
		If majorRelease = "9." Then
			' Using Outlook 2000
			UsingOutlook2003OrBetter = False
		ElseIf IsNumeric(majorRelease) Then
			Select Case CInt(majorRelease)
				Case 10
					UsingOutlook2003OrBetter = False
				Case Is >= 11
					UsingOutlook2003OrBetter = True
			End Select
		End If

		Exit Function
ErrHandler:
		' Any error is shown to the user and the function returns its default of False.
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "VCardConverter.UsingOutlook2003OrBetter")
		Exit Function
	End Function

	''' <summary>
	''' Counts and logs the folder's items, then hands them to ExportVCardContacts, which returns
	''' how many were written. The count is shown between language strings 29 and 30.
	''' </summary>
	Public Sub ExportVCards(ByRef olFolder As MAPIFolder, ByRef winFolder As String)
		On Error GoTo ErrHandler
		Dim olItems As Outlook.Items
		Dim contactQty As Integer
		Dim lastLineNumber As Short
		Dim path As String

		WriteToLog("ExportVCards", "User chose Outlook folder '" & olFolder.Name & "'")
		olItems = olFolder.Items

		WriteToLog("ExportVCards", "Contacts count: " & olItems.Count)

		' lastLineNumber is a progress marker (4, 10, 50), not a source line. The error message
		' reports the last marker reached.
		lastLineNumber = 4
		path = winFolder
		If path <> "" Then
			path = YSUtil_FixPath(path)
			WriteToLog("ExportVCards", "Path to write contacts to: " & path)
			lastLineNumber = 10
			'UPGRADE_WARNING: Screen property Screen.mousePointer has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
			Cursor.Current = Cursors.WaitCursor
			contactQty = ExportVCardContacts(olItems, path)
			lastLineNumber = 50
			'UPGRADE_WARNING: Screen property Screen.mousePointer has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
			Cursor.Current = Cursors.Default
		End If
		' When winFolder is empty, no export runs, but this message still appears with a count of
		' 0.
		MsgBox(YSUtil_GetHelpForControl(m_langStrings, 29) & contactQty & YSUtil_GetHelpForControl(m_langStrings, 30), MsgBoxStyle.MsgBoxSetForeground, "VCard Converter")
		WriteToLog("ExportVCards", "Done")
		Exit Sub
ErrHandler:
		'UPGRADE_WARNING: Screen property Screen.mousePointer has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
		Cursor.Current = Cursors.Default
		YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, 0, "VCardConverter.ExportVCards")
	End Sub

	''' <summary>
	''' Follows the same steps as ExportVCards, but writes through ExportCSVContacts.
	''' </summary>
	Public Sub ExportToCSV(ByRef olFolder As MAPIFolder, ByRef winFolder As String)
		On Error GoTo ErrHandler
		Dim olItems As Outlook.Items
		Dim contactQty As Integer
		Dim lastLineNumber As Short
		Dim path As String

		WriteToLog("ExportToCSV", "User chose Outlook folder '" & olFolder.Name & "'")
		olItems = olFolder.Items

		WriteToLog("ExportToCSV", "Contacts count: " & olItems.Count)

		lastLineNumber = 4
		path = winFolder
		If path <> "" Then
			path = YSUtil_FixPath(path)
			WriteToLog("ExportToCSV", "Path to write contacts to: " & path)
			lastLineNumber = 10
			'UPGRADE_WARNING: Screen property Screen.mousePointer has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
			Cursor.Current = Cursors.WaitCursor
			contactQty = ExportCSVContacts(olItems, path)
			lastLineNumber = 50
			'UPGRADE_WARNING: Screen property Screen.mousePointer has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
			Cursor.Current = Cursors.Default
		End If

		WriteToLog("ExportToCSV", "Done")
		MsgBox(YSUtil_GetHelpForControl(m_langStrings, 29) & contactQty & YSUtil_GetHelpForControl(m_langStrings, 30), MsgBoxStyle.MsgBoxSetForeground, "VCard Converter")
		Exit Sub
ErrHandler:
		'UPGRADE_WARNING: Screen property Screen.mousePointer has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
		Cursor.Current = Cursors.Default
		YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, 0, "VCardConverter.ExportToCSV")
	End Sub

	''' <summary>
	''' Writes one contact to a .vcf file named after its FileAs value. A used-up trial throws
	''' CTrialException to the caller. Other errors show a message and return False. A blank FileAs
	''' shows a message and writes nothing, but the trial is still charged and the result is True.
	''' </summary>
	Public Function ExportVCard(ByRef contactItem As Object, Optional ByRef winFolder As String = "") As Boolean
		Dim fileName As String
		Dim I As Integer
		Dim lastLineNumber As Integer
		Dim currentContact As Object
		Dim exportFolder As String
		Dim vcfContents As String
		Dim nRet As Boolean
		Dim fileAsMsg As String
		Dim bOverwriteWanted As Boolean
		Dim lic As ElnetoRegistration.CActivation
		Dim bIsTrialMode As Boolean
		Dim SVC As MsgBoxResult
		Dim sMsg As String
		Dim sTitle As String

		Try
			lastLineNumber = 10
			ExportVCard = True

			' IsTrialCountDone returns 0 when no trial exports are left. That case sets the result
			' to False before throwing.
			lic = New ElnetoRegistration.CActivation("VCardConverter", 29)
			bIsTrialMode = lic.IsInTrialMode
			If bIsTrialMode Then
				Dim count As Integer
				count = lic.IsTrialCountDone("VCard Converter", "VCardConverter", 29)
				If count = 0 Then
					' Count is done.
					lic = Nothing
					ExportVCard = False
					Throw New ElnetoRegistration.CTrialException
				End If
			End If


			' Below version 11, the contact is wrapped in SSSafeContactItem through its Item
			' property. Later code reads FileAs, Subject, FullName and CompanyName late-bound
			' (Option Strict Off), the same way on either object.
			If UsingOutlook2003OrBetter = True Then
				lastLineNumber = 12
				currentContact = contactItem
			Else
				lastLineNumber = 14
				currentContact = CreateObject("SSOutlook.SSSafeContactItem")

				lastLineNumber = 18
				currentContact.Item = contactItem
			End If

			exportFolder = winFolder
			If exportFolder = "" Then
				' With no folder given, the user's Documents folder is used.
				exportFolder = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\"
			End If
			' The trailing backslash lets the file name be appended straight to the folder.
			If Not exportFolder.EndsWith("\") Then
				exportFolder = exportFolder & "\"
			End If


			WriteToLog("ExportVCard", "Writing " & currentContact.FileAs & " to " & exportFolder)

			lastLineNumber = 20
			If currentContact.FileAs = "" Then
				YSUtil_MsgBox("Error occurred.  FileAs is blank for contact '" & currentContact.Subject & "'", MsgBoxResult.Ok, "VCardConverter.ExportVCard")
			Else
				' substitute illegal chars in the fileAs fields.
				fileName = currentContact.FileAs
				fileName = YSUtil_MakeValidFileName(fileName)
				' A multi-line FileAs becomes one line, so "Acme" CRLF "Sales" gives "Acme -
				' Sales".
				fileName = Replace(fileName, vbCrLf, " - ", Compare:=CompareMethod.Text)

				' Reads a per-user setting under the application title. When the setting is
				' missing, False is used, which keeps existing files.
				bOverwriteWanted = GetSetting(YSUtil_GetAppTitle(), "VCardConverter", "OverwriteWanted", False)
				If Not bOverwriteWanted Then
					Dim fileName2 As String

					fileName2 = fileName
					' For example, if "Smith, Ann.vcf" and "Smith, Ann-1.vcf" both exist, the
					' contact is saved as "Smith, Ann-2.vcf".
					I = 0
					Do While YSUtil_FileExists(exportFolder & fileName2 & ".vcf")
						I = I + 1
						fileName2 = fileName & "-" & CStr(I)
					Loop
					fileName = fileName2
				End If

				lastLineNumber = 30
				WriteToLog("ExportVCard", "Saving Contact: " & exportFolder & fileName & ".vcf")

				'Store the vcard as a string
				vcfContents = ExportContact(currentContact)

				'paste the string to the .vcf file using the FileAs Name 
				nRet = WriteToVCFFile(exportFolder & fileName & ".vcf", vcfContents)
				' If the write fails, the code tries again with FullName, or with CompanyName when
				' FullName is blank.
				If Not nRet Then
					'try Fullname
					If currentContact.FullName <> "" Then
						fileName = currentContact.FullName
						fileName = YSUtil_MakeValidFileName(fileName)
					Else
						fileName = currentContact.CompanyName
						fileName = YSUtil_MakeValidFileName(fileName)
					End If
					nRet = WriteToVCFFile(exportFolder & fileName & ".vcf", vcfContents)
					If Not nRet Then
						fileAsMsg = YSUtil_GetHelpForControl(m_langStrings, 32) & currentContact.FileAs
						' If both writes fail, the user chooses to go on or stop. Cancel leaves at
						' once and skips the trial charge, with the result still True.
						If MsgBox(fileAsMsg & YSUtil_GetHelpForControl(m_langStrings, 33), MsgBoxStyle.OkCancel Or MsgBoxStyle.MsgBoxSetForeground, "VCard Converter") = MsgBoxResult.Cancel Then
							currentContact = Nothing
							Exit Function
						End If
					End If
				End If
			End If

			'decrement trial count
			If bIsTrialMode Then
				' Each exported contact costs one trial unit. An expiry exception here is ignored.
				' Other errors are shown but do not fail the export.
				Try
					lic.IncrementTrialCount("VCard Converter", "VCardConverter", 29)
				Catch ex As ElnetoRegistration.CTrialException
					' trial is expired
				Catch ex As Exception
					sMsg = "Error Occurred.  Reason: " & ex.Message
					SVC = MsgBoxResult.Ok
					sTitle = "VCardConverter.ExportVCard"
					YSUtil_MsgBox(sMsg, SVC, sTitle)
				End Try
			End If

			lastLineNumber = 40
			currentContact = Nothing
			ExportVCard = True
		Catch ex As ElnetoRegistration.CTrialException
			Throw
		Catch ex As Exception
			'UPGRADE_WARNING: Screen property Screen.mousePointer has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
			Cursor.Current = Cursors.Default
			YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & ex.Message, 0, "VCardConverter.ExportVCard")
			ExportVCard = False
		End Try
	End Function

	Public Function ImportFromFile(ByRef fullPathName As String, ByRef progressLabel As Object, ByRef progressLabel2 As Object, ByRef olImportFolder As Outlook.MAPIFolder) As Boolean
		' ImportFromFile and ImportFromCSVFile pass their Object labels on as they are. With
		' Option Strict Off, ImportProcessCSVFile converts them to its label type at run time and
		' fails if they are another type.
		Return ImportVCardFromFile(fullPathName, progressLabel, progressLabel2, olImportFolder)
	End Function

	Public Function ImportFromCSVFile(ByRef fullPathName As String, ByRef progressLabel As Object, ByRef progressLabel2 As Object, ByRef olImportFolder As Outlook.MAPIFolder) As Boolean
		Return ImportProcessCSVFile(fullPathName, progressLabel, progressLabel2, olImportFolder)
	End Function

	''' <summary>
	''' Reads the first line as column names and the later lines as rows, then hands the table to
	''' ImportCSVToOutlookContacts. It returns True once the file is read, and False when the trial
	''' is used up, the header gives no columns or an error is shown.
	''' </summary>
	Private Function ImportProcessCSVFile(ByRef csvFile As String, ByRef progressLabel As C1.Win.C1SuperTooltip.C1SuperLabel, ByRef progressLabel2 As C1.Win.C1SuperTooltip.C1SuperLabel, ByRef olImportFolder As MAPIFolder) As Boolean
		Dim sr As StreamReader
		Dim textLine As String
		Dim lic As ElnetoRegistration.CActivation
		Dim bIsTrialMode As Boolean
		Dim SVC As MsgBoxResult

		' lIndex is the current row's column, and sField holds the text gathered so far.
		' bIsFirstLine becomes True once the header is read. The three flags mean: at the start of
		' a value, inside quotes, or after a closing quote or unquoted text while waiting for a
		' comma.
		Dim lIndex As Integer = 0
		Dim sField As String = String.Empty
		Dim bIsFirstLine As Boolean = False
		Dim lLastLineNumber As Integer = 2
		Dim oDT As New DataTable
		Dim oDR As DataRow = Nothing
		Dim bIsFirstChar As Boolean = True
		Dim bIsValueQuoted As Boolean = False
		Dim bIsQuotedEndOfValue As Boolean = False
		Dim sMsg As String
		Dim sTitle As String

		Try

			WriteToLog("ImportProcessCSVFile", "Started processing CSV file...")

			lic = New ElnetoRegistration.CActivation("VCardConverter", 29)
			bIsTrialMode = lic.IsInTrialMode
			If bIsTrialMode Then
				Dim count As Integer
				count = lic.IsTrialCountDone("VCard Converter", "VCardConverter", 29)
				' An exhausted trial returns False here without any message.
				If count = 0 Then
					' Count is done.
					lic = Nothing
					Exit Function
				End If
			End If

			lLastLineNumber = 4
			m_newContacts = 0
			m_updatedExistingContacts = 0
			progressLabel.Text = ""
			progressLabel2.Text = ""
			' Clearing and refreshing the labels, then DoEvents, lets the UI repaint before a long
			' read.
			progressLabel.Refresh()
			System.Windows.Forms.Application.DoEvents()

			lLastLineNumber = 6
			' Encoding.Default reads the file in the system's default code page.
			sr = New StreamReader(csvFile, Encoding.Default)

			lLastLineNumber = 8
			' In the data branch, parser state and sField carry over from line to line, so a
			' quoted value can continue on the next line. The line break that ReadLine drops is
			' put back inside a quoted value; outside one, the line break ends the row.
			While sr.EndOfStream = False
				textLine = sr.ReadLine()
				' The array holds the line's chars, one slot each (the bound is Length - 1).
				Dim oChars(textLine.Length - 1) As Char

				lLastLineNumber = 10
				With New StringReader(textLine)
					.Read(oChars, 0, oChars.Length)
				End With

				lLastLineNumber = 12
				If bIsFirstLine Then
					' A quoted value left open at the end of the last line goes on here, after its line
					' break. A row whose last line ended after a value, or after a comma, ends there.
					If bIsValueQuoted Then
						sField = sField & vbCrLf
					ElseIf bIsQuotedEndOfValue OrElse lIndex > 0 Then
						' For example, with a three-column header, the line Ann,Smith reaches here
						' with lIndex 1 and sField "Smith". Column 1 gets "Smith", column 2 stays
						' empty, and the row is added.
						oDR.Item(lIndex) = sField
						oDT.Rows.Add(oDR)
						oDT.AcceptChanges()

						lIndex = 0
						sField = String.Empty
						oDR = oDT.NewRow
						bIsFirstChar = True
						bIsQuotedEndOfValue = False
					End If
					If Not oChars Is Nothing AndAlso oChars.Length > 0 Then
						For oCharIndex As Int32 = 0 To oChars.Length - 1
							If bIsFirstChar Then
								If CType(oChars(oCharIndex), String) = """"c Then
									lLastLineNumber = 14
									bIsFirstChar = False
									bIsValueQuoted = True
									bIsQuotedEndOfValue = False
									lLastLineNumber = 16
								ElseIf CType(oChars(oCharIndex), String) = ","c Then
									lLastLineNumber = 18
									oDR.Item(lIndex) = ""
									bIsFirstChar = True
									bIsValueQuoted = False
									bIsQuotedEndOfValue = False
									lIndex = lIndex + 1
									lLastLineNumber = 20
									' A comma after the last header column ends the row. Any
									' further values on the same line start a new row.
									If lIndex > oDT.Columns.Count - 1 Then
										lLastLineNumber = 22
										lIndex = 0
										sField = String.Empty
										oDT.Rows.Add(oDR)
										oDT.AcceptChanges()

										oDR = oDT.NewRow
										lLastLineNumber = 24
									End If
								Else
									' An unquoted value is read up to the next comma, as the text
									' after a closing quote is. For example, "Ann",Smith,"x" fills
									' the columns with "Ann", "Smith" and "x".
									sField = sField & CType(oChars(oCharIndex), String)
									bIsFirstChar = False
									bIsQuotedEndOfValue = True
								End If
							ElseIf bIsValueQuoted Then
								If CType(oChars(oCharIndex), String) = """"c Then
									' A doubled quote stands for one quote in the value. A closing
									' quote on the last column ends the row at once. On any other
									' column the value waits in the bIsQuotedEndOfValue state for a
									' comma.
									If oCharIndex < oChars.Length - 1 AndAlso oChars(oCharIndex + 1) = """"c Then
										sField = sField & """"
										oCharIndex += 1
									ElseIf lIndex = oDT.Columns.Count - 1 Then
										oDR.Item(lIndex) = sField
										lIndex = 0
										sField = String.Empty
										oDT.Rows.Add(oDR)
										oDT.AcceptChanges()

										oDR = oDT.NewRow
										bIsFirstChar = True
										bIsQuotedEndOfValue = False
										bIsValueQuoted = False
									Else
										bIsQuotedEndOfValue = True
										bIsFirstChar = False
										bIsValueQuoted = False
									End If
								Else
									sField = sField & CType(oChars(oCharIndex), String)
								End If
							ElseIf bIsQuotedEndOfValue Then
								If CType(oChars(oCharIndex), String) = ","c Then
									lLastLineNumber = 26
									oDR.Item(lIndex) = sField
									lIndex = lIndex + 1
									sField = String.Empty

									' For example, with a two-column header, a,b,c stores a and b,
									' adds that row, and leaves "c" pending. At the next line
									' break, "c" becomes column 0 of a new row.
									If lIndex > oDT.Columns.Count - 1 Then
										lIndex = 0
										sField = String.Empty
										oDT.Rows.Add(oDR)
										oDT.AcceptChanges()

										oDR = oDT.NewRow
									End If
									bIsFirstChar = True
									bIsQuotedEndOfValue = False
									bIsValueQuoted = False
									lLastLineNumber = 28
								ElseIf CType(oChars(oCharIndex), String) = """"c Then
									' A quote met while waiting for a comma ends the row with the
									' text so far. It then opens a quoted value in column 0 of a
									' new row.
									oDR.Item(lIndex) = sField
									oDT.Rows.Add(oDR)
									oDT.AcceptChanges()

									lIndex = 0
									sField = String.Empty
									oDR = oDT.NewRow

									bIsValueQuoted = True
									bIsFirstChar = False
									bIsQuotedEndOfValue = False
								Else
									sField = sField & CType(oChars(oCharIndex), String)
								End If
							Else
							End If
						Next

					End If
				Else
					' Header parsing strips the quotes and keeps commas inside quotes as part of a
					' name. Blank lines before the header leave bIsFirstLine False, so the next
					' line is tried as the header.
					If Not oChars Is Nothing AndAlso oChars.Length > 0 Then
						For oCharIndex As Int32 = 0 To oChars.Length - 1
							If bIsFirstChar Then
								If CType(oChars(oCharIndex), String) = """"c Then
									bIsValueQuoted = True
									bIsFirstChar = False
									bIsQuotedEndOfValue = False
								Else
									sField = sField & CType(oChars(oCharIndex), String)
									bIsQuotedEndOfValue = True
									bIsValueQuoted = False
									bIsFirstChar = False
								End If
							ElseIf bIsValueQuoted Then
								If CType(oChars(oCharIndex), String) = """"c Then
									bIsQuotedEndOfValue = True
									bIsFirstChar = False
									bIsValueQuoted = False
								Else
									sField = sField & CType(oChars(oCharIndex), String)
								End If
							ElseIf bIsQuotedEndOfValue Then
								If CType(oChars(oCharIndex), String) = ","c Then
									lLastLineNumber = 30
									' DataTable rejects a duplicate column name with an exception.
									' The outer Catch shows that exception, and the function
									' returns False.
									Dim oDC As New DataColumn(sField)
									oDT.Columns.Add(oDC)
									oDT.AcceptChanges()

									sField = String.Empty
									bIsFirstChar = True
									bIsQuotedEndOfValue = False
									bIsValueQuoted = False
									lLastLineNumber = 32
								Else
									sField = sField & CType(oChars(oCharIndex), String)
								End If
							Else
							End If
						Next

						' The last header name has no trailing comma, so it is added here. An
						' empty last name adds no column.
						If sField.Length > 0 Then
							Dim oDC As New DataColumn(sField)
							oDT.Columns.Add(oDC)
							oDT.AcceptChanges()
						End If

						If Not oDT Is Nothing AndAlso oDT.Columns.Count > 0 Then
							bIsFirstLine = True
							oDR = oDT.NewRow()
						Else
							' A header with no columns ends the import. Finally still closes the
							' reader.
							Return False
						End If
						bIsFirstChar = True
						bIsQuotedEndOfValue = False
						bIsValueQuoted = False
						sField = String.Empty
					End If
				End If
			End While

			' Flushes the last row when the file ends after one of its values or commas, as a line
			' break ends a row above, for example a final row shorter than the header.
			If bIsFirstLine AndAlso Not oDT Is Nothing AndAlso oDT.Columns.Count > 0 Then
				If bIsQuotedEndOfValue OrElse (lIndex > 0 AndAlso Not bIsValueQuoted) Then
					oDR.Item(lIndex) = sField
					oDT.Rows.Add(oDR)
					oDT.AcceptChanges()
				End If
			End If

			lLastLineNumber = 34
			' Rows go to ImportCSVToOutlookContacts only when at least one data row was parsed.
			If Not oDT Is Nothing AndAlso oDT.Rows.Count > 0 Then
				If ImportCSVToOutlookContacts(oDT, olImportFolder) Then
					WriteToLog("ImportCSVFromFile", "Total Contacts Imported from CSV File: " & oDT.Rows.Count)
				End If
			End If

			'decrement trial count
			If bIsTrialMode Then
				Try
					' One trial unit is charged per new contact, while updated contacts cost
					' nothing. The first exception stops further charges.
					For I As Integer = 1 To m_newContacts
						lic.IncrementTrialCount("VCard Converter", "VCardConverter", 29)
					Next
				Catch ex As ElnetoRegistration.CTrialException
					' trial is expired
				Catch ex As Exception
					sMsg = "Error Occurred.  Reason: " & ex.Message
					SVC = MsgBoxResult.Ok
					sTitle = "VCardConverter.ImportCSVFromFile"
					YSUtil_MsgBox(sMsg, SVC, sTitle)
				End Try
			End If
			lLastLineNumber = 36
			' The counters are converted to text implicitly for the labels.
			progressLabel.Text = m_newContacts
			progressLabel2.Text = m_updatedExistingContacts
			ImportProcessCSVFile = True
		Catch ex As Exception
			' Err.Description holds the caught exception's message here. The function returns its
			' default of False.
			sMsg = "Error occurred. lastLineNumber = " & lLastLineNumber & " Reason: " & Err.Description
			SVC = MsgBoxResult.Ok
			sTitle = "VCardConverter.ImportCSVFromFile"
			YSUtil_MsgBox(sMsg, SVC, sTitle)
		Finally
			' sr is still Nothing if the failure came before the file was opened.
			If Not sr Is Nothing Then sr.Close()
		End Try
	End Function

	Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
		Dim oLog As ElnetoShared.CLog
		' A new log object is created for each message, and every entry is tagged with the product
		' key and the calling function's name.
		oLog = New ElnetoShared.CLog
		oLog.SaveMessage("VCardConverter", functionName, msg, False)
		oLog = Nothing
	End Sub

End Class
End Namespace
