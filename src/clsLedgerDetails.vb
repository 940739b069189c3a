Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls

''' <summary>
''' Fills a Repeater with one account's ledger lines for a date range.
''' </summary>
Public Class clsLedgerDetails : Inherits CommonFiles.MasterPopulate
    Public Function i_generateReport(ByVal genericRepeater As Repeater, ByVal fromDate As String, ByVal ToDate1 As String, _
                                        ByVal accId As Integer, ByVal finyrId As Integer, ByVal finYrStartDate As Integer) As Integer
        Dim dt_FromDate, dt_ToDate As String
        Try

            ' Reorders a 10-character dd/mm/yyyy string to yyyymmdd. It takes the last 4
            ' characters, then characters 4-5, then the first 2. Any separator works, but the day
            ' and month must be two digits.
            dt_FromDate = Right(fromDate, 4) & Right(Left(fromDate, 5), 2) & Left(fromDate, 2)
            dt_ToDate = Right(ToDate1, 4) & Right(Left(ToDate1, 5), 2) & Left(ToDate1, 2)

            ' The financial year start goes in as the Integer it was given, unlike the reformatted
            ' from and to dates.
            Dim _dataset As DataSet = RunSPReturnDataSet("PeriodicAccountLedgerReport", _
                                                         New SqlParameter("@_FromDate", dt_FromDate), _
                                                         New SqlParameter("@_ToDate", dt_ToDate), _
                                                         New SqlParameter("@AccId", accId), _
                                                         New SqlParameter("@_FinStartDate", finYrStartDate), _
                                                         New SqlParameter("@_FinYearId", finyrId))
            ' Check that the dataset is not empty
            If (_dataset.Tables(0).Rows.Count > 0) Then
                ' Show the repeater and create the view for it
                Dim _dv As DataView = _dataset.Tables(0).DefaultView
                ' On the empty path Visible is not changed, so a repeater shown by an earlier call
                ' stays visible with its old data.
                genericRepeater.Visible = True

                ' Bind the dataset view with the repeater
                ' to build the ledger account display
                genericRepeater.DataSource = _dv
                genericRepeater.DataBind()

                ' Disposing after DataBind is fine because binding has already copied the rows
                ' into the repeater's items.
                _dataset.Dispose()
                _dataset = Nothing
                _dv.Dispose()
                _dv = Nothing
                Return 1
            Else
                _dataset.Dispose()
                _dataset = Nothing
                Return 0
            End If
        Catch ex As Exception
            ' Returns -1 after writing a fixed message to the page and the exception to the trace.
            Current.Response.Write("Exception i_generateReport")
            System.Diagnostics.Trace.WriteLine("Exception i_generateReport - " & ex.ToString)
            Return -1
        End Try



    End Function


End Class
