Imports System.Text
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI.WebControls
Imports BusinessLayers

''' <summary>The registration page of the application: it inherits clsCreateCompany.</summary>
Public Class RegistrationPage
    Inherits clsCreateCompany

    Public Function CreateDatabase(ByVal cmpId As Integer, ByVal yearStart As String, ByVal yearEnd As String) As Boolean
        Return CreateNewDB(cmpId, yearStart, yearEnd, 1)
    End Function
End Class

''' <summary>
''' Plays the part of the application's pages: registers a company, creates its database, adds a
''' customer ledger and prints the company's ledgers as the sale invoice page lists them.
''' </summary>
Module Program
    Sub Main()
        ' The program hosts the pages: System.Web maps paths against this folder and reads Example.exe.config.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        Dim page As New RegistrationPage
        Dim context As New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(Console.Out))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("example", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context

        Dim partner = Function(value As String) New StringBuilder(value & "!!!")
        Dim cmpId As Integer = page.returnResultSaveData(1, "01/04/2026", "31/03/2027", "Example Traders", "1 High Street", "York", "YO1 1AA", 0, "", "", 1, "GB999", "01904 000", "20", "5", "0", "", 1, 1, "EX", "1", 1,
            partner("Y"), partner("100"), partner("Eve"), partner("Example"), partner("1 High Street"), partner(""), partner(""), partner(""), partner(""), partner("eve@example.test"))
        If Not page.CreateDatabase(cmpId, "01/04/2026", "31/03/2027") Then Throw New Exception("The company's database was not created.")
        Dim dbName As String
        Using info = page.returnCompanyInfo(CStr(cmpId))
            info.Read()
            dbName = CStr(info("CmpDBName"))
        End Using
        Console.WriteLine("Company {0} has the database {1}.", cmpId, dbName)
        context.Session(CommonFiles.DBAccess.DBNameKey) = dbName

        ' A customer ledger (ledger type 3) under Sundry Debtors (group 13 of the template chart).
        Dim added As Integer = New clsCOA().saveAccountInfo("AccountSave", "A", 13, "250", True, "Northwind Stores", "3", "A", "01/04/2026", "31/03/2027", "1")
        Console.WriteLine("Added ledger {0}.", added)

        Dim sale As New cls_SaleAddInvoice With {.lblwarn = New Label, .i_finYearId = 1}
        For Each kind In {New With {.Type = 1, .Name = "Cash"}, New With {.Type = 2, .Name = "General"}, New With {.Type = 3, .Name = "Customer"}}
            Dim list As New DropDownList
            sale.LoadInfo(0, kind.Type, list)
            Console.WriteLine("{0} ledgers:", kind.Name)
            For Each item As ListItem In list.Items
                If item.Value <> "0" Then Console.WriteLine("  {0,4}  {1}", item.Value, item.Text)
            Next
        Next
    End Sub
End Module
