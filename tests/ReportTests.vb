Imports BusinessLayers

''' <summary>
''' The stock reports, the voucher print, the invoice search and print, the period reports, the
''' pending invoices and the running balances: the rows that the repeater, table, grid or data set
''' receives over documents saved through src/'s own calls (see Books).
''' </summary>
<Collection("Company")>
Public Class ReportTests
    ''' <summary>
    ''' The shared company fixture for the "Company" collection; each Books built on it creates its
    ''' own tagged ledgers and item there.
    ''' </summary>
    Private ReadOnly company As CompanyFixture

    Public Sub New(ByVal company As CompanyFixture)
        Me.company = company
    End Sub

    ''' <summary>
    ''' Projects each bound RepeaterItem to its DataItem so that Books.Lines can read the rows by
    ''' column name; a repeater that was never bound gives an empty sequence.
    ''' </summary>
    Private Shared Function Items(ByVal repeater As Repeater) As IEnumerable
        Return repeater.Items.Cast(Of RepeaterItem).Select(Function(i) i.DataItem)
    End Function

    ''' <summary>
    ''' The sale of 4 at 50 plus 17.5% VAT posts 235 on 20/04, before the May range, so it arrives
    ''' only as the opening balance; the receipt of 100 on 05/05 then leaves 235 - 100 = 135 Dr.
    ''' </summary>
    <Fact>
    Public Sub LedgerAndDrillDownShowTheOpeningThenRunningBalances()
        Dim b As New Books(company)
        b.Sale("4", "20/04/2026")
        Dim receipt As Integer = b.Bankings("MBR", 100, "05/05/2026")
        Dim ledger As New Repeater, months As New Repeater, postings As New Repeater
        company.Post()
        Assert.Equal(1, New clsLedgerDetails().i_generateReport(ledger, "01/05/2026", "31/05/2026", b.Customer, 1, 20260401))
        Assert.Equal({"OB|0|Opening Balance|235|0|235|Dr", $"MBR|{receipt}|Bank {b.Tag}|0|100|135|Dr"}, Books.Lines(Items(ledger), "doc_type", "doc_id", "particulars", "debit", "credit", "balance", "balance_side"))

        Dim drill As New GetRunningTotal
        company.Post()
        ' Level 1 lists months from the start date: an opening row of zeros, April with the 235
        ' sale, then May with the 100 receipt, each row carrying the running balance forward.
        Assert.Equal(3, drill.bindReapeater(months, 1, 1, b.Customer, "20260401", "20260531"))
        Assert.Equal({"Opening Balance|0|0|0", "April 2026|235|0|235", "May 2026|0|100|135"}, Books.Lines(Items(months), "particulars", "debit", "credit", "balance"))
        company.Post()
        ' Level 2 with the May date pair lists postings: first a row with no voucher number that
        ' carries in 235, then the receipt keyed by its type and id joined, down to 135.
        Assert.Equal(2, drill.bindReapeater(postings, 2, 1, b.Customer, "", "", "20260501", "20260531"))
        Assert.Equal({"|235|0|235", $"MBR{receipt}|0|100|135"}, Books.Lines(Items(postings), "voucher_no", "debit", "credit", "balance"))
    End Sub

    ''' <summary>
    ''' The bank takes the 100 receipt and the 40 debit of the contra, 100 + 40 = 140 Dr, while the
    ''' cash side of the same contra is a 40 credit, so its balance is -40 and marked Cr; each
    ''' statement starts with an all-zero opening row.
    ''' </summary>
    <Fact>
    Public Sub BankAndCashStatementsAndTheVoucherPrintShowTheContra()
        Dim b As New Books(company)
        Dim receipt As Integer = b.Bankings("MBR", 100, "05/05/2026")
        ' After the "BT" type, voucher lines are split by "|||" and the fields of a line by "!!!":
        ' account, D or C, amount and narration; the last argument is the voucher total.
        Dim contra As Integer = b.Journal($"BT|||{b.Bank}!!!D!!!40!!!float|||{b.Cash}!!!C!!!40!!!float", "06/05/2026", 40)
        Dim bank As New Repeater, cash As New Repeater
        company.Post()
        Assert.Equal(1, New clsBankDetails().i_generateReport(bank, "01/05/2026", "31/05/2026", b.Bank, CompanyFixture.YearStart, 1))
        Assert.Equal({"0|0|0|0|Dr", $"{receipt}|100|0|100|Dr", $"{contra}|40|0|140|Dr"}, Books.Lines(Items(bank), "doc_id", "debit", "credit", "balance", "balance_side"))
        company.Post()
        Assert.Equal(1, New clsCashStatement().i_generateReport(cash, "01/05/2026", "31/05/2026", b.Cash, CompanyFixture.YearStart, 1))
        Assert.Equal({"0|0|0|0|Dr", $"{contra}|0|40|-40|Cr"}, Books.Lines(Items(cash), "doc_id", "debit", "credit", "balance", "balance_side"))

        company.Post()
        ' The printed voucher shows both sides of the contra under one type name, each with its
        ' narration.
        Dim voucher As DataTable = New clsBankCashJournal().returnDSViewVoucher("", contra, "BT", 1).Tables(0)
        Assert.Equal({$"Bank Contra|{b.Bank}|40|0|float", $"Bank Contra|{b.Cash}|0|40|float"}, Books.Lines(voucher.Rows, "doc_type_name", "acc_no", "debit", "credit", "narration"))
    End Sub

    ''' <summary>
    ''' VAT is 7/40 of the net: the sale of 4 at 50 carries 35 as credit, and the purchase of 2 at
    ''' 30 carries 60 * 7/40 = 10.5 as debit.
    ''' </summary>
    <Fact>
    Public Sub VatReportListsSaleAndPurchaseVatInSerialOrder()
        Dim b As New Books(company)
        Dim sale As Integer = b.Sale("4", "12/05/2026"), buy As Integer = b.Purchase("2", "13/05/2026")
        Dim vat As New Repeater
        company.Post()
        ' The report takes no party, so May documents of other tests on the shared company can
        ' appear; only the numbering, the opening row and these two rows are checked.
        Assert.Equal(1, New clsVatDetails().i_generateReport(vat, 1, CompanyFixture.YearStart, "01/05/2026", "31/05/2026"))
        Dim rows() As String = Books.Lines(Items(vat), "t_srno", "doc_type", "doc_id", "debit", "credit")
        ' t_srno must run 1, 2, 3 and onward in row order with no gap.
        Assert.Equal(Enumerable.Range(1, rows.Length).Select(Function(i) CStr(i)), rows.Select(Function(r) r.Split("|"c)(0)))
        Assert.StartsWith("1|OB|0|", rows(0))
        ' The serial number is cut off at the first "|" so that the two rows match at whatever
        ' position they land.
        Assert.Contains($"S|{sale}|0|35", rows.Select(Function(r) r.Substring(r.IndexOf("|"c) + 1)))
        Assert.Contains($"P|{buy}|10.5|0", rows.Select(Function(r) r.Substring(r.IndexOf("|"c) + 1)))
    End Sub

    ''' <summary>
    ''' Invoice one is 235, and a 100 receipt allocated to it leaves 135 due; invoice two is 2 at 50
    ''' plus 17.50 VAT, 117.50, unpaid; the totals are 352.50 invoiced and 135 + 117.50 = 252.50
    ''' due.
    ''' </summary>
    <Fact>
    Public Sub PendingInvoicesReportGroupsTheCustomersOpenInvoicesWithTotals()
        Dim b As New Books(company)
        Dim first As String = b.InvoiceNo(b.Sale("4", "05/05/2026")), second As String = b.InvoiceNo(b.Sale("2", "06/05/2026"))
        Dim popup As New clsBankPopUp
        company.Post()
        ' The receipt is saved through the allocation pop-up, and its id joined to "MBR" names it
        ' as the source of the allocation below.
        Dim receipt As Integer = popup.RetunIntSaveData("BankCashPaymentReceipt", CStr(b.Bank), "MBR", CStr(b.Customer), "part", "07/05/2026", "100", "", "07/05/2026", "1")
        company.Post()
        Assert.Equal(1, popup.ReturnIntSaveAllocationDetails(first, "100", "1", CStr(b.Customer), "MBR" & receipt, "07/05/2026", "0", "100", "BR", "1"))
        Dim table As New Table
        company.Post()
        Assert.Equal(1, New ClsPending_Invoice_Report().i_generateReport(table, "01/04/2026", "31/03/2027", CStr(b.Customer), 1, CompanyFixture.YearStart))
        ' Rows are compared cell by cell: a customer heading, one row per open invoice with date,
        ' amount and remainder, the customer total, then the grand total.
        Assert.Equal({"Cust " & b.Tag, $"{first}|05/05/2026|235.00|135.00", $"{second}|06/05/2026|117.50|117.50", "|Total Amount|352.50|252.50", "Grand Total|352.50|252.50"},
                     table.Rows.Cast(Of TableRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of TableCell).Select(Function(c) c.Text))))
    End Sub

    <Fact>
    Public Sub SaleInvoicePrintCarriesCompanyCustomerAndLines()
        Dim b As New Books(company)
        Dim invoice As String = b.InvoiceNo(b.Sale("4", "05/05/2026"))
        Dim search As New clsBuildSearchToViewRecords With {.i_finYearId = 1}
        company.Post()
        ' The print row carries the company name passed in, the customer and item names, and 4 *
        ' 50 = 200 with 35 VAT for a net of 235.
        Dim rows As DataTable = search.DisplayInvoice(invoice, "Fixture Trading", company.CompanyId).Tables(0)
        Assert.Equal({$"Fixture Trading|{invoice}|05/05/2026|Cust {b.Tag}|Item {b.Tag}|4|50|200|35|235"}, Books.Lines(rows.Rows, "company_name", "invoice_no", "invoice_date_text", "customer_name", "item_name", "quantity", "rate", "amount", "vat", "net_amount"))
        company.Post()
        ' An invoice number that no document carries gives Nothing rather than an empty data set.
        Assert.Null(search.DisplayInvoice("NO" & b.Tag, "Fixture Trading", company.CompanyId))
    End Sub

    <Fact>
    Public Sub ItemMovementsAndClosingStockBands()
        Dim b As New Books(company)
        b.Purchase("5", "05/05/2026")
        b.Sale("8", "06/05/2026")
        company.Post()
        Dim moves As DataTable = New clsItemSetup_Add().generateDetailedReport("01/05/2026", "31/05/2026", b.Item, 10, 1).Tables(0)
        ' Opening 10, a purchase of 5 makes 15, and a sale of 8 leaves 7; each movement row
        ' carries the stock after it.
        Assert.Equal({"Opening Stock|0|0|10", "Purchase|5|0|15", "Sale|0|8|7"}, Books.Lines(moves.Rows, "movement", "qty_in", "qty_out", "stock_balance"))

        ' closing stock 7 by 31/05 (5 to 9: band 2), 15 by 05/05 (10 or more: band 1)
        For Each c In {Tuple.Create(1, "31/05/2026", 0), Tuple.Create(2, "31/05/2026", 1), Tuple.Create(3, "31/05/2026", 0), Tuple.Create(1, "05/05/2026", 1)}
            Dim grid As New DataGrid
            ' Each case is the inventory band, the end date and the expected row count; band 3
            ' matches neither of the stocks 7 or 15 reached here.
            Dim stock As New clsItemSetup_Add With {.productName1 = "Item " & b.Tag, .FromDate1 = "01/04/2026", .ToDate1 = c.Item2, .inventoryStatus = c.Item1, .GenericGrid = grid}
            company.Post()
            Assert.Equal(c.Item3, stock.BuildGrid_ClosingStock("narmst_sItemName", 1))
            Assert.Equal(c.Item3, grid.Items.Count)
            ' With the 31/05 end the row shows opening 10, purchased 5, sold 8 and closing 7; with
            ' the 05/05 end the sale of 06/05 falls outside, so sold is 0 and closing is 15.
            If c.Item3 = 1 Then Assert.StartsWith($"{b.Item}|Item {b.Tag}|Kg|10|5|{If(c.Item1 = 2, "8|7", "0|15")}|", String.Join("|", grid.Items(0).Cells.Cast(Of TableCell).Select(Function(x) x.Text)))
        Next
    End Sub

    <Fact>
    Public Sub AFailedQueryGivesMinusOneAndKeepsItsDetailOffThePage()
        ' The posted invoice form yields the context, whose session database name is then
        ' replaced, so every call below fails.
        Dim context = company.Post(RulesTests.InvoiceForm()), r As New Repeater, b As New Text.StringBuilder
        context.Session(CommonFiles.DBAccess.DBNameKey) = "OACS"
        ' Failed reports return -1, failed saves return 0, and the flushed response must still
        ' carry no SqlException text.
        Assert.Equal({-1, -1}, {New clsLedgerDetails().i_generateReport(r, "01/05/2026", "31/05/2026", 1, 1, 20260401), New clsBankDetails().i_generateReport(r, "01/05/2026", "31/05/2026", 1, CompanyFixture.YearStart, 1)})
        Assert.Equal(0, New clsBankPopUp().RetunIntSaveData("BankCashPaymentReceipt", "1", "MBR", "2", "n", "07/05/2026", "100", "", "07/05/2026", "1"))
        Assert.Equal(0, New clsPurchaseInvoice With {.lblwarn = New Label}.Return_Data(b, b, b, b, b, b, b, 0, b))
        context.Response.Flush()
        ' The worker request behind the context is the FormContext, and its Output holds what the
        ' response wrote.
        Assert.DoesNotContain("SqlException", CType(CType(context, IServiceProvider).GetService(GetType(Web.HttpWorkerRequest)), FormContext).Output.ToString())
    End Sub
End Class
