Public Class ModuleTests
    Inherits Fixture

    <Fact>
    Public Sub ButtonExportsTheSelectedContacts()
        Run("add FirstName=Ann LastName=Smith")
        Run("add FirstName=Bob LastName=Jones")
        Run("select 1 2")
        Dim said As String = Run("click")
        Assert.Contains("VCard Converter: Contacts exported: 2 contact(s) written.", said)
        Assert.Equal({"Jones, Bob.vcf", "Smith, Ann.vcf"}, DocumentFiles("*.vcf"))
    End Sub
End Class
