Imports System.Web.UI.HtmlControls
Imports BusinessLayers

''' <summary>The reads of src/: each test puts its own rows in and reads back exactly those.</summary>
<Collection("Company")>
Public Class ReadTests
    Private ReadOnly company As CompanyFixture

    Public Sub New(ByVal company As CompanyFixture)
        Me.company = company
    End Sub

    ''' <summary>An account of year 1 (flag G: a group; A: a ledger with its ACCBAL months); returns its number.</summary>
    Friend Shared Function NewAccount(c As CompanyFixture, name As String, type As Object, Optional bal As Decimal = 0, Optional grp As Integer = 13, Optional flag As String = "A") As Integer
        ' The number is one above the current maximum, worked out inside the insert. A Nothing
        ' type is stored as a database null, as the group account uses. Values are positional, so
        ' their order must follow ACCMST's columns.
        Dim no = CInt(c.Exec("INSERT INTO ACCMST VALUES ((SELECT max(accmst_nAccNo) + 1 FROM ACCMST), @n, '', 4, @b, 'D', @g, @f, 'A', @t, 0, 1) RETURNING accmst_nAccNo", "@n", name, "@b", bal, "@g", grp, "@f", flag, "@t", If(type, DBNull.Value)))
        ' Only ledgers get ACCBAL month rows. Tests later update those rows by month end.
        If flag = "A" Then c.Exec("SELECT fn_create_accbal(@a, 1)", "@a", no)
        Return no
    End Function

    ''' <summary>A document of year 1 (series = its date) with postings: account, amount, sign, ...</summary>
    Friend Shared Function NewDoc(c As CompanyFixture, type As String, date8 As Integer, no As Integer, ParamArray postings() As Object) As Integer
        ' The series is the date as text, so 20260415 gives the series "20260415". The generated
        ' id is returned for the postings.
        Dim id = CInt(c.Exec("INSERT INTO DOCHDR VALUES (DEFAULT, @t, @s, @n, @d, NULL, NULL, 0, 1) RETURNING dochdr_lDocId", "@t", type, "@s", CStr(date8), "@n", no, "@d", date8))
        ' Postings come in triples of account, amount and D or C, and each triple becomes one
        ' POSTNG row under the header.
        For i As Integer = 0 To postings.Length - 1 Step 3
            c.Exec("INSERT INTO POSTNG VALUES (DEFAULT, @i, @a, @m, @s, 1)", "@i", id, "@a", postings(i), "@m", postings(i + 1), "@s", postings(i + 2))
        Next
        Return id
    End Function

    ''' <summary>Opening 10 (25.00), bought 50, sold 20, minimum 5; buys 2.50 a Box into 25, sells 4.00 a Kg into 21.</summary>
    Private Function NewItem(name As String) As Integer
        ' coalesce makes the first code 1 when NARMST is empty.
        Dim code = CInt(company.Exec("INSERT INTO NARMST VALUES ((SELECT coalesce(max(narmst_sItemCode), 0) + 1 FROM NARMST), @n, 'test item', 1) RETURNING narmst_sItemCode", "@n", name))
        company.Exec("INSERT INTO ITMMST VALUES (@c, 10, 25, 5, 2.5, 4, 25, 4, 2, 21, 50, 20, 1)", "@c", code)
        Return code
    End Function

    Private Sub OpenItem(acc As Integer, series As String, type As String, base As Decimal, allocated As Decimal, sign As String)
        ' Adds an open item dated 20260410. allocated is deducted from base in the pop-up, so 300
        ' with 100 allocated shows 200.00.
        company.Exec("INSERT INTO AS_AllocateAmount VALUES (DEFAULT, @a, NULL, @s, @t, 20260410, @b, @l, @g, 'P', NULL, NULL, 1)", "@a", acc, "@s", series, "@t", type, "@b", base, "@l", allocated, "@g", sign)
    End Sub

    ''' <summary>A row's values (DataRow, DataRowView or reader) joined by |.</summary>
    Friend Shared Function Row(r As Object) As String
        ' A DataRowView is unwrapped to its DataRow. Readers are read field by field through
        ' IDataRecord, and anything else must be a DataRow. A DBNull joins as empty text, as in
        ' "1|York||0".
        If TypeOf r Is DataRowView Then r = CType(r, DataRowView).Row
        Dim rec = TryCast(r, IDataRecord)
        Return String.Join("|", If(rec Is Nothing, CType(r, DataRow).ItemArray, Enumerable.Range(0, rec.FieldCount).Select(Function(i) rec(i)).ToArray()))
    End Function

    Friend Shared Function Fields(i As clsItemSetup_Add) As String
        ' This order is the one the item tests' expected strings use.
        Return String.Join("|", i.productName1, i.productDesc, i.openingQty, i.openingValue, i.minQuty, i.purchaseRate, i.purchaseUnit, i.purchaseAccount, i.SaleRate, i.SaleUnit, i.SaleAccount)
    End Function

    <Fact>
    Public Sub DefaultInvoiceFormatIsReadAndMoved()
        ' The format is inserted as not default. Moving the default to 41 must leave exactly one
        ' default row.
        company.Exec("INSERT INTO INVOICEFORMAT VALUES (41, 'Test format', 0)")
        Dim format As New clsInvoiceFormat
        company.Post()
        ' The current default is kept so it can be restored before format 41 is deleted.
        Dim before As Integer = format.checkedRdoInvFormat()
        format.UpdateInvFormat(41)
        Assert.Equal(41, format.checkedRdoInvFormat())
        Assert.Equal(1, CInt(company.Exec("SELECT COUNT(*) FROM INVOICEFORMAT WHERE DefualtFormat = 1")))
        format.UpdateInvFormat(before)
        company.Exec("DELETE FROM INVOICEFORMAT WHERE InvoiceFormatPk = 41")
        Assert.Equal(before, format.checkedRdoInvFormat())
    End Sub

    <Fact>
    Public Sub StatementListsTheCounterEntries()
        Dim bank = NewAccount(company, "Stmt Bank", "B", 0, 9), supplier = NewAccount(company, "Stmt Supplier", "S", 0, 18)
        ' A bank payment: 90 credit to the bank and 90 debit to the supplier.
        Dim doc = NewDoc(company, "MBP", 20260415, 1, bank, 90, "C", supplier, 90, "D")
        company.Exec("INSERT INTO TRANSNOTES VALUES (@d, @a, 'rent', 1)", "@d", doc, "@a", supplier)
        company.Post()
        ' The bank's statement shows the counter posting, with the supplier's name and the note
        ' added for this document.
        Dim rows = New clsViewStatement().Get_Data("20260401", "20260430", "MBP, CP", bank, 1).Tables(0).Rows
        Assert.Equal(1, rows.Count)
        Assert.Equal("Stmt Supplier|15/04/2026|90.00|0.00|D|Bank Payment|rent|" & doc, Row(rows(0)))
    End Sub

    <Fact>
    Public Sub VoucherListShowsTheJournalHeaderAndItsPostings()
        Dim a = NewAccount(company, "Jv Debit", "D"), b = NewAccount(company, "Jv Credit", "D")
        Dim doc = NewDoc(company, "JV", 20260512, 7, a, 120, "D", b, 120, "C")
        company.Post()
        Dim list As New Repeater
        ' Other tests' documents may also be listed, so lines are filtered to this document's id.
        ' Date 20260512 and number 7 give the header JV12052026-7.
        Assert.Equal(1, New clsVoucherDetails().i_generateReport(list, "20260512", "20260512", "JV", 1))
        Assert.Equal({"JV12052026-7||||0.00||" & doc & "|", "xxxxxxxxx||Jv Credit|12/05/2026|120.00|C|" & doc & "|C", "xxxxxxxxx||Jv Debit|12/05/2026|120.00|D|" & doc & "|D"}, list.Items.Cast(Of RepeaterItem).Select(Function(i) Row(i.DataItem)).Where(Function(r) r.Contains("|" & doc & "|")))
    End Sub

    <Fact>
    Public Sub PopUpListsPendingInvoicesAndRefusesABadAccount()
        Dim supplier = NewAccount(company, "Pop Supplier", "S", 0, 18), customer = NewAccount(company, "Pop Customer", "C")
        OpenItem(supplier, "PINV-1", "P", 300, 100, "C")
        OpenItem(customer, "SINV-1", "S", 80, 0, "D")
        company.Post()
        Dim popup As New clsBankPopUp
        Dim lines = Function(type As String, acc As Integer) popup.ReturnInvoiceDetail(type, CStr(acc), 1, "20260430").Tables(0).Rows.Cast(Of DataRow).Select(AddressOf Row)
        ' 300 less 100 allocated leaves 200.00. The customer's item has nothing allocated, so it
        ' shows its full 80.00.
        Assert.Equal({"PINV-1|10/04/2026|200.00|Debit to supplier|0"}, lines("P", supplier))
        Assert.Equal({"SINV-1|10/04/2026|80.00|Credit to customer|0"}, lines("R", customer))
        ' An account argument that is not a number makes the read return Nothing.
        Assert.Null(popup.ReturnInvoiceDetail("P", "1 OR 1=1", 1, "20260430"))
    End Sub

    <Fact>
    Public Sub ChartOfAccountsReadsOneLedger()
        Dim grp = NewAccount(company, "Coa Read Group", Nothing, 0, 13, "G")
        Dim acc = NewAccount(company, "Coa Read Customer", "C", 150, grp)
        company.Exec("INSERT INTO TRANSNOTES VALUES (0, @a, 'good payer', 1)", "@a", acc)
        company.Exec("INSERT INTO OACS_SupplierCustomerInfo (CustomerAccId, Customer_nFinYearFk, CustomerCity) VALUES (@a, 1, 'York')", "@a", acc)
        Dim coa As New clsCOA
        company.Post().Session("DORROVIA.OACS.CLIENT.CHARTACCT.ACC_TYPE") = "A"
        Assert.True(coa.isAlreadyExist("ACCMST", "Coa Read Customer", 1))
        ' isopen_bal_0 is False for the ledger with 150 and True for the group with 0. isParaent
        ' is True only for the group, which has a child.
        Assert.Equal({False, True, True, False}, {coa.isopen_bal_0(CStr(acc), "1"), coa.isopen_bal_0(CStr(grp), "1"), coa.isParaent(CStr(grp), "1"), coa.isParaent(CStr(acc), "1")})
        Using r = coa.returnLedgerDetail(acc, 1)
            Assert.True(r.Read())
            Assert.Equal(acc & "|Coa Read Customer|4|150.00|" & grp & "|A|D|C|good payer", Row(r))
        End Using
        Using r = coa.returnSupplierCustomerDetail(acc, 1)
            Assert.True(r.Read())
            Assert.Equal("York", r("CustomerCity"))
        End Using
        Assert.Equal("C", coa.getLedgerType("3"))
        Using r = coa.returnGroupLedgerDetail(CStr(acc), 1)
            Assert.True(r.Read())
            Assert.Equal(acc & "|Coa Read Customer|4|150.00|" & grp & "|A|D|C|0|Coa Read Group|good payer", Row(r))
        End Using
    End Sub

    <Fact>
    Public Sub PaymentSeesPendingInvoicesAndTheBankBalance()
        Dim bank = NewAccount(company, "Pay Bank", "B", 500, 9), supplier = NewAccount(company, "Pay Supplier", "S", 0, 18)
        ' The month ending 20260531 gets 200 debit and 50 credit.
        company.Exec("UPDATE ACCBAL SET accbal_dTotMonthDr = 200, accbal_dTotMonthCr = 50 WHERE accbal_nAccNo = @a AND accbal_lMonthEndDt = 20260531", "@a", bank)
        OpenItem(supplier, "PAY-1", "P", 70, 0, "C")
        company.Post()
        Dim payment As New clsBankCashPaymentReciept With {.finYearId = 1}
        ' The supplier has a pending purchase item but no sales item, so only the first check is
        ' True.
        Assert.True(payment.returnFlagPendingInvoice(supplier, "P", "BP"))
        Assert.False(payment.returnFlagPendingInvoice(supplier, "S", "BR"))
        ' Opening 500 plus the 200 debit less the 50 credit gives 650.
        Assert.Equal(650.0, payment.returnCurrentBalance(bank, "20260430", "20270331"))
    End Sub

    <Fact>
    Public Sub JournalListsBankAndCashAccountsWithBalances()
        Dim cash = NewAccount(company, "Jnl Cash", "M", 40, 11), bank = NewAccount(company, "Jnl Bank", "B", 0, 9)
        ' A 100 credit in April on a 0 opening shows as -100.00.
        company.Exec("UPDATE ACCBAL SET accbal_dTotMonthCr = 100 WHERE accbal_nAccNo = @a AND accbal_lMonthEndDt = 20260430", "@a", bank)
        company.Post()
        Dim list As New DropDownList
        ' The filter picks both account types. Each entry's value is the account number, '#', then
        ' the balance.
        Call New clsBankCashJournal().FillAccounts(list, "IN ('B', 'M')", "20260430", "15/06/2026", 1)
        ' Only this test's "Jnl " accounts are compared, in the list's own order.
        Assert.Equal({"Jnl Bank=" & bank & "#-100.00", "Jnl Cash=" & cash & "#40.00"}, list.Items.Cast(Of ListItem).Where(Function(i) i.Text.StartsWith("Jnl ")).Select(Function(i) i.Text & "=" & i.Value))
    End Sub

    <Fact>
    Public Sub ItemReadsShowOneItem()
        Dim code = NewItem("Read Widget")
        company.Post()
        Dim item As New clsItemSetup_Add With {.lblWarn = New Label}
        Dim names As New HtmlInputHidden
        item.Avaliable_Items(names)
        ' Names are joined with "!!!", and exactly one of them is this test's item.
        Assert.Single(names.Value.Split({"!!!"}, StringSplitOptions.None), "Read Widget")
        Assert.Equal(1, item.Fetch_Data(code, 1))
        Assert.Equal("Read Widget|test item|10|25|5|2.5|4|25|4|2|21", Fields(item))
        Dim grid As New DataGrid
        ' The partial name "Read Widg" still finds exactly one row.
        Dim search As New clsItemSetup_Add With {.GenericGrid = grid, .str_searchQuery = "SELECT narmst_sItemCode FROM NARMST, ITMMST", .str_Where = "narmst_sItemCode = itmmst_nItemCode", .productName1 = "Read Widg", .inventoryStatus = 1}
        Assert.Equal(1, search.BuildGrid("narmst_sItemCode"))
        Assert.Equal(CStr(code), grid.Items(0).Cells(0).Text)
        Dim name As New Label, unit As New Label, stock As New Label
        item.Initial_info(code, 1, name, unit, stock)
        ' Initial_info fills the three labels, here with Read Widget, Kg and 10.
        Assert.Equal("Read Widget Kg 10", name.Text & " " & unit.Text & " " & stock.Text)
    End Sub

    <Fact>
    Public Sub InvoiceFormsListItemRatesUnitsAndAccounts()
        Dim code = NewItem("Form Widget")
        Dim customer = NewAccount(company, "Form Customer", "C"), supplier = NewAccount(company, "Form Supplier", "S", 0, 18)
        company.Post()
        Dim sale As New cls_SaleAddInvoice With {.lblwarn = New Label, .i_finYearId = 1}
        Dim purchase As New clsPurchaseInvoice With {.lblwarn = New Label}
        Dim saleRates As New HtmlInputHidden, rates As New HtmlInputHidden, units As New HtmlInputHidden
        ' Each loader returns 1 on success.
        Assert.Equal({1, 1, 1}, {sale.Hide_Rate(saleRates), purchase.Hide_Rate(rates, 1), purchase.Hide_Unit(units, 1)})
        ' Entries are separated by '!'. Adding a leading '!' makes Contains match whole entries
        ' only, so code 1 cannot match inside 11.
        Assert.Contains("!" & code & ",4.00,Kg,35!", "!" & saleRates.Value)
        Assert.Contains("!" & code & ",2.50!", "!" & rates.Value)
        Assert.Contains("!" & code & ",4,Box!", "!" & units.Value)
        Dim customers As New DropDownList, suppliers As New DropDownList
        Assert.Equal({1, 1}, {sale.LoadInfo(0, 3, customers), purchase.LoadInfo(suppliers, 1)})
        Assert.Equal(CStr(customer), customers.Items.FindByText("Form Customer").Value)
        Assert.Equal(CStr(supplier), suppliers.Items.FindByText("Form Supplier").Value)
        ' Customers and suppliers go to separate lists, and neither list holds the other's
        ' account.
        Assert.Null(customers.Items.FindByText("Form Supplier"))
        Assert.Null(suppliers.Items.FindByText("Form Customer"))
    End Sub

    <Fact>
    Public Sub RunningTotalNamesTheAccount()
        Dim acc = NewAccount(company, "Drill Account", "D")
        company.Post()
        Assert.Equal("Drill Account", New GetRunningTotal().AccName(CStr(acc), 1))
        ' An account that is not a number gives Nothing.
        Assert.Null(New GetRunningTotal().AccName("x", 1))
    End Sub

    <Fact>
    Public Sub InvoiceSearchFillsTheGrid()
        Dim customer = NewAccount(company, "Search Customer", "C")
        OpenItem(customer, "SRCH-77", "S", 10, 0, "D")
        company.Post()
        Dim grid As New DataGrid
        ' The partial number "SRCH-7" still finds SRCH-77 on the date that OpenItem uses.
        Dim search As New clsBuildSearchToViewRecords With {.GenericGrid = grid, .str_searchQuery = "SELECT Asa_nAccNo FROM AS_AllocateAmount", .str_Where = "Asa_sdoctype = 'S'", .str_InvoiceNo = "SRCH-7", .str_InvoiceDate = "20260410"}
        Assert.Equal(1, search.BuildGrid())
        Assert.Equal(CStr(customer), grid.Items(0).Cells(0).Text)
    End Sub
End Class
