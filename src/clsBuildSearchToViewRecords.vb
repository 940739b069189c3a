Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports System.Text
Public Class clsBuildSearchToViewRecords : Inherits CommonFiles.CommonFunction
    'Financial year id
    Private _i_finYearId As Integer = -1000
    ''' <summary>
    ''' The getter returns the stored year only once a value has been set. Until then the -1000
    ''' sentinel makes it fall through, and it returns 0, the Integer default.
    ''' </summary>
    Public Property i_finYearId() As Integer
        Get
            If _i_finYearId <> -1000 Then
                Return _i_finYearId
            End If
        End Get
        Set(ByVal Value As Integer)
            _i_finYearId = Value
        End Set
    End Property
    Private _str_searchQuery As String = ""

    ''' <summary>
    ''' The getter returns Nothing instead of an empty string. Because Or evaluates both sides,
    ''' assigning Nothing would make Length throw on the next read. The string properties below
    ''' follow the same pattern.
    ''' </summary>
    Public Property str_searchQuery() As String
        Get
            If _str_searchQuery <> "" Or _str_searchQuery.Length <> 0 Then
                Return _str_searchQuery
            End If
        End Get
        Set(ByVal Value As String)
            _str_searchQuery = Value
        End Set
    End Property
    Private _str_Where As String = ""

    ''' <summary>
    ''' This text is placed first in the WHERE clause without any escaping, so callers must pass a
    ''' complete, valid SQL predicate.
    ''' </summary>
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
    Private _str_InvoiceNo As String = ""

    Public Property str_InvoiceNo() As String
        Get
            If _str_InvoiceNo <> "" Or _str_InvoiceNo.Length <> 0 Then
                Return _str_InvoiceNo
            End If
        End Get
        Set(ByVal Value As String)
            _str_InvoiceNo = Value
        End Set
    End Property

    Private _str_InvoiceDate As String = ""

    Public Property str_InvoiceDate() As String
        Get
            If _str_InvoiceDate <> "" Or _str_InvoiceDate.Length <> 0 Then
                Return _str_InvoiceDate
            End If
        End Get
        Set(ByVal Value As String)
            _str_InvoiceDate = Value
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



    'Datagrid 
    Private _GenericGrid As DataGrid

    ''' <summary>
    ''' The value is untyped but is stored as a DataGrid, so anything else fails on assignment.
    ''' BuildGrid needs this set before it runs.
    ''' </summary>
    Public WriteOnly Property GenericGrid() 'Datagrid
        Set(ByVal value)
            _GenericGrid = value

        End Set
    End Property
    ''' <summary>
    ''' Combines str_searchQuery with the optional filters and sort. It returns an empty builder
    ''' when no search query is set, and Nothing if building throws.
    ''' </summary>
    Public Function ReturnDataInvoice() As StringBuilder
        'Function is related to Invoice Tables (Types)
        Dim strSqlQry As StringBuilder = New StringBuilder("")        
        Dim strWhere As StringBuilder = New StringBuilder

        Try
            If _str_searchQuery <> "" Or _str_searchQuery.Length <> 0 Then
                If _str_Where <> "" Or _str_Where.Length <> 0 Then
                    ' Each filter ends with " AND" so any combination of them can chain; the final
                    ' one is trimmed below.
                    strWhere.Append(" " & _str_Where & " AND")
                End If
                If _str_InvoiceNo <> "" Or _str_InvoiceNo.Length <> 0 Then
                    ' The invoice number matches as a substring, with single quotes doubled so the
                    ' value stays a literal.
                    strWhere.Append(" Asa_sDocSeries like '%" & Replace(_str_InvoiceNo, "'", "''") & "%' AND")
                End If
                If _str_InvoiceDate <> "" Or _str_InvoiceDate.Length <> 0 Then
                    strWhere.Append("  Asa_iDocDt =  '" & Replace(_str_InvoiceDate, "'", "''") & "'  AND")
                End If
                ' Trace: Where "x=1" and invoice "A1" give " x=1 AND Asa_sDocSeries like '%A1%'
                ' AND". After prefixing " WHERE ", the last four characters, the trailing " AND",
                ' are removed.
                If strWhere.Length > 0 Then
                    strWhere.Insert(0, " WHERE ")
                    Dim indexOfAnd As Integer = strWhere.ToString.Length
                    strWhere.Remove((indexOfAnd - 4), 4)
                End If
                strSqlQry.Append(_str_searchQuery & " " & strWhere.ToString)

                ' The sort direction is appended only when there is a sort column, and both are
                ' inserted verbatim.
                If _str_OrderBy <> "" Then
                    strSqlQry.Append(" ORDER BY  " & _str_OrderBy & " " & _str_OrderType)
                End If
            End If

            Return strSqlQry
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Returns the row count when rows are bound, 0 when the query returns none, and -1 on any
    ''' exception. With no rows the grid is not rebound and keeps its previous contents.
    ''' </summary>
    Public Function BuildGrid() As Integer
        Try
            Dim dsData As DataSet
            Dim strSql As StringBuilder = ReturnDataInvoice()
            dsData = RunSQLReturnDS(strSql.ToString)
            If dsData.Tables(0).Rows.Count > 0 Then
                _GenericGrid.DataSource = dsData.Tables(0).DefaultView
                _GenericGrid.DataBind()
                Return dsData.Tables(0).Rows.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            Return -1
        End Try
    End Function
    Public Function DisplayInvoice(ByVal InvoiceNo As String, ByVal CompName As String, ByVal compid As Integer) As DataSet
        Try
            Dim dsInvoice As DataSet
            ' Passes the backing field rather than the property, so an unset year reaches the
            ' procedure as -1000 rather than 0. Choice and DocType are fixed at "2" and "0".
            dsInvoice = RunSPReturnDataSet("SALEREPORT", New SqlParameter("@choice", "2"), New SqlParameter("@_CompanyName", CompName), New SqlParameter("@PassInvoiceNo", InvoiceNo), New SqlParameter("@DocType", "0"), New SqlParameter("@_finYearId", _i_finYearId), New SqlParameter("@_Cmp_Id", compid))
            ' Returns the DataSet only when its first table has rows. Otherwise, and after an
            ' exception is written to the response, the result is Nothing.
            If dsInvoice.Tables(0).Rows.Count > 0 Then
                Return dsInvoice
            End If
        Catch ex As Exception
            Response.Write("At DisplayInvoice")
            System.Diagnostics.Trace.WriteLine("At DisplayInvoice " & ex.ToString)
        End Try
    End Function
End Class
