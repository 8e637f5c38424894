Namespace VCardConverterShared
    ''' <summary>The contact fields by their column in the CSV header (CSVConvert.ExportHeadersToCSV).</summary>
    Public Enum Contact_Member
        CompanyMainTelephoneNumber = 35
        Email1DisplayName = 60
    End Enum
End Namespace
