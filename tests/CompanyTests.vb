Imports System.IO
Imports BusinessLayers

''' <summary>Register a company and create its database.</summary>
Public Class CompanyTests
    <Fact>
    Public Sub RegisteredCompanyGetsItsDatabaseLoginAndMail()
        Directory.CreateDirectory(CompanyFixture.MailFolder)
        ' Files already in the mail folder are counted so that the check below can expect exactly
        ' one more from this registration.
        Dim before As Integer = Directory.GetFiles(CompanyFixture.MailFolder).Length
        Dim cmpId As Integer = CompanyFixture.Register("Registry Works")
        Assert.True(cmpId > 0)

        Dim company As New clsCreateCompany
        FormContext.Post()
        Using info = company.returnCompanyInfo(CStr(cmpId))
            Assert.True(info.Read())
            Assert.Equal("Registry Works", info("CompanyName"))
            Assert.Equal("INV", info("InvoiceSuffix"))
            Assert.Equal(2, CInt(info("No_of_Patners")))
        End Using
        ' Register gave the flags Y then N, so Anna is the only managing partner.
        Dim managing As DataTable = company.returnPersonalInfo(CStr(cmpId), "Y").Tables(0)
        Assert.Equal(1, managing.Rows.Count)
        Assert.Equal("Anna", managing.Rows(0)("FirstName"))

        Dim page As New RegistrationPage
        FormContext.Post()
        Assert.True(page.CreateDatabase(cmpId))
        ' The database name is read from the database of the OACS connection string, since Scalar
        ' with Nothing leaves its catalog unchanged.
        Dim dbName As String = CStr(CompanyFixture.Scalar(Nothing, "SELECT CmpDBName FROM OACS_CompanyInformation WHERE CompanyID = @id", "@id", cmpId))
        Dim login As String = CStr(CompanyFixture.Scalar(Nothing, "SELECT LgUsername FROM aSTormeTor WHERE LgCmpID = @id AND LgDBName = @db", "@id", cmpId, "@db", dbName))
        Assert.False(String.IsNullOrEmpty(login))
        ' The stored password is read as Base64 of UTF-8 text and decoded to the plain value that
        ' the mail must quote.
        Dim password As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(CompanyFixture.Scalar(Nothing, "SELECT LgPassword FROM aSTormeTor WHERE LgUsername = @u", "@u", login))))
        Assert.NotEqual("admin", password)

        Dim mails() As String = Directory.GetFiles(CompanyFixture.MailFolder)
        Assert.Equal(before + 1, mails.Length)
        Assert.Contains(mails, Function(f) File.ReadAllText(f).Contains(login & " & Password is- " & password) AndAlso File.ReadAllText(f).Contains("anna@RegistryWorks.example"))

        Assert.True(CInt(CompanyFixture.Scalar(dbName, "SELECT COUNT(*) FROM ACCMST WHERE accmst_nFinYearNoFk = 1 AND accmst_nAccNo = 82")) = 1)
        FormContext.Post()
        Assert.True(company.returnStatusNumgen(dbName))
    End Sub
End Class
