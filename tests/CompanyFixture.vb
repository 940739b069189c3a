Imports System.Data.SqlClient
Imports System.Text
Imports BusinessLayers

''' <summary>The application's registration page: it inherits clsCreateCompany.</summary>
Public Class RegistrationPage
    Inherits clsCreateCompany

    Public Function CreateDatabase(ByVal cmpId As Integer) As Boolean
        Return CreateNewDB(cmpId, CompanyFixture.YearStart, CompanyFixture.YearEnd, 1)
    End Function
End Class

''' <summary>
''' One company registered and given its database through clsCreateCompany, shared by the tests
''' of the jobs that work inside a company.
''' </summary>
Public Class CompanyFixture
    Public Const YearStart As String = "01/04/2026", YearEnd As String = "31/03/2027"
    Public Const MailFolder As String = "/tmp/oacs-mail"
    Public ReadOnly CompanyId As Integer
    Public ReadOnly DbName As String

    Public Sub New()
        CompanyId = Register("Fixture Trading")
        Dim page As New RegistrationPage
        FormContext.Post()
        Assert.True(page.CreateDatabase(CompanyId))
        DbName = CStr(Scalar(Nothing, "SELECT CmpDBName FROM OACS_CompanyInformation WHERE CompanyID = @id", "@id", CompanyId))
    End Sub

    ''' <summary>Registers a company with two partners, the first managing; returns its id.</summary>
    Public Shared Function Register(ByVal name As String) As Integer
        Dim company As New clsCreateCompany
        FormContext.Post()
        Dim list = Function(a As String, b As String) New StringBuilder(a & "!!!" & b)
        Return company.returnResultSaveData(1, YearStart, YearEnd, name, "1 Mill Road", "Leeds", "LS1 4AB", 0, "", "", 1, "GB123", "0113 000", "17.5", "5", "0", "", 1, 1, "INV", "1001", 2,
            list("Y", "N"), list("60", "40"), list("Anna", "Ben"), list("Smith", "Jones"), list("1 Mill Road", "2 Park Lane"), list("", ""), list("0113 111", "0113 222"), list("", ""), list("07000 1", "07000 2"), list("anna@" & name.Replace(" ", "") & ".example", "ben@example.test"))
    End Function

    ''' <summary>Sets HttpContext.Current for a page of this company: its database in the session and the form fields posted.</summary>
    Public Function Post(ByVal ParamArray fields() As String) As Web.HttpContext
        Dim context As Web.HttpContext = FormContext.Post(fields)
        context.Session(CommonFiles.DBAccess.DBNameKey) = DbName
        Return context
    End Function

    ''' <summary>Runs parameterized SQL (name, value pairs) in the given database, the main one when Nothing.</summary>
    Public Shared Function Scalar(ByVal database As String, ByVal sql As String, ByVal ParamArray args() As Object) As Object
        Dim builder As New SqlConnectionStringBuilder(Configuration.ConfigurationManager.ConnectionStrings("OACS").ConnectionString)
        If database IsNot Nothing Then builder.InitialCatalog = database
        Using cn As New SqlConnection(builder.ConnectionString), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To args.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Exec(ByVal sql As String, ByVal ParamArray args() As Object) As Object
        Return Scalar(DbName, sql, args)
    End Function
End Class

<CollectionDefinition("Company")>
Public Class CompanyCollection
    Implements ICollectionFixture(Of CompanyFixture)
End Class
