Imports System.Globalization
Imports System.Text
Imports System.Web.UI.HtmlControls
Imports BusinessLayers

''' <summary>
''' A fresh customer, supplier, bank and cash ledger and item (opening stock 10, bought at 30, sold
''' at 50, VAT 17.5%) of the shared company, made through src/'s own calls, and the documents the
''' transaction and report tests save through them as the pages do.
''' </summary>
Friend Class Books
    Public ReadOnly Co As CompanyFixture
    ''' <summary>
    ''' Eight hex characters of a new GUID are added to every ledger and item name, so the many
    ''' Books made on the shared company never clash and each can be found by its name.
    ''' </summary>
    Public ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Ids returned by the saves; each is asserted positive when it is made.
    ''' </summary>
    Public ReadOnly Customer, Supplier, Bank, Cash, Item As Integer

    Public Sub New(ByVal company As CompanyFixture)
        Co = company
        ' Each ledger takes a group number, a type letter and a group type; the bank and cash
        ' ledgers get types B and M, which the FillAccounts filter below selects.
        Customer = Ledger(13, "C", "A", "Cust ") : Supplier = Ledger(18, "S", "L", "Supp ")
        Bank = Ledger(9, "B", "A", "Bank ") : Cash = Ledger(11, "M", "A", "Cash ")
        ' The item's values are set on the object and also posted as form fields with the same
        ' numbers: opening 10 valued at 300, purchase rate 30, sale rate 50.
        Dim item As New clsItemSetup_Add With {.lblWarn = New Label, .productName1 = "Item " & Tag, .productDesc = "x", .openingQty = 10, .openingValue = 300, .minQuty = 0, .purchaseRate = 30, .purchaseUnit = 2, .purchaseAccount = 25, .SaleRate = 50, .SaleUnit = 2, .SaleAccount = 21}
        Co.Post("ProductName", "Item " & Tag, "Desc", "x", "OpenQty", "10", "OpenVal", "300", "MinQty", "0", "PurRate", "30", "PurUnit", "2", "PurAcc", "25", "SalesRate", "50", "SalesUnit", "2", "SalesAcc", "21")
        ' If the save returns 0 or less, the assert shows the warning text as its message.
        Me.Item = item.SaveData(CompanyFixture.YearStart, CompanyFixture.YearStart, CompanyFixture.YearEnd, 1)
        Assert.True(Me.Item > 0, item.lblWarn.Text)
    End Sub

    Private Function Ledger(ByVal group As Integer, ByVal type As String, ByVal groupType As String, ByVal name As String) As Integer
        Co.Post()
        ' A non-positive id fails the test, with the name prefix as the message.
        Dim id As Integer = New clsCOA().saveAccountInfo("AccountSave", "A", group, "0", True, name & Tag, type, groupType, CompanyFixture.YearStart, CompanyFixture.YearEnd, "1")
        Assert.True(id > 0, name)
        Return id
    End Function

    ''' <summary>
    ''' Joins values with "!!!", the separator between the entries of the per-line lists that
    ''' Return_Data takes; a single value gives a one-line list.
    ''' </summary>
    Private Shared Function L(ByVal ParamArray values() As Object) As StringBuilder
        Return New StringBuilder(String.Join("!!!", values))
    End Function

    Private Function Form(ByVal party As String, ByVal qty As String, ByVal rate As Double, ByVal day As String) As String()
        Dim amount As Double = Val(qty) * rate
        ' Amount is Val(qty) * rate and VAT is amount * 7/40 (17.5%), so "4" at 50 gives 200 and
        ' 35; Val reads a non-numeric quantity such as "four" as 0.
        Return RulesTests.InvoiceForm("drpAccount", party, "txtInvoiceDate", day, "drpItem_1", CStr(Item), "txtQuantity_1", qty, "txtRate_1", CStr(rate), "txtAmount_1", CStr(amount), "txtVatAmt_1", CStr(amount * 7 / 40), "lblTotal", CStr(amount), "lblTotalVat", CStr(amount * 7 / 40))
    End Function

    ''' <summary>A sale of qty at 50 (+17.5% VAT) through cls_SaleAddInvoice.Return_Data; its result.</summary>
    Public Function Sale(ByVal qty As String, ByVal day As String, Optional ByVal party As String = Nothing, Optional ByVal warn As Label = Nothing) As Integer
        party = If(party, CStr(Customer))
        Dim amount As Double = Val(qty) * 50
        ' Totals and header fields are set on the object, and the matching form is posted before
        ' Return_Data is called.
        Dim inv As New cls_SaleAddInvoice With {.lblwarn = If(warn, New Label), .i_Total = amount, .i_TotalVat = amount * 7 / 40, .str_InvoiceDate = day, .str_InvoicingClient = party, .i_finYearId = 1}
        Co.Post(Form(party, qty, 50, day))
        ' Each list holds the single line of item, rate, quantity, amount and VAT, followed by
        ' empty lists; the result is the document id, or 0 when the save is refused, as the tests
        ' below expect.
        Return inv.Return_Data(L(Item), L(50), L(qty), L(amount), L(amount * 7 / 40), L(""), L(""), 0, L(""))
    End Function

    ''' <summary>A purchase from the supplier of qty at 30 (+17.5% VAT) through clsPurchaseInvoice.Return_Data.</summary>
    Public Function Purchase(ByVal qty As String, ByVal day As String, Optional ByVal warn As Label = Nothing) As Integer
        Dim amount As Double = Val(qty) * 30
        ' Like Sale, but with the supplier as the account and a reference number unique to this
        ' Books.
        Dim inv As New clsPurchaseInvoice With {.lblwarn = If(warn, New Label), .i_Total = amount, .i_TotalVat = amount * 7 / 40, .str_InvoiceDate = day, .str_Account = CStr(Supplier), .str_InvRefNo = "REF" & Tag, .i_finYearId = 1}
        Co.Post(Form(CStr(Supplier), qty, 30, day))
        Return inv.Return_Data(L(Item), L(30), L(qty), L(amount), L(amount * 7 / 40), L(""), L(""), 0, L(""))
    End Function

    ''' <summary>A bank receipt (MBR) from the customer or payment (MBP) to the supplier.</summary>
    Public Function Bankings(ByVal type As String, ByVal amount As Double, ByVal day As String) As Integer
        Co.Post()
        ' A receipt names the customer as the party and any other type names the supplier; the
        ' narration carries the tag, and the cheque date equals the document date.
        Return New clsBankCashPaymentReciept().returnResultSavePayment("BankCashPaymentReceipt", CStr(Bank), CStr(If(type = "MBR", Customer, Supplier)), type, "n" & Tag, day, CStr(amount), "CHQ", day, "1")
    End Function

    Public Function Journal(ByVal voucher As String, ByVal day As String, ByVal net As Double) As Integer
        Co.Post()
        ' Returns the saved id, or 0 for a refused voucher such as an unbalanced one.
        Return New clsBankCashJournal().returnResultSaveTranscation("BankCashJournal", New StringBuilder(voucher), day, net, 1)
    End Function

    ''' <summary>The open items that the allocation pop-up lists for a party ("R" customer, "P" supplier).</summary>
    Public Function Pending(ByVal type As String, ByVal party As Integer) As String()
        Co.Post()
        ' Open items up to 31/03/2027 for the party, as number, date, outstanding amount and
        ' invoice type.
        Return Lines(New clsBankPopUp().ReturnInvoiceDetail(type, CStr(party), 1, "20270331").Tables(0).Rows, "Asa_sDocSeries", "Asa_iDocDt", "Amount", "InvType")
    End Function

    Public Function InvoiceNo(ByVal doc As Integer) As String
        ' Reads the series number that the allocation table keeps for the document id.
        Return CStr(Co.Exec("SELECT Asa_sDocSeries FROM AS_AllocateAmount WHERE Asa_lDocId = @d", "@d", doc))
    End Function

    ''' <summary>The stock that the sale page's hidden field carries for the item (code,rate,unit,stock!).</summary>
    Public Function Stock() As String
        Dim hidden As New HtmlInputHidden
        Co.Post()
        Assert.Equal(1, New cls_SaleAddInvoice With {.lblwarn = New Label, .i_finYearId = 1}.Hide_Rate(hidden))
        ' The hidden value is a "!"-separated list of comma-separated entries; the entry whose
        ' first field is this item gives its fourth field, the stock, and Single throws unless
        ' exactly one entry matches.
        Return hidden.Value.Split("!"c).Select(Function(e) e.Split(","c)).Single(Function(f) f(0) = CStr(Item))(3)
    End Function

    ''' <summary>Rows (DataRow or DataRowView) as "col|col|..." with numbers in plain form.</summary>
    Public Shared Function Lines(ByVal rows As IEnumerable, ByVal ParamArray cols() As String) As String()
        ' Each row is read by column name through late binding, so DataRow and DataRowView both
        ' work.
        Return rows.Cast(Of Object).Select(Function(r) String.Join("|", cols.Select(Function(c) Text(r(c))))).ToArray()
    End Function

    Private Shared Function Text(ByVal v As Object) As String
        ' Decimals and doubles print with the invariant culture, at most two decimals and no
        ' trailing zeros: 235.00 gives "235" and 10.50 gives "10.5"; DBNull becomes "".
        If TypeOf v Is Decimal OrElse TypeOf v Is Double Then Return CDec(v).ToString("0.##", CultureInfo.InvariantCulture)
        Return If(IsDBNull(v), "", CStr(v))
    End Function
End Class

''' <summary>Sale and purchase invoices, payments and receipts, allocation, journals.</summary>
<Collection("Company")>
Public Class TransactionTests
    Private ReadOnly company As CompanyFixture

    Public Sub New(ByVal company As CompanyFixture)
        Me.company = company
    End Sub

    <Fact>
    Public Sub SaleInvoiceOpensAnItemForTheCustomerAndTakesStock()
        Dim b As New Books(company)
        Dim sale As New cls_SaleAddInvoice With {.lblwarn = New Label, .i_finYearId = 1}
        Dim types As New DropDownList, customers As New DropDownList
        sale.populateInvType(types)
        ' The invoice type list holds the values 0, 1 and 3.
        Assert.Equal({"0", "1", "3"}, types.Items.Cast(Of ListItem).Select(Function(i) i.Value))
        company.Post()
        Assert.Equal(1, sale.LoadInfo(0, 3, customers))
        Assert.Equal("Cust " & b.Tag, customers.Items.FindByValue(CStr(b.Customer)).Text)
        Assert.Equal("10", b.Stock())

        Dim doc As Integer = b.Sale("4", "05/05/2026")
        Assert.True(doc > 0)
        ' The sale of 4 leaves one open item of 235 for the customer and takes the stock from the
        ' opening 10 down to 6.
        Assert.Equal({b.InvoiceNo(doc) & "|05/05/2026|235|Credit to customer"}, b.Pending("R", b.Customer))
        Assert.Equal("6", b.Stock())
    End Sub

    <Fact>
    Public Sub PurchaseInvoiceOpensAnItemForTheSupplierAndAddsStock()
        Dim b As New Books(company)
        Dim buy As New clsPurchaseInvoice With {.lblwarn = New Label}
        Dim suppliers As New DropDownList, rates As New HtmlInputHidden, units As New HtmlInputHidden
        company.Post()
        Assert.Equal(1, buy.LoadInfo(suppliers, 1))
        Assert.NotNull(suppliers.Items.FindByValue(CStr(b.Supplier)))

        Dim doc As Integer = b.Purchase("5", "06/05/2026")
        Assert.True(doc > 0)
        ' 5 at 30 is 150 plus 26.25 VAT, so 176.25 is owed to the supplier, and the stock becomes
        ' 10 + 5 = 15.
        Assert.Equal({b.InvoiceNo(doc) & "|06/05/2026|176.25|Debit to supplier"}, b.Pending("P", b.Supplier))
        Assert.Equal("15", b.Stock())
        company.Post()
        ' Each hidden-field builder returns 1 on success, so the sum is 2.
        Assert.Equal(2, buy.Hide_Rate(rates, 1) + buy.Hide_Unit(units, 1))
        ' A leading "!" gives the first entry a separator as well; rates show two decimals, and
        ' units carry the unit id and name.
        Assert.Contains("!" & b.Item & ",30.00!", "!" & rates.Value)
        Assert.Contains("!" & b.Item & ",2,Kg!", "!" & units.Value)
    End Sub

    <Fact>
    Public Sub ReceiptsAndPaymentsMoveTheBankAndOpenUnallocatedItems()
        Dim b As New Books(company)
        Dim bank As New clsBankCashPaymentReciept With {.finYearId = 1}
        company.Post()
        ' A new customer has no unallocated receipt until one is saved.
        Assert.False(bank.returnFlagPendingInvoice(b.Customer, "S", "BR"))
        Assert.True(b.Bankings("MBR", 300, "07/05/2026") > 0)
        Assert.True(b.Bankings("MBP", 120, "08/05/2026") > 0)
        company.Post()
        ' 300 received less 120 paid leaves 180 in the bank for the year.
        Assert.Equal(180.0, bank.returnCurrentBalance(b.Bank, "20260401", "20270331"))
        Assert.True(bank.returnFlagPendingInvoice(b.Customer, "S", "BR"))
        Assert.True(bank.returnFlagPendingInvoice(b.Supplier, "P", "BP"))
    End Sub

    <Fact>
    Public Sub ReceiptsAllocatedToAnInvoiceLeaveItsRemainderThenClearIt()
        Dim b As New Books(company)
        Dim invoice As String = b.InvoiceNo(b.Sale("4", "05/05/2026"))
        Dim popup As New clsBankPopUp
        ' Each pass pairs a receipt amount with the pending list after allocating it: 100 leaves
        ' 235 - 100 = 135 open, then 135 clears the invoice and empties the list.
        For Each s In {Tuple.Create(100, invoice & "|05/05/2026|135|Credit to customer"), Tuple.Create(135, "")}
            company.Post()
            Dim receipt As Integer = popup.RetunIntSaveData("BankCashPaymentReceipt", CStr(b.Bank), "MBR", CStr(b.Customer), "alloc", "09/05/2026", CStr(s.Item1), "", "09/05/2026", "1")
            company.Post()
            ' The allocation names the invoice, the amount, the customer and the receipt as "MBR"
            ' plus its id.
            Assert.Equal(1, popup.ReturnIntSaveAllocationDetails(invoice, CStr(s.Item1), "1", CStr(b.Customer), "MBR" & receipt, "09/05/2026", "0", CStr(s.Item1), "BR", "1"))
            Assert.Equal(s.Item2, String.Join(",", b.Pending("R", b.Customer)))
        Next
        company.Post()
        ' With the invoice fully allocated, the customer has no pending receipt left.
        Assert.False(New clsBankCashPaymentReciept().returnFlagPendingInvoice(b.Customer, "S", "BR"))
    End Sub

    <Fact>
    Public Sub ContraMovesBothBalancesAndAnUnbalancedOneIsRefused()
        Dim b As New Books(company)
        ' A debit of 500 against a credit of 400 does not balance and is refused with 0; the
        ' balanced 500 and 500 voucher is saved.
        Assert.Equal(0, b.Journal($"BT|||{b.Bank}!!!D!!!500!!!x|||{b.Cash}!!!C!!!400!!!x", "10/05/2026", 500))
        Assert.True(b.Journal($"BT|||{b.Bank}!!!D!!!500!!!x|||{b.Cash}!!!C!!!500!!!x", "10/05/2026", 500) > 0)
        Dim accounts As New DropDownList
        company.Post()
        ' Filters to account types B and M, the bank and cash ledgers that Books made; each item's
        ' value is "id#balance".
        Call New clsBankCashJournal().FillAccounts(accounts, "IN ('B','M')", "20260401", "31/05/2026", 1)
        ' Only the balanced voucher counts: bank +500 and cash -500, with ".00" removed to compare
        ' whole amounts.
        Assert.Equal($"{b.Bank}#500", accounts.Items.FindByText("Bank " & b.Tag).Value.Replace(".00", ""))
        Assert.Equal($"{b.Cash}#-500", accounts.Items.FindByText("Cash " & b.Tag).Value.Replace(".00", ""))
    End Sub

    <Fact>
    Public Sub BadFieldsAndRefusedDocumentsReturnZeroWithTheReason()
        Dim b As New Books(company)
        Dim warn As New Label
        ' Val("four") makes the amount 0 while the quantity field still reads "four", so the sale
        ' is refused with a Quantity message.
        Assert.Equal(0, b.Sale("four", "05/05/2026", warn:=warn))
        Assert.Contains("Quantity", warn.Text)
        ' An unknown party id makes the save fail, reported with the general busy message.
        Assert.Equal(0, b.Sale("4", "05/05/2026", "999999", warn))
        Assert.Equal("Server busy, please try after some time", warn.Text)
        Assert.Equal(0, b.Purchase("five", "05/05/2026", warn))
        Assert.Contains("Quantity", warn.Text)
        ' A zero-amount banking is refused with 0.
        Assert.Equal(0, b.Bankings("MBR", 0, "05/05/2026"))
        ' None of the refused documents left an open item or moved the stock from 10.
        Assert.Empty(b.Pending("R", b.Customer))
        Assert.Equal("10", b.Stock())
    End Sub
End Class
