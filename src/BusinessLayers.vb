' Two page-support classes built on MasterPopulate, whose helpers run the SQL text, stored
' procedures and form checks used here. GetRunningTotal looks up account names, keeps a running
' debit-minus-credit balance and binds drill-down report rows from ps_rptDrilDown to a Repeater.
' cls_SaleAddInvoice serves a five-row sale invoice form: the caller assigns lblwarn and sets the
' financial year, totals, date and client through properties, then uses Hide_Rate, LoadInfo,
' Check_Data, Input_Validation and Return_Data, which posts everything to InvoiceProductInsert.
' The queries filter on _i_finYearId, which stays 0 until i_finYearId is set. Failures are shown
' through lblwarn, so it must be assigned before any method that writes to it.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.DataSet
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Configuration.ConfigurationSettings
Imports System.Web.UI
Imports CommonFiles

Public Class GetRunningTotal
    Inherits MasterPopulate

    ''' <summary>
    ''' Reads the first column of the first matching ACCMST row for the account and financial year;
    ''' when no row matches or the query throws, the getter ends without a Return and yields
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property AccName(ByVal accid As String, ByVal _finyrId As Integer) As String
        Get

            Dim strsql As String
            Dim dtrAccName As SqlDataReader
            Try
                ' A non-numeric id is replaced by "0" before it is concatenated into the SQL text.
                If Not IsNumeric(accid) Then accid = "0"
                strsql = "SELECT accmst_sAccName From ACCMST Where accmst_nAccNo = " & accid + " And accmst_nFinYearNoFk = " & _finyrId & ""
                dtrAccName = RunSQLReturnDR(strsql)
                If dtrAccName.Read Then
                    Return dtrAccName(0)
                End If
            Catch ex As Exception

            Finally
                ' Runs on every path, including the early Return inside Try, so the reader is
                ' always closed once it was opened.
                If Not dtrAccName Is Nothing Then dtrAccName.Close()
                dtrAccName = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Total is ByRef, so the caller's variable carries the balance from call to call. For example,
    ''' Total 100, debit 20, credit 150 gives 100 + (20 - 150) = -30, and sign becomes "(Cr.)". Sign
    ''' is never set back here, so after a negative balance it stays "(Cr.)" until the caller resets
    ''' it.
    ''' </summary>
    Function runningTotal(ByRef Total As Double, ByVal debit As Double, ByVal credit As Double, ByRef sign As String) As Double
        Total = Total + (debit - credit)
        If Total < 0 Then sign = "(Cr.)"
        Return Total
    End Function


    ''' <summary>
    ''' Returns the number of rows bound, 0 when the procedure returns none, or -1 after tracing an
    ''' exception.
    ''' </summary>
    Public Function bindReapeater(ByVal genericReapeter As Repeater, ByVal calltype As Integer, ByVal finyearid As Integer, ByVal accountid As Integer, Optional ByVal startDate As String = "", Optional ByVal EndDate As String = "", Optional ByVal DocDate As String = "", Optional ByVal DocDateEnd As String = "") As Integer

        Dim dataset As DataSet
        Dim doceDateend As Object

        Try
            doceDateend = DocDateEnd
            ' With no end document date, the start document date is passed as both bounds,
            ' narrowing the range to that single date.
            If DocDateEnd = "" Then
                doceDateend = DocDate

            End If
            dataset = RunSPReturnDataSet("ps_rptDrilDown", _
                                           New SqlParameter("@Call_Type", calltype), _
                                           New SqlParameter("@IdFinYearID", finyearid), _
                                           New SqlParameter("@accmst_nAccNo", accountid), _
                                           New SqlParameter("@startDate", startDate), _
                                           New SqlParameter("@endDate", EndDate), _
                                           New SqlParameter("@docDate", DocDate), _
                                           New SqlParameter("@docDateEnd", doceDateend) _
                                           )

            ' Only a non-empty table is bound; on an empty result the repeater keeps whatever it
            ' was bound to before.
            If dataset.Tables(0).Rows.Count > 0 Then
                genericReapeter.DataSource = dataset.Tables(0).DefaultView
                genericReapeter.DataBind()
                Return dataset.Tables(0).Rows.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            ' The error is traced and the function returns -1.
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            Return -1

        End Try
    End Function
End Class

Public Class cls_SaleAddInvoice : Inherits MasterPopulate
    ''' <summary>
    ''' Message label for every warning in this class; it must be assigned by the page before the
    ''' methods below run, since they write to it on failure.
    ''' </summary>
    Public lblwarn As Label

    ''' <summary>
    ''' -1000 marks "not set"; until a value is assigned, the getter ends without a Return and gives
    ''' Nothing.
    ''' </summary>
    Private _i_InvoiceType As Integer = -1000
    Public Property i_InvoiceType() As Object
        Get
            If _i_InvoiceType <> -1000 Then
                Return _i_InvoiceType
            End If
        End Get
        Set(ByVal value As Object)
            _i_InvoiceType = value
        End Set
    End Property
    ''' <summary>
    ''' Same -1000 marker; because the property is Double, an unset total reads as 0, and so does a
    ''' real total of exactly -1000.
    ''' </summary>
    Private _i_Total As Double = -1000
    Public Property i_Total() As Double
        Get
            If _i_Total <> -1000 Then
                Return _i_Total
            End If
        End Get
        Set(ByVal value As Double)
            _i_Total = value
        End Set
    End Property
    ''' <summary>
    ''' Same rule as i_Total: an unset or -1000 VAT total reads as 0.
    ''' </summary>
    Private _i_TotalVat As Double = -1000
    Public Property i_TotalVat() As Double
        Get
            If _i_TotalVat <> -1000 Then
                Return _i_TotalVat
            End If
        End Get
        Set(ByVal value As Double)
            _i_TotalVat = value
        End Set
    End Property
    ''' <summary>
    ''' An empty string marks "not set"; the getter then returns Nothing.
    ''' </summary>
    Private _str_InvoiceDate As String = ""
    Public Property str_InvoiceDate() As String
        Get
            If Not _str_InvoiceDate = "" Then
                Return _str_InvoiceDate
            End If
        End Get
        Set(ByVal value As String)
            _str_InvoiceDate = value
        End Set
    End Property
    ''' <summary>
    ''' Same empty-string rule as the invoice date.
    ''' </summary>
    Private _str_InvoicingClient As String = ""
    Public Property str_InvoicingClient() As String
        Get
            If Not _str_InvoicingClient = "" Then
                Return _str_InvoicingClient
            End If
        End Get
        Set(ByVal value As String)
            _str_InvoicingClient = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only; its only readers are the SQL filters and the procedure parameters inside this
    ''' class.
    ''' </summary>
    Private _i_finYearId As Integer
    Public WriteOnly Property i_finYearId() As Integer
        Set(ByVal value As Integer)
            _i_finYearId = value
        End Set
    End Property
    ''' <summary>
    ''' Packs every item of the financial year into the hidden field as "code,rate,unit,stock!"
    ''' records. For example, item 12 at rate 45.5 in unit Kg with stock 35 adds "12,45.5,Kg,35!".
    ''' Returns 1 on success, or 0 after a warning.
    ''' </summary>
    Public Function Hide_Rate(ByVal itemval As HtmlControls.HtmlInputHidden) As Integer
        Dim strsql As String
        Dim dsProduct As DataSet
        Dim i As Integer
        Dim strHide As String
        Try
            dsProduct = New DataSet
            ' STK_VAL subtracts the minimum quantity only when it does not exceed purchased minus
            ' sold. For example, opening 10, purchased 50, sold 20 and minimum 5: 5 <= 30, so
            ' STK_VAL is 40 - 5 = 35. The test uses ISNULL but the value does not, so a NULL
            ' quantity there gives a NULL STK_VAL. Items whose sale unit has no UNITMASTER row are
            ' left out.
            strsql = "SELECT I.itmmst_nItemCode, I.itmmst_dSaleRate,U.UnitName, case when itmmst_dMinQty <= (isnull(itmmst_dTotPurQty,0)-isnull(itmmst_dTotSalesQty,0)) then convert(varchar,(itmmst_dOpnBalQty+itmmst_dTotPurQty-itmmst_dTotSalesQty)-itmmst_dMinQty) else convert(varchar,(itmmst_dOpnBalQty+itmmst_dTotPurQty-itmmst_dTotSalesQty)) end as STK_VAL FROM ITMMST I,UNITMASTER U WHERE I.itmmst_sSaleUnit=U.UnitId   and I.itmmst_nFinYearNoFk = " & _i_finYearId
            dsProduct = RunSQLReturnDS(strsql)
            If (dsProduct.Tables(0).Rows.Count > 0) Then
                For i = 0 To dsProduct.Tables(0).Rows.Count - 1
                    ' Fields are comma-separated and each record ends with "!", so the reader of
                    ' the hidden field splits on "!" first, then on ",".
                    strHide = strHide & dsProduct.Tables(0).Rows(i).Item(0) & "," & dsProduct.Tables(0).Rows(i).Item(1) & "," & dsProduct.Tables(0).Rows(i).Item(2) & "," & dsProduct.Tables(0).Rows(i).Item(3) & "!"
                Next
            End If
            itemval.Value = strHide
            dsProduct.Clear()
            dsProduct = Nothing
            Return 1
        Catch ex As Exception
            lblwarn.Text = "Server busy, please try after some time"
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns False with a warning only when all five item dropdowns post "0". A field that is
    ''' missing from the post compares as an empty string, not "0", so it counts as selected.
    ''' </summary>
    Public Function Check_Data() As Boolean
        Dim i As Integer
        Dim intCount As Integer
        intCount = 0
        For i = 1 To 5
            If Me.Request.Form("drpItem_" & i) = "0" Then
                intCount = intCount + 1
            End If
        Next
        If intCount = 5 Then
            lblwarn.Text = "Please select at least one product."
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Builds the current date as two-digit day, two-digit month and four-digit year; for example,
    ''' day 5 is padded to "05".
    ''' </summary>
    Public Sub Create_CurrDate()
        Dim strbCrNo As String
        Try
            Dim strcurrday As String
            If Day(Date.Today) < 10 Then
                strcurrday = "0" & Day(Date.Today)
            Else
                strcurrday = Day(Date.Today)
            End If
            Dim stcurrmonth As String
            If Month(Date.Today) < 10 Then
                stcurrmonth = "0" & Month(Date.Today)
            Else
                stcurrmonth = Month(Date.Today)
            End If
            Dim strcurryear As String
            strcurryear = Year(Date.Today)
            strbCrNo = strcurrday & stcurrmonth & strcurryear
        Catch ex As Exception
            lblwarn.Text = "Server busy, please try after some time"
        End Try
    End Sub
    ''' <summary>
    ''' Maps acctType 1, 2 and 3 to ledger types "M", "D" and "C"; any other value leaves strled
    ''' Nothing, which concatenates as an empty filter value. Returns 1 after binding and 0 after an
    ''' exception. When no rows come back, it returns the Integer default 0 without a warning.
    ''' </summary>
    Public Function LoadInfo(ByVal ACCID As Integer, ByVal acctType As Integer, ByVal genericDropDown As DropDownList) As Integer
        Dim strled As String
        Dim dr As SqlDataReader

        Try
            If acctType = 2 Then
                strled = "D"
            ElseIf acctType = 1 Then
                strled = "M"
            ElseIf acctType = 3 Then
                strled = "C"
            End If
            dr = RunSQLReturnDR("SELECT accmst_nAccNo, accmst_sAccName FROM ACCMST WHERE  accmst_cAccGrpFlg='A'AND accmst_cLdgType='" & strled & "'  and accmst_nFinYearNoFk = " & _i_finYearId)

            If dr.HasRows = True Then

                genericDropDown.DataValueField = "accmst_nAccNo"
                genericDropDown.DataTextField = "accmst_sAccName"

                genericDropDown.DataSource = dr
                genericDropDown.DataBind()
                ' Inserted after DataBind so that binding does not replace it; the placeholder's
                ' value of 0 is what an unselected account posts.
                genericDropDown.Items.Insert(0, New ListItem("--Select Account--", 0))

                Return 1

            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            lblwarn.Text = "Server busy, please try after some time"
            Return 0
        Finally
            ' The Finally runs after DataBind, so the reader stays open while the dropdown
            ' consumes it.
            If Not dr Is Nothing Then dr.Close()
        End Try
    End Function


    ''' <summary>
    ''' Runs Input_Validation first; on failure it returns 0 and leaves the validation message in
    ''' lblwarn. Each StringBuilder holds the per-row values for one column, sent as strings
    ''' alongside the "!!!" delimiter parameter. The totals are read through the properties, so
    ''' unset totals go out as 0.
    ''' </summary>
    Public Function Return_Data(ByVal strbItem As System.Text.StringBuilder, ByVal strbRate As System.Text.StringBuilder, ByVal strbQuantity As System.Text.StringBuilder, ByVal strbAmount As System.Text.StringBuilder, ByVal strbVat As System.Text.StringBuilder, ByVal strbIncAcc As System.Text.StringBuilder, ByVal strbIncAmt As System.Text.StringBuilder, ByVal TotalInc As Double, ByVal strbIncVat As System.Text.StringBuilder) As Integer
        Dim i_NetAmount As Double
        Dim objReturnValue As Integer
        Try
            If Input_Validation() Then
                ' Net is goods plus VAT; for example, a total of 1000 and VAT of 125 give 1125.
                i_NetAmount = i_Total + i_TotalVat
                objReturnValue = RunSPReturnInteger("InvoiceProductInsert", _
                                                            New SqlParameter("@_TransDate", _str_InvoiceDate), _
                                                            New SqlParameter("@_Account", str_InvoicingClient), _
                                                            New SqlParameter("@_InvoiceNo", ""), _
                                                            New SqlParameter("@_Product_Code", strbItem.ToString()), _
                                                            New SqlParameter("@_Rate", strbRate.ToString()), _
                                                            New SqlParameter("@_Quantity", strbQuantity.ToString()), _
                                                            New SqlParameter("@_Amount", strbAmount.ToString()), _
                                                            New SqlParameter("@_VAT", strbVat.ToString()), _
                                                            New SqlParameter("@_TotalAmt", i_Total), _
                                                            New SqlParameter("@_TotalVat", i_TotalVat), _
                                                            New SqlParameter("@_NetAmount", i_NetAmount), _
                                                            New SqlParameter("@_Delimiter", "!!!"), _
                                                            New SqlParameter("@_finYearId", _i_finYearId), _
                                                            New SqlParameter("@Asa_nTransferId", _i_finYearId), _
                                                            New SqlParameter("@exp_Acc", strbIncAcc.ToString()), _
                                                            New SqlParameter("@exp_Total", TotalInc), _
                                                            New SqlParameter("@exp_Total_StrbAmnt", strbIncAmt.ToString()), _
                                                           New SqlParameter("@arr_ExpVatAmt", strbIncVat.ToString()) _
                                                                                                                     )
                ' A procedure result of 0 is treated as failure; any other value is passed back to
                ' the caller unchanged.
                If objReturnValue = 0 Then
                    lblwarn.Text = "Server busy, please try after some time"
                    Return 0
                Else
                    Return objReturnValue
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            lblwarn.Text = "Server busy, please try after some time"
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Each frmCheck call receives the messages gathered so far and returns them with its own
    ''' message appended, so the checks must keep chaining vErrorSTR. Returns True only when no
    ''' message was added. After an exception it shows a warning and returns the Boolean default
    ''' False.
    ''' </summary>
    Public Function Input_Validation() As Boolean
        Dim vError As Boolean = True
        Dim vErrorSTR As String
        Try
            vErrorSTR = ""
            vErrorSTR = frmCheck("number", Request.Form("drpAccount"), vErrorSTR, "Account Name", "no")
            vErrorSTR = frmCheck("date", Request.Form("txtInvoiceDate"), vErrorSTR, "Invoice Date", "no")
            vErrorSTR = frmCheck("number", Request.Form("drpItem_1"), vErrorSTR, "Item", "no")
            vErrorSTR = frmCheck("number", Request.Form("drpItem_2"), vErrorSTR, "Item", "no")
            vErrorSTR = frmCheck("number", Request.Form("drpItem_3"), vErrorSTR, "Item", "no")
            vErrorSTR = frmCheck("number", Request.Form("drpItem_4"), vErrorSTR, "Item", "no")
            vErrorSTR = frmCheck("number", Request.Form("drpItem_5"), vErrorSTR, "Item", "no")
            vErrorSTR = frmCheck("text_area", Request.Form("txtUnit_1"), vErrorSTR, "Unit", "no")
            vErrorSTR = frmCheck("text_area", Request.Form("txtUnit_2"), vErrorSTR, "Unit", "no")
            vErrorSTR = frmCheck("text_area", Request.Form("txtUnit_3"), vErrorSTR, "Unit", "no")
            vErrorSTR = frmCheck("text_area", Request.Form("txtUnit_4"), vErrorSTR, "Unit", "no")
            vErrorSTR = frmCheck("text_area", Request.Form("txtUnit_5"), vErrorSTR, "Unit", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtQuantity_1"), vErrorSTR, "Quantity", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtQuantity_2"), vErrorSTR, "Quantity", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtQuantity_3"), vErrorSTR, "Quantity", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtQuantity_4"), vErrorSTR, "Quantity", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtQuantity_5"), vErrorSTR, "Quantity", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtRate_1"), vErrorSTR, "Rate", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtRate_2"), vErrorSTR, "Rate", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtRate_3"), vErrorSTR, "Rate", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtRate_4"), vErrorSTR, "Rate", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtRate_5"), vErrorSTR, "Rate", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtAmount_1"), vErrorSTR, "Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtAmount_2"), vErrorSTR, "Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtAmount_3"), vErrorSTR, "Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtAmount_4"), vErrorSTR, "Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtAmount_5"), vErrorSTR, "Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtVatAmt_1"), vErrorSTR, "VAT Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtVatAmt_2"), vErrorSTR, "VAT Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtVatAmt_3"), vErrorSTR, "VAT Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtVatAmt_4"), vErrorSTR, "VAT Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("txtVatAmt_5"), vErrorSTR, "VAT Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("lblTotal"), vErrorSTR, "Total Amount", "no")
            vErrorSTR = frmCheck("number", Request.Form("lblTotalVat"), vErrorSTR, "Toatl Vat Amount", "no")
            ' The accumulated messages are wrapped in <br> markup because the label renders them
            ' as HTML.
            If Not vErrorSTR = "" Then
                vErrorSTR = "Following error occured...<br>" & vErrorSTR & "<br><br>"
                Me.lblwarn.Text = vErrorSTR
                vError = False
            End If
            Return vError
        Catch ex As Exception
            lblwarn.Text = "Server busy, please try after some time"
        End Try
    End Function
    ''' <summary>
    ''' Inserts at fixed positions 0 to 2, so these three entries come before any items already in
    ''' the list. Cash and Credit Sale carry values 1 and 3, the same codes LoadInfo accepts as
    ''' acctType.
    ''' </summary>
    Public Sub populateInvType(ByVal genericDropdownList As DropDownList)
        genericDropdownList.Items.Insert(0, New ListItem("---Select Sale Type---", 0))
        genericDropdownList.Items.Insert(1, New ListItem("Cash Sale", 1))
        genericDropdownList.Items.Insert(2, New ListItem("Credit Sale", 3))
    End Sub

End Class
