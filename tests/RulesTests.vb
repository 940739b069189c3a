Imports System.Text
Imports BusinessLayers

''' <summary>
''' The form rules and the arithmetic that need no database.
''' </summary>
Public Class RulesTests
    ''' <summary>An invoice form as the page posts it: item 3 in the first row, the others empty.</summary>
    Friend Shared Function InvoiceForm(ByVal ParamArray changes() As String) As String()
        ' Row 1 is a full line for item 3: 4 at 50 makes 200, with 35 VAT (17.5%); lblTotal and
        ' lblTotalVat hold the same 200 and 35.
        Dim fields As New Dictionary(Of String, String) From {{"drpAccount", "20"}, {"txtInvoiceDate", "05/04/2026"}, {"lblTotal", "200"}, {"lblTotalVat", "35"}}
        For i As Integer = 1 To 5
            Dim first As Boolean = (i = 1)
            fields("drpItem_" & i) = If(first, "3", "0")
            ' Unused rows carry unit "-" and zeros.
            fields("txtUnit_" & i) = If(first, "Kg", "-")
            fields("txtQuantity_" & i) = If(first, "4", "0")
            fields("txtRate_" & i) = If(first, "50", "0")
            fields("txtAmount_" & i) = If(first, "200", "0")
            fields("txtVatAmt_" & i) = If(first, "35", "0")
        Next
        ' Changes come in name and value pairs that overwrite or add fields; an odd count throws
        ' on the missing value.
        For i As Integer = 0 To changes.Length - 1 Step 2
            fields(changes(i)) = changes(i + 1)
        Next
        ' Flattened back into name, value, name, value order for Post.
        Return fields.SelectMany(Function(f) {f.Key, f.Value}).ToArray()
    End Function

    <Fact>
    Public Sub CheckDataNeedsOneItemOnSaleAndPurchase()
        Dim sale As New cls_SaleAddInvoice With {.lblwarn = New Label}
        Dim purchase As New clsPurchaseInvoice With {.lblwarn = New Label}
        ' With item 1 cleared, all five rows read "0", so both forms refuse with the same message.
        FormContext.Post(InvoiceForm("drpItem_1", "0"))
        Assert.False(sale.Check_Data())
        Assert.False(purchase.Check_Data())
        Assert.Equal("Please select at least one product.", sale.lblwarn.Text)
        Assert.Equal("Please select at least one product.", purchase.lblwarn.Text)
        ' Item 1 stays 3 and rows 2 to 5 take items as well; with at least one item both checks
        ' pass.
        FormContext.Post(InvoiceForm("drpItem_2", "4", "drpItem_3", "5", "drpItem_4", "6", "drpItem_5", "7"))
        Assert.True(sale.Check_Data())
        Assert.True(purchase.Check_Data())
    End Sub

    <Fact>
    Public Sub InvoiceValidationReportsBadAndMissingFields()
        Dim sale As New cls_SaleAddInvoice With {.lblwarn = New Label}
        Dim purchase As New clsPurchaseInvoice With {.lblwarn = New Label}
        FormContext.Post(InvoiceForm())
        Assert.True(sale.Input_Validation())
        Assert.True(purchase.Input_Validation())
        Assert.Equal("", sale.lblwarn.Text)

        ' Three fields are spoiled at once: a non-numeric quantity, an impossible date and an
        ' empty account; each is named in one message under the common heading, while the
        ' untouched rate is not.
        FormContext.Post(InvoiceForm("txtQuantity_1", "four", "txtInvoiceDate", "31/02/2026", "drpAccount", ""))
        Assert.False(sale.Input_Validation())
        Assert.False(purchase.Input_Validation())
        For Each message As String In {sale.lblwarn.Text, purchase.lblwarn.Text}
            Assert.StartsWith("Following error occured...<br>", message)
            Assert.Contains("Account Name", message)
            Assert.Contains("Invoice Date", message)
            Assert.Contains("Quantity", message)
            Assert.DoesNotContain("Rate", message)
        Next
    End Sub

    <Fact>
    Public Sub ItemValidationNeedsNumbers()
        Dim item As New clsItemSetup_Add With {.lblWarn = New Label}
        ' Pairs of field name and value; index 5 is the value of OpenQty.
        Dim form() As String = {"ProductName", "Bolt", "Desc", "Steel bolt", "OpenQty", "10", "OpenVal", "25", "MinQty", "2", "PurRate", "2.5", "PurUnit", "1", "PurAcc", "50", "SalesRate", "4", "SalesUnit", "1", "SalesAcc", "40"}
        FormContext.Post(form)
        Assert.True(item.Input_Validation())
        ' A non-numeric opening quantity fails validation, names the field and makes the warning
        ' visible.
        form(5) = "ten"
        FormContext.Post(form)
        Assert.False(item.Input_Validation())
        Assert.Contains("Opening Quantity", item.lblWarn.Text)
        Assert.True(item.lblWarn.Visible)
    End Sub

    <Fact>
    Public Sub ItemSearchBuildsNameAndStockConditions()
        ' The name condition doubles the apostrophe inside the like pattern, and inventoryStatus 2
        ' becomes the band from 5 to under 10 on opening plus purchased minus sold quantity.
        Dim item As New clsItemSetup_Add With {.str_searchQuery = "SELECT * FROM NARMST, ITMMST", .str_Where = "narmst_sItemCode = itmmst_nItemCode", .productName1 = "O'Bolt", .inventoryStatus = 2, .str_OrderBy = "narmst_sItemName", .str_OrderType = "DESC"}
        Assert.Equal("SELECT * FROM NARMST, ITMMST  WHERE  narmst_sItemCode = itmmst_nItemCode AND  NARMST.narmst_sItemName like '%O''Bolt%'  AND  (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) >= 5 AND (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) < 10 ORDER BY  narmst_sItemName DESC", item.ReturnDataInvoice().ToString())
        ' With only the base query set, no WHERE or ORDER BY is added, only a trailing space.
        Assert.Equal("SELECT * FROM NARMST ", New clsItemSetup_Add With {.str_searchQuery = "SELECT * FROM NARMST"}.ReturnDataInvoice().ToString())
    End Sub

    <Fact>
    Public Sub InvoiceSearchBuildsNumberAndDateConditions()
        ' The invoice number becomes a like on Asa_sDocSeries with its quote doubled, and the date
        ' is matched exactly as the yyyymmdd text given.
        Dim search As New clsBuildSearchToViewRecords With {.str_searchQuery = "SELECT * FROM AS_AllocateAmount", .str_Where = "Asa_sdoctype = 'S'", .str_InvoiceNo = "INV'1", .str_InvoiceDate = "20260405", .str_OrderBy = "Asa_iDocDt", .str_OrderType = "ASC"}
        Assert.Equal("SELECT * FROM AS_AllocateAmount  WHERE  Asa_sdoctype = 'S' AND Asa_sDocSeries like '%INV''1%' AND  Asa_iDocDt =  '20260405'  ORDER BY  Asa_iDocDt ASC", search.ReturnDataInvoice().ToString())
        Assert.Equal("SELECT * FROM AS_AllocateAmount ", New clsBuildSearchToViewRecords With {.str_searchQuery = "SELECT * FROM AS_AllocateAmount"}.ReturnDataInvoice().ToString())
    End Sub

    <Fact>
    Public Sub RunningTotalMovesTheTotalAndMarksCredit()
        Dim running As New GetRunningTotal
        Dim total As Double = 100
        Dim sign As String = "(Dr.)"
        ' runningTotal adds the debit and subtracts the credit: 100 + 50 - 30 = 120, which is
        ' still positive, so the sign stays "(Dr.)".
        Assert.Equal(120.0, running.runningTotal(total, 50, 30, sign))
        Assert.Equal("(Dr.)", sign)
        ' The first call wrote 120 back into total, so 120 + 20 - 170 = -30; total and sign are
        ' both written back, and the sign turns "(Cr.)" below zero.
        Assert.Equal(-30.0, running.runningTotal(total, 20, 170, sign))
        Assert.Equal(-30.0, total)
        Assert.Equal("(Cr.)", sign)
    End Sub

    <Fact>
    Public Sub PaymentDateGivesFinancialYearEndAndDocumentId()
        Dim payment As New clsBankCashPaymentReciept
        Dim endDate As String = "", docId As String = ""
        ' From a dd/mm/yyyy date, the end date is the last day of that month as yyyymmdd, 30 June
        ' here, and the document id is the date's digits without slashes.
        payment.Create_CurrDate("15/06/2026", endDate, docId)
        Assert.Equal("20260630", endDate)
        Assert.Equal("15062026", docId)
        payment.Create_CurrDate("10/02/2024", endDate, docId)
        ' February 2024 is a leap year, which gives the 29th; January gives the 31st.
        Assert.Equal("20240229", endDate)
        payment.Create_CurrDate("10/01/2026", endDate, docId)
        Assert.Equal("20260131", endDate)
    End Sub

    <Fact>
    Public Sub CompanyWithoutPartnerShareIsRefused()
        Dim company As New clsCreateCompany
        ' The same "!!!" builder, an empty list, stands in for every list argument.
        Dim empty As New StringBuilder("!!!")
        ' With zero amounts and empty lists, the save returns -1.
        Assert.Equal(-1, company.returnResultSaveData(1, "01/04/2026", "31/03/2027", "Acme", "1 Road", "Leeds", "LS1", 0, "", "", 0, "", "", "0", "0", "0", "", 1, 1, "INV", "1", 1, empty, empty, empty, empty, empty, empty, empty, empty, empty, empty))
    End Sub
End Class
