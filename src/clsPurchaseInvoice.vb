' Supports a purchase-invoice entry page. It fills hidden inputs and an account drop-down from the
' item and account masters of one financial year, checks the posted form, and saves the invoice
' through a stored procedure. The lookup methods take the financial year as an argument. The save
' path instead reads header values from properties the page must set beforehand, plus line lists
' the page packs into StringBuilders. Return_Data runs Input_Validation first and calls the
' procedure only when validation passes, and each method writes its failure text to lblwarn.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Public Class clsPurchaseInvoice : Inherits CommonFiles.MasterPopulate

    ''' <summary>
    ''' This is the page label that receives every error message. The page must assign it before
    ''' calling any method, because every Catch block and every failed check writes to it.
    ''' </summary>
    Public lblwarn As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The value -1000 here, like the empty strings below, marks a field as not set. A getter
    ''' returns the field only when it differs from its marker; otherwise it falls off the end and
    ''' yields the type's default: Nothing, or 0 for Double.
    ''' </summary>
    Private _i_InvoiceType As Integer = -1000
    Private _i_Total As Double = -1000.0
    Private _i_TotalVat As Double = -1000.0
    Private _str_InvoiceDate As String = ""
    Private _str_Account As String = ""
    Private _str_InvoicingClient As String = ""
    Private _str_InvRefNo As String = ""
    ''' <summary>
    ''' This field has no marker and no getter. It stays 0 unless the page sets i_finYearId before
    ''' Return_Data, which passes it to the procedure twice.
    ''' </summary>
    Private _i_finYearId As Integer

    ''' <summary>
    ''' The Integer field is exposed as Object, so an unset invoice type reads as Nothing rather
    ''' than 0.
    ''' </summary>
    Property i_InvoiceType() As Object
        Get
            If (Not _i_InvoiceType = -1000) Then
                Return _i_InvoiceType
            End If
        End Get
        Set(ByVal Value As Object)
            _i_InvoiceType = Value
        End Set
    End Property
    ''' <summary>
    ''' An unset total reads as 0, and Return_Data adds that 0 into the net amount without
    ''' complaint.
    ''' </summary>
    Property i_Total() As Double
        Get
            If (Not _i_Total = -1000.0) Then
                Return _i_Total
            End If
        End Get
        Set(ByVal Value As Double)
            _i_Total = Value
        End Set
    End Property
    Property i_TotalVat() As Double
        Get
            If (Not _i_TotalVat = -1000.0) Then
                Return _i_TotalVat
            End If
        End Get
        Set(ByVal Value As Double)
            _i_TotalVat = Value
        End Set
    End Property
    ''' <summary>
    ''' An unset or empty date reads as Nothing, although Return_Data itself sends the private
    ''' field, not this getter.
    ''' </summary>
    Property str_InvoiceDate() As String
        Get
            If (Not _str_InvoiceDate = "") Then
                Return _str_InvoiceDate
            End If
        End Get
        Set(ByVal Value As String)
            _str_InvoiceDate = Value
        End Set
    End Property
    Property str_Account() As String
        Get
            If (Not _str_Account = "") Then
                Return _str_Account
            End If
        End Get
        Set(ByVal Value As String)
            _str_Account = Value
        End Set
    End Property
    Property str_InvoicingClient() As String
        Get
            If (Not _str_InvoicingClient = "") Then
                Return _str_InvoicingClient
            End If
        End Get
        Set(ByVal Value As String)
            _str_InvoicingClient = Value
        End Set
    End Property
    Property str_InvRefNo() As String
        Get
            If (Not _str_InvRefNo = "") Then
                Return _str_InvRefNo
            End If
        End Get
        Set(ByVal Value As String)
            _str_InvRefNo = Value
        End Set
    End Property

    ''' <summary>
    ''' The year can only be written here; it is read back solely through _i_finYearId inside
    ''' Return_Data.
    ''' </summary>
    WriteOnly Property i_finYearId() As Integer
        Set(ByVal Value As Integer)
            _i_finYearId = Value
        End Set
    End Property
    ''' <summary>
    ''' this function hides the generic textbox with client item rate. 
    ''' </summary>
    ''' <param name="itemRate">name of the generic textbox</param>
    ''' <param name="finYrId">finYrId</param>
    ''' <returns>int</returns>
    Public Function Hide_Rate(ByVal itemRate As System.Web.UI.HtmlControls.HtmlInputHidden, ByVal finYrId As Integer) As Integer
        Dim dsRate As DataSet
        Dim i As Integer
        Dim strSQLQuery, ItmRate As String
        Try
            ' Selects every item of the given year with its purchase rate, with no other filter,
            ' so the hidden field carries the whole item list.
            strSQLQuery = " SELECT itmmst_nItemCode, itmmst_dPurRate " & _
                    "FROM ITMMST " & _
                    " WHERE itmmst_nFinYearNoFk = " & finYrId
            dsRate = RunSQLReturnDS(strSQLQuery)
            ' The row check only skips the loop; the hidden field is written either way.
            If dsRate.Tables(0).Rows.Count > 0 Then
                For i = 0 To dsRate.Tables(0).Rows.Count - 1
                    ' Each row appends "code,rate!", so items 101 at 12.5 and 102 at 8 give
                    ' "101,12.5!102,8!", with the "!" also after the last pair.
                    ItmRate = ItmRate & dsRate.Tables(0).Rows(i).Item(0) & "," & dsRate.Tables(0).Rows(i).Item(1) & "!"
                Next
            End If
            ' When there are no rows, ItmRate was never assigned, so the field receives Nothing.
            itemRate.Value = ItmRate
            dsRate.Clear()
            dsRate = Nothing
            ' 1 means the field was written; 0 comes only from the Catch.
            Return 1
        Catch ex As Exception
            lblwarn.Text = "Server busy, please try after some time"
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' this function hides the generic textbox with client item unit. 
    ''' </summary>
    ''' <param name="hidUnit">name of the generic textbox</param>
    ''' <param name="finYrId">finYrId</param>
    ''' <returns>int</returns>
    Public Function Hide_Unit(ByVal hidUnit As System.Web.UI.HtmlControls.HtmlInputHidden, ByVal finYrId As Integer) As Integer
        Dim drItmUnit As SqlDataReader
        Dim itmUnit, strSQLQuery As String
        Try
            ' The LEFT JOIN keeps items whose purchase unit has no unitmaster row, so every item
            ' of the year still appears.
            strSQLQuery = " SELECT itmmst_nItemCode, itmmst_sPurUnit, UnitName " & _
                    "FROM ITMMST " & _
                    " LEFT JOIN unitmaster ON (unitmaster.unitid = ITMMST.itmmst_sPurUnit) " & _
                    " WHERE itmmst_nFinYearNoFk = " & finYrId
            ' Unlike Hide_Rate, this uses a data reader and reads it forward once.
            drItmUnit = RunSQLReturnDR(strSQLQuery)
            Do While drItmUnit.Read
                ' Each item appends the triple "code,unitId,unitName!" in reader order; with no
                ' ORDER BY, the database decides that order.
                itmUnit = itmUnit & drItmUnit.Item(0) & "," & drItmUnit.Item(1) & "," & drItmUnit.Item(2) & "!"
            Loop
            ' The reader is closed before the field is written, once the loop has consumed every
            ' row.
            drItmUnit.Close()
            hidUnit.Value = itmUnit
            Return 1
        Catch ex As Exception
            lblwarn.Text = "Server busy, please try after some time"
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' this function checks if any item has been selected
    ''' </summary>
    ''' <returns>bool</returns>
    Public Function Check_Data() As Boolean
        Dim i, j As Integer
        j = 0
        ' Rows are fixed at five, and the names drpItem_1 to drpItem_5 must match the page. Rows
        ' whose item is "0" (no product) are counted; a missing field reads as Nothing, which
        ' differs from "0", so it counts as chosen.
        For i = 1 To 5
            If Request.Form("drpItem_" & i) = "0" Then
                j = j + 1
            End If
        Next i
        ' The form is rejected only when all five rows read "0"; one chosen row is enough to pass.
        If j = 5 Then
            lblwarn.Text = "Please select at least one product."
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' this function creates the current date
    ''' </summary>
    ''' <returns>na</returns>
    Public Sub Create_CurrDate()
        Dim currDate As String
        Dim day1, month1, year1 As String
        Try
            ' Day and month are padded to two digits so the joined string has a fixed width; day 5
            ' and month 3 become "05" and "03".
            If (Day(Date.Today) < 10) Then
                day1 = "0" & Day(Date.Today)
            Else
                day1 = Day(Date.Today)
            End If
            If (Month(Date.Today) < 10) Then
                month1 = "0" & Month(Date.Today)
            Else
                month1 = Month(Date.Today)
            End If
            year1 = Year(Date.Today)
            ' The result is day, month and four-digit year with no separators, eight characters in
            ' total.
            currDate = day1 & month1 & year1
        Catch ex As Exception
            lblwarn.Text = "Server busy, please try after some time"
        End Try
    End Sub

    ''' <summary>
    ''' this function gets list of chart of account A, S and loads it to combo box
    ''' </summary>
    ''' <param name="genericDropDown">combo box</param>
    ''' <returns>1/0</returns>
    Public Function LoadInfo(ByVal genericDropDown As DropDownList, ByVal finYrId As Integer) As Integer
        Dim strSQLQuery As String
        Dim drAccMst As SqlDataReader
        Try
            ' Lists only accounts with group flag "A" and ledger type "S" in the given year.
            strSQLQuery = "SELECT accmst_nAccNo, accmst_sAccName " & _
                   "FROM ACCMST WHERE  accmst_cAccGrpFlg='A' AND accmst_cLdgType='S' " & _
                   " and accmst_nFinYearNoFk = " & finYrId
            drAccMst = RunSQLReturnDR(strSQLQuery)
            ' With no rows, nothing is bound, the drop-down keeps its items, and the function ends
            ' without a Return statement, which gives 0.
            If drAccMst.HasRows = True Then
                With genericDropDown
                    .DataValueField = "accmst_nAccNo"
                    .DataTextField = "accmst_sAccName"
                    .DataSource = drAccMst
                    .DataBind()
                    ' The placeholder is inserted after DataBind, since binding replaces the item
                    ' list; its value 0 is what the page posts when no account is chosen.
                    .Items.Insert(0, New ListItem("--Select Account--", 0))
                End With
                ' 1 is returned only when the list was actually bound.
                Return 1
            End If
        Catch ex As Exception
            lblwarn.Text = "Server busy, please try after some time"
            Return 0
        Finally
            ' Finally closes the reader on every path; DataBind has already read it to the end by
            ' then.
            If Not drAccMst Is Nothing Then drAccMst.Close()
        End Try
    End Function
    ''' <summary>
    ''' This method executes the stored procedure to insert a Purchase item   
    ''' </summary>
    ''' <returns>true or false</returns>
    Public Function Return_Data(ByVal strbItem As StringBuilder, ByVal strbRate As StringBuilder, _
                                ByVal strbQuantity As StringBuilder, ByVal strbAmount As StringBuilder, _
                                ByVal strbVat As StringBuilder, ByVal expAccount As StringBuilder, _
                                ByVal strbExpAmt As StringBuilder, ByVal TotalExp As Double, _
                                ByVal strbExpVat As StringBuilder) As Integer
        Try
            ' Validation runs against the posted form before anything is written, so a failed
            ' check never reaches the database.
            If (Input_Validation()) Then
                ' The net amount is the sum of the two properties, so a total of 1000 and VAT of
                ' 50 give 1050; an unset property adds 0.
                Dim Net_Amount As Double = Me.i_Total + Me.i_TotalVat
                ' Line values arrive as whole strings from the page's StringBuilders and are
                ' passed beside the "!!!" delimiter value. Header values come from the private
                ' fields, so the page must set the properties first. The Doubles are converted
                ' with ToString in the current culture.
                Dim iret As Integer = RunSPReturnInteger("PurchaseItemInsert", New SqlParameter("@_TrDate", _str_InvoiceDate), _
                                                         New SqlParameter("@_ClientId", _str_Account), _
                                                         New SqlParameter("@_Item_Code", strbItem.ToString), _
                                                         New SqlParameter("@_Quantity", strbQuantity.ToString), _
                                                         New SqlParameter("@_Rate", strbRate.ToString), _
                                                         New SqlParameter("@_Amount", strbAmount.ToString), _
                                                         New SqlParameter("@_VatAmt", strbVat.ToString), _
                                                         New SqlParameter("@_DiffVat", Me.i_TotalVat.ToString), _
                                                         New SqlParameter("@_TotalAnt", Me.i_Total.ToString), _
                                                         New SqlParameter("@_NetAmt", Net_Amount.ToString), _
                                                         New SqlParameter("@_Delimiter", "!!!"), _
                                                         New SqlParameter("@ReferenceNo", _str_InvRefNo), _
                                                         New SqlParameter("@_finYearId", _i_finYearId), _
                                                         New SqlParameter("@exp_Acc", expAccount.ToString), _
                                                         New SqlParameter("@exp_Total_StrbAmnt", strbExpAmt.ToString), _
                                                         New SqlParameter("@exp_Total", TotalExp), _
                                                         New SqlParameter("@arr_ExpVatAmt", strbExpVat.ToString), _
                                                         New SqlParameter("@Asa_nTransferId", _i_finYearId))
                ' Both branches return iret, so a nonzero result is the procedure's own value,
                ' while 0 means either a zero from it or a failure here.
                If iret <> 0 Then
                    Return iret
                Else
                    Return 0
                End If
            Else
                ' lblwarn keeps the detailed message written by Input_Validation.
                Return 0
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            lblwarn.Text = "Server busy, please try after some time"
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' We are going to write all the data validation rules in this method
    ''' On entering incorrect input this method throws back the error message.
    ''' In case all inputs are correct it returns a value true
    ''' </summary>
    ''' <returns>bool</returns>
    Public Function Input_Validation() As Boolean
        ' bOK starts as True and flips only when some check left text in strErr.
        Dim bOK As Boolean = True
        Try
            ' strErr is threaded through every frmCheck call: each call receives the messages so
            ' far and its return replaces them, so messages build up in the order of the checks
            ' below.
            Dim strErr As String = ""
            'Account Name
            strErr = frmCheck("number", Request.Form("drpAccount"), strErr, "Account Name", "no")

            'Invoice date
            strErr = frmCheck("date", Request.Form("txtInvoiceDate"), strErr, "Invoice Date", "no")
            'Item Name
            strErr = frmCheck("number", Request.Form("drpItem_1"), strErr, "Item", "no")
            ' The form field names used throughout must match the page exactly; a renamed field
            ' reaches frmCheck as Nothing.
            strErr = frmCheck("number", Request.Form("drpItem_2"), strErr, "Item", "no")
            strErr = frmCheck("number", Request.Form("drpItem_3"), strErr, "Item", "no")
            strErr = frmCheck("number", Request.Form("drpItem_4"), strErr, "Item", "no")
            strErr = frmCheck("number", Request.Form("drpItem_5"), strErr, "Item", "no")

            'Quantity
            strErr = frmCheck("number", Request.Form("txtQuantity_1"), strErr, "Quantity", "no")
            strErr = frmCheck("number", Request.Form("txtQuantity_2"), strErr, "Quantity", "no")
            strErr = frmCheck("number", Request.Form("txtQuantity_3"), strErr, "Quantity", "no")
            strErr = frmCheck("number", Request.Form("txtQuantity_4"), strErr, "Quantity", "no")
            strErr = frmCheck("number", Request.Form("txtQuantity_5"), strErr, "Quantity", "no")

            'Units
            strErr = frmCheck("text_area", Request.Form("txtUnit_1"), strErr, "Unit", "no")
            ' Units go through the text_area check rather than number, because they hold unit
            ' text.
            strErr = frmCheck("text_area", Request.Form("txtUnit_2"), strErr, "Unit", "no")
            strErr = frmCheck("text_area", Request.Form("txtUnit_3"), strErr, "Unit", "no")
            strErr = frmCheck("text_area", Request.Form("txtUnit_4"), strErr, "Unit", "no")
            strErr = frmCheck("text_area", Request.Form("txtUnit_5"), strErr, "Unit", "no")

            'Rate
            strErr = frmCheck("number", Request.Form("txtRate_1"), strErr, "Rate", "no")
            strErr = frmCheck("number", Request.Form("txtRate_2"), strErr, "Rate", "no")
            strErr = frmCheck("number", Request.Form("txtRate_3"), strErr, "Rate", "no")
            strErr = frmCheck("number", Request.Form("txtRate_4"), strErr, "Rate", "no")
            strErr = frmCheck("number", Request.Form("txtRate_5"), strErr, "Rate", "no")

            'Amount
            strErr = frmCheck("number", Request.Form("txtAmount_1"), strErr, "Amount", "no")
            strErr = frmCheck("number", Request.Form("txtAmount_2"), strErr, "Amount", "no")
            strErr = frmCheck("number", Request.Form("txtAmount_3"), strErr, "Amount", "no")
            strErr = frmCheck("number", Request.Form("txtAmount_4"), strErr, "Amount", "no")
            strErr = frmCheck("number", Request.Form("txtAmount_5"), strErr, "Amount", "no")

            'Vat Amount
            strErr = frmCheck("number", Request.Form("txtVatAmt_1"), strErr, "VAT Amount", "no")
            strErr = frmCheck("number", Request.Form("txtVatAmt_2"), strErr, "VAT Amount", "no")
            strErr = frmCheck("number", Request.Form("txtVatAmt_3"), strErr, "VAT Amount", "no")
            strErr = frmCheck("number", Request.Form("txtVatAmt_4"), strErr, "VAT Amount", "no")
            strErr = frmCheck("number", Request.Form("txtVatAmt_5"), strErr, "VAT Amount", "no")

            'Total Amount
            strErr = frmCheck("number", Request.Form("lblTotal"), strErr, "Total Amount", "no")

            'Total Vat Amount
            strErr = frmCheck("number", Request.Form("lblTotalVat"), strErr, "Toatl Vat Amount", "no")

            ' A non-empty strErr means at least one check added a message.
            If (strErr <> "") Then
                ' The text is wrapped with a heading and HTML line breaks, because the label
                ' renders its text as markup.
                strErr = "Following error occured..." & "<br>" & strErr & "<br>" & "<br>"
                lblwarn.Text = strErr
                bOK = False
            End If
            ' True here means every check left strErr empty.
            Return bOK
        Catch ex As Exception
            lblwarn.Text = "Server busy, please try after some time"
            ' An exception counts as failed validation, so Return_Data stops and returns 0.
            Return False
        End Try
    End Function
End Class
