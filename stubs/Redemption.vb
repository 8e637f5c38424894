' Stand-in for Redemption, the third-party MAPI library that the project creates by ProgId
' (SSOutlook.*), which can't be had here. It works on the Outlook stand-in's items: a safe item acts
' on the item it wraps, and a MAPI table finds the rows of a folder's items that match a restriction.
Imports System.Dynamic
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Namespace Redemption

    Public Enum RestrictionKind
        RES_OR = 1
        RES_CONTENT = 3
    End Enum

    Public Enum ContentFuzzyLevel
        FL_FULLSTRING = 0
        FL_SUBSTRING = 1
        FL_PREFIX = 2
        FL_IGNORECASE = &H10000
        FL_LOOSE = &H40000
    End Enum

    ''' <summary>Every member that it lacks itself is read, set or called on the wrapped Item.</summary>
    <ProgId("SSOutlook.SSSafeContactItem")>
    Public Class SafeContactItem
        Inherits DynamicObject

        Public Property Item As Object

        Public Sub Save()
            Item.Save()
        End Sub

        Public Function GetIDsFromNames(ByVal propertySet As String, ByVal id As Integer) As Integer
            Return MAPITable.NamedPropertyTag(propertySet, id)
        End Function

        Public Overrides Function TryInvokeMember(ByVal binder As InvokeMemberBinder, ByVal args() As Object, ByRef result As Object) As Boolean
            result = CallByName(Item, binder.Name, CallType.Get, args)
            Return True
        End Function

        Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
            CallByName(Item, binder.Name, CallType.Let, value)
            Return True
        End Function
    End Class

    <ProgId("SSOutlook.SSMAPITable")>
    Public Class MAPITable
        Private Const PSETID_Address As String = "{00062004-0000-0000-C000-000000000046}"
        Private Const EntryIdProperty As Integer = &HFFF

        ' Property ids (the high word of a tag) and the contact property that holds each.
        Private Shared ReadOnly s_contactProperties As New Dictionary(Of Integer, String) From {
            {&H3A06, "FirstName"}, {&H3A11, "LastName"}, {&H3A16, "CompanyName"}, {&H8005, "FileAs"}}

        Public Property Item As Object
        Public Property Columns As Object
        Public ReadOnly Property Filter As TableFilter

        Public Sub New()
            Filter = New TableFilter(Me)
        End Sub

        Friend Shared Function NamedPropertyTag(ByVal propertySet As String, ByVal id As Integer) As Integer
            If String.Equals(propertySet, PSETID_Address, StringComparison.OrdinalIgnoreCase) Then Return id << 16
            Return 0
        End Function

        ''' <summary>The values of the current row, in the order of Columns.</summary>
        Public Function GetRow() As Object
            Dim tags() As Integer = Columns
            Dim values(tags.Length - 1) As Object
            For i As Integer = 0 To tags.Length - 1
                values(i) = Value(Filter.m_row, tags(i))
            Next
            Return values
        End Function

        ''' <summary>A row's value for a property tag; Nothing where the item has no such property.</summary>
        Friend Function Value(ByVal row As Integer, ByVal tag As Integer) As Object
            Dim rowItem As Object = Item(row)
            Dim id As Integer = (tag >> 16) And &HFFFF
            If id = EntryIdProperty Then
                Dim hex As String = rowItem.EntryID
                Dim bytes(hex.Length \ 2 - 1) As Byte
                For i As Integer = 0 To bytes.Length - 1
                    bytes(i) = Convert.ToByte(hex.Substring(2 * i, 2), 16)
                Next
                Return bytes
            End If
            If TypeOf rowItem Is Outlook.ContactItem AndAlso s_contactProperties.ContainsKey(id) Then
                Return CallByName(rowItem, s_contactProperties(id), CallType.Get)
            End If
            Return Nothing
        End Function
    End Class

    Public Class TableFilter
        Private ReadOnly m_table As MAPITable
        Private m_restriction As RestrictionOr
        Friend m_row As Integer

        Friend Sub New(ByVal table As MAPITable)
            m_table = table
        End Sub

        Public Sub Clear()
            m_restriction = Nothing
            m_row = 0
        End Sub

        Public Function SetKind(ByVal kind As RestrictionKind) As RestrictionOr
            m_restriction = New RestrictionOr
            Return m_restriction
        End Function

        Public Function FindFirst(ByVal forward As Boolean) As Boolean
            m_row = If(forward, 0, m_table.Item.Count + 1)
            Return FindNext(forward)
        End Function

        ''' <summary>Moves to the next row that matches the restriction; False when there is none.</summary>
        Public Function FindNext(ByVal forward As Boolean) As Boolean
            Dim stepBy As Integer = If(forward, 1, -1)
            m_row += stepBy
            Do While m_row >= 1 AndAlso m_row <= m_table.Item.Count
                If m_restriction.Matches(m_table, m_row) Then Return True
                m_row += stepBy
            Loop
            Return False
        End Function
    End Class

    Public Class RestrictionOr
        Private ReadOnly m_parts As New List(Of RestrictionContent)

        Public Function Add(ByVal kind As RestrictionKind) As RestrictionContent
            m_parts.Add(New RestrictionContent)
            Return m_parts(m_parts.Count - 1)
        End Function

        Friend Function Matches(ByVal table As MAPITable, ByVal row As Integer) As Boolean
            Return m_parts.Exists(Function(part) part.Matches(table.Value(row, part.ulPropTag)))
        End Function
    End Class

    ''' <summary>MAPI's content rule: the full string, a substring or a prefix, with or without case.</summary>
    Public Class RestrictionContent
        Public Property ulFuzzyLevel As ContentFuzzyLevel
        Public Property ulPropTag As Integer
        Public Property lpProp As Object

        Friend Function Matches(ByVal value As Object) As Boolean
            If value Is Nothing Then Return False
            Dim text As String = CStr(value)
            Dim wanted As String = CStr(lpProp)
            Dim comparison As StringComparison = If((ulFuzzyLevel And (ContentFuzzyLevel.FL_IGNORECASE Or ContentFuzzyLevel.FL_LOOSE)) <> 0, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Select Case ulFuzzyLevel And &HFFFF
                Case ContentFuzzyLevel.FL_SUBSTRING
                    Return text.IndexOf(wanted, comparison) >= 0
                Case ContentFuzzyLevel.FL_PREFIX
                    Return text.StartsWith(wanted, comparison)
                Case Else
                    Return String.Equals(text, wanted, comparison)
            End Select
        End Function
    End Class

    <ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils
        ''' <summary>The hex text of an entry ID, as GetItemFromID takes it.</summary>
        Public Function HrArrayToString(ByVal entryID As Object) As String
            Return BitConverter.ToString(entryID).Replace("-", "")
        End Function

        ''' <summary>Ends the MAPI session; the stand-in keeps none open, so there is nothing to release.</summary>
        Public Sub Cleanup()
        End Sub
    End Class

End Namespace
