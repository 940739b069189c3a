Option Explicit On 

Imports System.Text
Imports CommonFiles
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Handles item setup: it saves, edits, loads and deletes inventory items, and builds item search
''' results, closing-stock grids and detail reports. Callers first fill the properties, or call
''' Fetch_Data to load them from the NARMST and ITMMST tables. SaveData and SaveDataEdit then run
''' Input_Validation on the posted form fields before passing the stored values to a stored
''' procedure. ReturnDataInvoice and BuildGrid_ClosingStock both use the same stock-level bands,
''' driven by inventoryStatus. BuildGrid and BuildGrid_ClosingStock bind their results to the grid
''' set through GenericGrid, and every failure message goes to the label set through lblWarn, so
''' both must be assigned before those methods run.
''' </summary>
Public Class clsItemSetup_Add
    Inherits MasterPopulate

#Region "   Properties "

    ''' <summary>
    ''' Warning label shared by every method that reports an error. It must be assigned before any
    ''' of them runs, because they write to it without checking for Nothing.
    ''' </summary>
    Private _lblWarn As Label
    Public Property lblWarn() As Label
        Get
            Return _lblWarn
        End Get
        Set(ByVal Value As Label)
            _lblWarn = Value
        End Set
    End Property

    Private _productName1 As String
    Public Property productName1() As String
        Get
            ' An empty name makes the getter fall through without a Return, so callers get Nothing
            ' instead of the empty string.
            If _productName1 = "" Then
            Else
                Return _productName1
            End If
        End Get
        Set(ByVal Value As String)
            _productName1 = Value
        End Set
    End Property

    Private _productDesc As String
    Public Property productDesc() As String
        Get
            If _productDesc = "" Then
            Else
                Return _productDesc
            End If
        End Get
        Set(ByVal Value As String)
            _productDesc = Value
        End Set
    End Property

    ''' <summary>
    ''' -1000 marks "not set" for this and every other numeric field below. While the field holds
    ''' it, the getter falls through and returns the type's default, 0. For example, an unset
    ''' purchaseUnit reads as 0 through the property, but the backing field still holds -1000.
    ''' </summary>
    Private _openingQty As Integer = -1000
    Public Property openingQty() As Integer
        Get
            If _openingQty <> -1000 Then
                Return _openingQty
            End If
        End Get
        Set(ByVal Value As Integer)
            _openingQty = Value
        End Set
    End Property

    Private _openingValue As Double = -1000
    Public Property openingValue() As Double
        Get
            If _openingValue <> -1000 Then
                Return _openingValue
            End If
        End Get
        Set(ByVal Value As Double)
            _openingValue = Value
        End Set
    End Property
    Private _minQuty As Integer = -1000
    Public Property minQuty() As Integer
        Get
            If _minQuty <> -1000 Then
                Return _minQuty
            End If
        End Get
        Set(ByVal Value As Integer)
            _minQuty = Value
        End Set
    End Property

    Private _purchaseRate As Double = -1000
    Public Property purchaseRate() As Double
        Get
            If _purchaseRate <> -1000 Then
                Return _purchaseRate
            End If
        End Get
        Set(ByVal Value As Double)
            _purchaseRate = Value
        End Set
    End Property

    Private _purchaseUnit As Integer = -1000
    Public Property purchaseUnit() As Integer
        Get
            If _purchaseUnit <> -1000 Then
                Return _purchaseUnit
            End If
        End Get
        Set(ByVal Value As Integer)
            _purchaseUnit = Value
        End Set
    End Property

    Private _purchaseAccount As Integer = -1000
    Public Property purchaseAccount() As Integer
        Get
            If _purchaseAccount <> -1000 Then
                Return _purchaseAccount
            End If
        End Get
        Set(ByVal Value As Integer)
            _purchaseAccount = Value
        End Set
    End Property

    Private _SaleRate As Double = -1000
    Public Property SaleRate() As Double
        Get
            If _SaleRate <> -1000 Then
                Return _SaleRate
            End If
        End Get
        Set(ByVal Value As Double)
            _SaleRate = Value
        End Set
    End Property

    Private _SaleUnit As Integer = -1000
    Public Property SaleUnit() As Integer
        Get
            If _SaleUnit <> -1000 Then
                Return _SaleUnit
            End If
        End Get
        Set(ByVal Value As Integer)
            _SaleUnit = Value
        End Set
    End Property

    Private _SaleAccount As Integer = -1000
    Public Property SaleAccount() As Integer
        Get
            If _SaleAccount <> -1000 Then
                Return _SaleAccount
            End If
        End Get
        Set(ByVal Value As Integer)
            _SaleAccount = Value
        End Set
    End Property

    Private _str_searchQuery As String = ""
    Public Property str_searchQuery() As String
        Get
            ' An empty query text makes the getter return Nothing. ReturnDataInvoice reads the
            ' backing field directly, so this getter does not affect query building.
            If _str_searchQuery <> "" Or _str_searchQuery.Length <> 0 Then
                Return _str_searchQuery
            End If
        End Get
        Set(ByVal Value As String)
            _str_searchQuery = Value
        End Set
    End Property

    Private _str_Where As String = ""
    Public Property str_Where() As String
        Get
            If _str_Where <> "" Or _str_Where.Length <> 0 Then
                Return _str_Where
            End If
        End Get
        Set(ByVal Value As String)
            _str_Where = Value
        End Set
    End Property

    Private _str_GroupBy As String = ""
    Public Property str_GroupBy() As String
        Get
            If _str_GroupBy <> "" Or _str_GroupBy.Length <> 0 Then
                Return _str_GroupBy
            End If
        End Get
        Set(ByVal Value As String)
            _str_GroupBy = Value
        End Set
    End Property

    Private _str_OrderBy As String = ""
    Public Property str_OrderBy() As String
        Get
            If _str_OrderBy <> "" Or _str_OrderBy.Length <> 0 Then
                Return _str_OrderBy
            End If
        End Get
        Set(ByVal Value As String)
            _str_OrderBy = Value
        End Set
    End Property
    Private _FromDate1 As String
    Public Property FromDate1() As String
        Get
            If _FromDate1 <> "" OrElse _FromDate1.Length <> 0 Then
                Return _FromDate1
            End If
        End Get
        Set(ByVal Value As String)
            _FromDate1 = Value
        End Set
    End Property
    Private _ToDate1 As String
    Public Property ToDate1() As String
        Get
            If _ToDate1 <> "" OrElse _ToDate1.Length <> 0 Then
                Return _ToDate1
            End If
        End Get
        Set(ByVal Value As String)
            _ToDate1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Sort direction text appended after the ORDER BY columns in ReturnDataInvoice. It is only
    ''' used when str_OrderBy is non-empty.
    ''' </summary>
    Private _str_OrderType As String = ""
    Public Property str_OrderType() As String
        Get
            If _str_OrderType <> "" Or _str_OrderType.Length <> 0 Then
                Return _str_OrderType
            End If
        End Get
        Set(ByVal Value As String)
            _str_OrderType = Value
        End Set
    End Property

    ''' <summary>
    ''' Target grid for BuildGrid and BuildGrid_ClosingStock. The setter casts to DataGrid, so
    ''' assigning any other control type fails at assignment time.
    ''' </summary>
    Private _GenericGrid As DataGrid
    Public WriteOnly Property GenericGrid() As Object
        Set(ByVal Value As Object)
            _GenericGrid = CType(Value, DataGrid)
        End Set
    End Property

    ''' <summary>
    ''' Selects a stock-level band. 1 means current stock of at least 10, 2 means 5 up to 9, and 3
    ''' means below 5. Any other value, including the -1000 default, adds no stock filter.
    ''' </summary>
    Private _inventoryStatus As Integer = -1000
    Public Property inventoryStatus() As Integer
        Get
            If _inventoryStatus <> -1000 Then
                Return _inventoryStatus
            End If
        End Get
        Set(ByVal Value As Integer)
            _inventoryStatus = Value
        End Set
    End Property


#End Region


    ''' <summary>
    ''' Puts every item name into the hidden field for client-side use.
    ''' </summary>
    Public Sub Avaliable_Items(ByVal hdnItem As System.Web.UI.HtmlControls.HtmlInputHidden)
        Dim sdr As SqlDataReader
        Try
            Dim str As String = "Select narmst_sItemName FROM NARMST"
            sdr = RunSQLReturnDR(str)
            While sdr.Read
                ' Names are appended to whatever the field already holds, each followed by "!!!".
                ' For example, items A and B on an empty field give "A!!!B!!!", and calling the
                ' method twice repeats the list.
                hdnItem.Value = hdnItem.Value & sdr(0) & "!!!"
            End While
        Catch ex As Exception
            lblWarn.Text = "Server busy, please try after some time"
            lblWarn.Visible = True
        Finally
            ' The reader stays Nothing if the query itself throws, hence the check before closing.
            If Not sdr Is Nothing Then sdr.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new item through ProductInsert. The parameters come from the backing fields, not
    ''' from the form; Input_Validation checks only the posted form values, so the caller must copy
    ''' those values into the properties first.
    ''' </summary>
    Public Function SaveData(ByVal ToDate As String, ByVal finStartDate As String, ByVal finEndDate As String, ByVal finYrId As Integer) As Integer
        Try
            ' When validation fails there is no explicit Return, so the function yields the
            ' Integer default 0 and lblWarn already shows the errors.
            If Input_Validation() Then
                Dim result As Integer = RunSPReturnInteger("ProductInsert", _
                                             New SqlParameter() {New SqlParameter("@_Item_Name", SQLEscape(Me._productName1)), _
                                                                 New SqlParameter("@_Description", SQLEscape(Me._productDesc)), _
                                                                 New SqlParameter("@_OpenQty", SQLEscape(Me._openingQty.ToString)), _
                                                                 New SqlParameter("@_OpenVal", SQLEscape(Me._openingValue.ToString)), _
                                                                 New SqlParameter("@_MinQty", SQLEscape(Me._minQuty.ToString)), _
                                                                 New SqlParameter("@_PurRate", SQLEscape(Me._purchaseRate.ToString)), _
                                                                 New SqlParameter("@_PurUnit", SQLEscape(Me.purchaseUnit.ToString)), _
                                                                 New SqlParameter("@_PurAcc", SQLEscape(Me.purchaseAccount.ToString)), _
                                                                 New SqlParameter("@_SalesRate", SQLEscape(Me._SaleRate.ToString)), _
                                                                 New SqlParameter("@_SalesUnit", SQLEscape(Me._SaleUnit.ToString)), _
                                                                 New SqlParameter("@_SalesAcc", SQLEscape(Me._SaleAccount.ToString)), _
                                                                 New SqlParameter("@_CurrDate", SQLEscape(ToDate)), _
                                                                 New SqlParameter("@passFinYear", SQLEscape(finStartDate)), _
                                                                 New SqlParameter("@passEndDate", SQLEscape(finEndDate)), _
                                                                 New SqlParameter("@_FinYearId", SQLEscape(CStr(finYrId))) _
                                                                })
                ' A nonzero stored-procedure result is passed back unchanged. A zero result, a
                ' failed validation and an exception all return 0; only the lblWarn text tells
                ' them apart.
                If result <> 0 Then
                    Return result
                Else
                    '1 is success
                    Return 0
                End If
            End If
        Catch ex As Exception
            ' Visible is not set here, unlike in the other handlers, so the label shows only if it
            ' was already visible.
            lblWarn.Text = "Server is busy please try later."
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing item and its financial-year record through ModifyProductInsert. The
    ''' return values follow the same pattern as SaveData.
    ''' </summary>
    Public Function SaveDataEdit(ByVal itemid As Integer, ByVal finYrId As Integer) As Integer
        Try

            If Input_Validation() Then
                ' Item id and financial year go in as integers. The name and the unit, account and
                ' sales fields go in without SQLEscape, while the other fields are escaped as in
                ' SaveData.
                Dim result As Integer = RunSPReturnInteger("ModifyProductInsert", _
                                           New SqlParameter() {New SqlParameter("@_ItemId", itemid), _
                  New SqlParameter("@_Item_Name", Me._productName1), _
                                                               New SqlParameter("@_Description", SQLEscape(Me._productDesc)), _
                                                               New SqlParameter("@_OpenQty", SQLEscape(Me._openingQty.ToString)), _
                                                               New SqlParameter("@_OpenVal", SQLEscape(Me._openingValue.ToString)), _
                                                               New SqlParameter("@_MinQty", SQLEscape(Me._minQuty.ToString)), _
                                                               New SqlParameter("@_PurRate", SQLEscape(Me._purchaseRate.ToString)), _
                                                               New SqlParameter("@_PurUnit", Me._purchaseUnit.ToString), _
                                                               New SqlParameter("@_PurAcc", Me._purchaseAccount.ToString), _
                                                               New SqlParameter("@_SalesRate", Me._SaleRate.ToString), _
                                                               New SqlParameter("@_SalesUnit", Me._SaleUnit.ToString), _
                                                               New SqlParameter("@_SalesAcc", Me.SaleAccount.ToString), _
                                                               New SqlParameter("@_FinYearId", finYrId) _
                                                              })
                If result <> 0 Then
                    Return result
                Else
                    '1 is success
                    Return 0
                End If
            End If
        Catch ex As Exception
            lblWarn.Text = "Server is busy please try later."
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Checks the posted form fields by name and returns True when all of them pass.
    ''' </summary>
    Public Function Input_Validation() As Boolean
        Dim blnValiditaion As Boolean = True
        Try
            Dim strError As String = ""
            ' The running error text is passed into each frmCheck call and replaced by its result,
            ' so messages from all fields build up in one string.
            strError = frmCheck("text_area", Request.Form("ProductName"), strError, "Product Name", "no")
            strError = frmCheck("text_area", Request.Form("Desc"), strError, "Description", "no")
            strError = frmCheck("number", Request.Form("OpenQty"), strError, "Opening Quantity", "no")
            strError = frmCheck("number", Request.Form("OpenVal"), strError, "Opening Value", "no")
            strError = frmCheck("number", Request.Form("MinQty"), strError, "Minimum Quantity", "no")
            strError = frmCheck("number", Request.Form("PurRate"), strError, "Purchase Rate", "no")
            strError = frmCheck("number", Request.Form("PurUnit"), strError, "Purchase Unit", "no")
            strError = frmCheck("number", Request.Form("PurAcc"), strError, "Purchase Account", "no")
            strError = frmCheck("number", Request.Form("SalesRate"), strError, "Sales Rate", "no")
            strError = frmCheck("number", Request.Form("SalesUnit"), strError, "Sales Unit", "no")
            strError = frmCheck("number", Request.Form("SalesAcc"), strError, "Sales Account", "no")
            ' Any collected message fails validation, and the whole list is shown at once, wrapped
            ' in a heading and line breaks.
            If strError <> "" Then
                strError = "Following error occured...<br>" & strError & "<br><br>"
                lblWarn.Text = strError
                lblWarn.Visible = True
                blnValiditaion = False
            End If
            Return blnValiditaion
        Catch Ex As Exception
            lblWarn.Text = "Server busy, please try after some time"
            lblWarn.Visible = True
        End Try
    End Function
    ''' <summary>
    ''' Loads one item for a given financial year into the backing fields so the edit form can read
    ''' them back through the properties.
    ''' </summary>
    Public Function Fetch_Data(ByVal itemid As Integer, ByVal finYrId As Integer) As Integer
        Dim sdr As SqlDataReader
        Try
            ' The item id and year are concatenated into the SQL text as integers. The WHERE
            ' clause on ITMMST columns keeps only items that have a row in ITMMST for that year,
            ' despite the LEFT JOIN.
            Dim str As String = "SELECT NARMST.narmst_sItemName, NARMST.narmst_sItemNarrDesc,itmmst_dOpnBalQty, itmmst_dOpnBalVal,itmmst_dMinQty,itmmst_dPurRate,itmmst_sPurUnit,itmmst_nPurAccNo, itmmst_dSaleRate,itmmst_sSaleUnit,itmmst_nSaleAccNo FROM NARMST LEFT JOIN ITMMST  ON (NARMST.narmst_sItemCode = ITMMST.itmmst_nItemCode and narmst_nFinYearNoFk = " & finYrId & ") LEFT JOIN UnitMaster U1 on (U1.UnitId = ITMMST.itmmst_sPurUnit) LEFT JOIN UnitMaster U2 on (U2.UnitId = ITMMST.itmmst_sSaleUnit) WHERE itmmst_nitemcode = " & itemid & " And itmmst_nFinYearNoFk = " & finYrId & ""
            sdr = RunSQLReturnDR(str)
            ' With no matching row, the fields keep their earlier values, and the function still
            ' returns 1.
            If sdr.Read Then
                _productName1 = myDBNull(sdr("narmst_sItemName"))
                _productDesc = myDBNull(sdr("narmst_sItemNarrDesc"))
                _openingQty = CInt(myDBNull(sdr("itmmst_dOpnBalQty")))
                _openingValue = CDbl(myDBNull(sdr("itmmst_dOpnBalVal")))
                _minQuty = CInt(myDBNull(sdr("itmmst_dMinQty")))
                _purchaseRate = CDbl(myDBNull(sdr("itmmst_dPurRate")))
                ' Purchase unit and account are converted directly, without the myDBNull wrapper
                ' used for the other columns.
                _purchaseUnit = CInt(sdr("itmmst_sPurUnit"))
                _purchaseAccount = CInt(sdr("itmmst_nPurAccNo"))
                _SaleRate = CDbl(myDBNull(sdr("itmmst_dSaleRate")))
                _SaleUnit = CInt(myDBNull(sdr("itmmst_sSaleUnit")))
                _SaleAccount = CInt(myDBNull(sdr("itmmst_nSaleAccNo")))
            End If
            ' Closing here and again in Finally is harmless, because closing an already closed
            ' reader does nothing.
            sdr.Close()
            Return 1
        Catch ex As Exception
            ' 0 signals a failed query or conversion. The fields may then be partly filled.
            Return 0
        Finally
            If Not sdr Is Nothing Then sdr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes an item for one year only when nothing has been bought or sold. It has no declared
    ''' return type, so callers receive an Object.
    ''' </summary>
    Public Function Delete(ByVal itemid As Integer, ByVal finYrid As Integer)
        Dim sdr As SqlDataReader
        Try
            Dim TotPurQty, TotSalesQty As Integer
            Dim strQStr As String = " SELECT itmmst_dTotPurQty,itmmst_dTotSalesQty FROM ITMMST WHERE itmmst_nItemCode=" & itemid & " AND itmmst_nFinYearNoFk=" & finYrid & ""
            sdr = RunSQLReturnDR(strQStr)
            If sdr.Read Then
                TotSalesQty = CInt(myDBNull(sdr("itmmst_dTotSalesQty")))
                TotPurQty = CInt(myDBNull(sdr("itmmst_dTotPurQty")))
                ' Both totals must be zero. For example, 3 purchased and 0 sold returns -2 and
                ' leaves the item in place.
                If TotSalesQty = 0 And TotPurQty = 0 Then
                    Dim responseCode As Integer = RunSPReturnInteger("DelteProductInsert", _
                             New SqlParameter() {New SqlParameter("@_ItemId", itemid), _
                             New SqlParameter("@_FinYearId", finYrid) _
                                               })
                    ' The stored-procedure result is passed through as the delete outcome.
                    Return responseCode
                Else
                    Return -2
                End If
            Else
                ' 0 means no ITMMST row exists for that item and year.
                Return 0
            End If
        Catch ex As Exception

        Finally
            If Not sdr Is Nothing Then sdr.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the item search SQL from str_searchQuery plus optional WHERE, GROUP BY and ORDER BY
    ''' parts. It returns an empty builder when no base query is set, and Nothing if an exception
    ''' occurs.
    ''' </summary>
    Public Function ReturnDataInvoice() As StringBuilder
        Dim tmpStringBuilder As New StringBuilder("")
        Dim strWhereBuilder As New StringBuilder("")
        Dim strerrmsg As String = ""
        Try
            If _str_searchQuery <> "" Or _str_searchQuery.Length <> 0 Then
                ' The name and stock filters are added only when str_Where is non-empty; without a
                ' base condition, no WHERE clause is written at all.
                If _str_Where <> "" Or _str_Where.Length <> 0 Then
                    strWhereBuilder.Append(" " & _str_Where & " AND")
                    If Me._productName1 <> "" Then
                        ' Single quotes in the name are doubled before it is placed in a LIKE
                        ' pattern, so a name such as O'Neil matches as text.
                        strWhereBuilder.Append("  NARMST.narmst_sItemName like '%" & Replace(Trim(Me._productName1), "'", "''") & "%'  AND")
                    End If

                    ' Stock is opening quantity plus total purchases minus total sales. For
                    ' example, 4 + 6 - 3 = 7 falls in band 2.
                    If _inventoryStatus <> -1000 Then
                        If _inventoryStatus = 1 Then
                            strWhereBuilder.Append("  (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) >= 10 AND")
                        ElseIf _inventoryStatus = 2 Then
                            strWhereBuilder.Append("  (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) >= 5 AND (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) < 10 AND")
                        ElseIf _inventoryStatus = 3 Then
                            strWhereBuilder.Append("  (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) < 5 AND")
                        End If
                    End If
                    ' Every fragment ends in " AND". After " WHERE " is prefixed, removing the
                    ' last four characters strips the final " AND". For example, "a=1" becomes "
                    ' WHERE  a=1".
                    strWhereBuilder.Insert(0, " WHERE ")
                    strWhereBuilder.Remove(strWhereBuilder.ToString.Length - 4, 4)
                End If
                tmpStringBuilder.Append(_str_searchQuery & " " & strWhereBuilder.ToString)

                If _str_GroupBy <> "" Then
                    tmpStringBuilder.Append(" " & _str_GroupBy)
                End If

                If _str_OrderBy <> "" Then
                    ' The text "ORDER BY" is added here, while str_GroupBy must already contain
                    ' its own GROUP BY keyword.
                    tmpStringBuilder.Append(" ORDER BY  " & _str_OrderBy & " " & _str_OrderType)
                End If

            End If
            Return (tmpStringBuilder)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Runs the query from ReturnDataInvoice and binds it, sorted, to the grid. It returns the row
    ''' count, 0 for no rows, or -1 on any error.
    ''' </summary>
    Public Function BuildGrid(ByVal SortExp As String) As Integer
        'This functiion will return total number of records reterive from database. If there is no record it will return zero

        Try
            Dim QStr As StringBuilder = ReturnDataInvoice()
            Dim ds As DataSet
            ' An empty builder from ReturnDataInvoice produces empty SQL. It fails here and
            ' returns -1, as does an unassigned grid.
            ds = RunSQLReturnDS(QStr.ToString)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dv As DataView
                dv = ds.Tables(0).DefaultView
                ' SortExp uses DataView sort syntax, for example "narmst_sItemName DESC". An empty
                ' string leaves the rows in query order.
                dv.Sort = SortExp

                _GenericGrid.DataSource = dv
                _GenericGrid.DataBind()
                'GC the disposable object as we are not going to use it
                dv.Dispose()
                dv = Nothing
                Return ds.Tables(0).Rows.Count
            Else
                'GC the disposable object as we are not going to use it
                ds.Dispose()
                ds = Nothing
                Return 0
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns the inventoryDetailReport dataset for one item over a date range, starting from the
    ''' given opening stock. If the call throws, the function returns Nothing.
    ''' </summary>
    Public Function generateDetailedReport(ByVal fromDate As String, ByVal todate As String, ByVal itemId As Integer, ByVal openingStock As Integer, ByVal finYrId As Integer) As DataSet
        Try
            generateDetailedReport = RunSPReturnDataSet("inventoryDetailReport", New SqlParameter() _
                                                        {New SqlParameter("@_FromDate", fromDate), New SqlParameter("@_ToDate", todate), _
                                                        New SqlParameter("@_ItemId", itemId), New SqlParameter("@_OPSTOCK", openingStock), _
                                                        New SqlParameter("@_FinyearId", finYrId)})
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Fills the three labels with the item's name, sales unit name and opening quantity from the
    ''' first matching row. If no row matches, the labels keep their current text.
    ''' </summary>
    Public Sub Initial_info(ByVal itemId As Integer, ByVal finYrId As Integer, ByVal ItemName As Label, ByVal Unit As Label, ByVal Op_Stock As Label)
        Dim ds As DataSet
        Try
            ' The query mixes a LEFT JOIN with a comma join, so its WHERE clause decides which
            ' NARMST and ITMMST rows pair up. The unit name stays null when the sales unit has no
            ' UnitMaster row.
            Dim strQstr As String = "select N.narmst_sItemName,U.unitname,I.itmmst_dOpnBalQty  from ITMMST I left join unitMaster U on (itmmst_sSaleUnit = UnitId ), NARMST N WHERE N.narmst_sItemCode=" & itemId & " AND N.narmst_sItemCode=I.itmmst_nItemCode AND N.narmst_nFinYearNoFk =" & finYrId & ""
            ds = RunSQLReturnDS(strQstr)
            If ds.Tables(0).Rows.Count > 0 Then
                ItemName.Text = CStr(ds.Tables(0).Rows(0).Item(0))
                Unit.Text = CStr(ds.Tables(0).Rows(0).Item(1))
                Op_Stock.Text = CStr(ds.Tables(0).Rows(0).Item(2))

            End If

        Catch ex As Exception
            lblWarn.Text = "Server busy, please try after some time"
            lblWarn.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Closing-stock version of BuildGrid. It uses the Stock_Available_Report stored procedure with
    ''' the date range, year, name filter and stock band, and returns the same values: the row
    ''' count, 0 or -1.
    ''' </summary>
    Public Function BuildGrid_ClosingStock(ByVal SortExp As String, ByVal finYrId As Integer) As Integer
        'This functiion will return total number of records reterive from database. If there is no record it will return zero
        Try
            Dim ds As DataSet
            Dim strInventoryStatus As String = ""
            ' Uses the same stock bands as ReturnDataInvoice, but each clause starts with " AND"
            ' so the procedure can append it to its own conditions. An unset or unknown status
            ' passes an empty string.
            If _inventoryStatus <> -1000 Then
                If _inventoryStatus = 1 Then
                    strInventoryStatus = " AND (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) >= 10  "
                ElseIf _inventoryStatus = 2 Then
                    strInventoryStatus = " AND (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) >= 5 AND (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) < 10 "
                ElseIf _inventoryStatus = 3 Then
                    strInventoryStatus = " AND (itmmst_dOpnBalQty + itmmst_dTotPurQty - itmmst_dTotSalesQty) < 5 "
                End If
            End If
            ' The dates are trimmed before being passed, and the year is sent as text rather than
            ' as an integer.
            ds = RunSPReturnDataSet("Stock_Available_Report", New SqlParameter() {New SqlParameter("@StartDate", Trim(_FromDate1)), New SqlParameter("@EndDate", Trim(_ToDate1)), New SqlParameter("@finYearId", Trim(CStr(finYrId))), New SqlParameter("@ProdName", _productName1), New SqlParameter("@strInventoryStatus", strInventoryStatus)})

            If ds.Tables(0).Rows.Count > 0 Then
                Dim dv As DataView
                dv = ds.Tables(0).DefaultView
                dv.Sort = SortExp

                _GenericGrid.DataSource = dv
                _GenericGrid.DataBind()
                'GC the disposable object as we are not going to use it
                dv.Dispose()
                dv = Nothing
                Return ds.Tables(0).Rows.Count
            Else
                'GC the disposable object as we are not going to use it
                ds.Dispose()
                ds = Nothing
                Return 0
            End If
        Catch ex As Exception
            ' Any failure, including an unassigned grid or a failed procedure call, returns -1
            ' without setting lblWarn.
            Return -1
        End Try
    End Function

End Class
