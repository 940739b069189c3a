''' <summary>
''' Loads a periodic VAT report into a repeater. i_generateReport turns the from and to dates from
''' dd/mm/yyyy text into yyyymmdd strings. It then calls the PeriodicVatReport procedure with them,
''' the financial-year start date as given, the year id and a fixed account id. Finally it binds the
''' first result table sorted by its t_srno column.
''' </summary>
Public Class clsVatDetails : Inherits CommonFiles.MasterPopulate

    ''' <summary>
    ''' this function loads all the repeater
    ''' </summary>
    ''' <param name="genericRepeater">generic repeater</param>
    ''' <returns>na</returns>
    Function i_generateReport(ByVal genericRepeater As System.Web.UI.WebControls.Repeater, ByVal FinYrId As Integer, ByVal finyrStartDate As String, ByVal fromDate As String, ByVal toDate1 As String) As Integer
        Dim dsCum As DataSet
        Dim dvItms As DataView
        Dim trDateFrom, trDateTo As String
        Try
            ' Right(…, 4) takes the year, Right(Left(…, 5), 2) the month and Left(…, 2) the day,
            ' so "dd/mm/yyyy" becomes "yyyymmdd"; input in any other shape gives a wrong string.
            trDateFrom = (Right(fromDate, 4) & Right((Left(fromDate, 5)), 2) & Left(fromDate, 2))
            trDateTo = (Right(toDate1, 4) & Right((Left(toDate1, 5)), 2) & Left(toDate1, 2))

            dsCum = RunSPReturnDataSet("PeriodicVatReport", New SqlClient.SqlParameter("@_FromDate", trDateFrom), _
                                        New SqlClient.SqlParameter("@_ToDate", trDateTo), _
                                        New SqlClient.SqlParameter("@AccId", 82), _
                                        New SqlClient.SqlParameter("@_FinStDate", finyrStartDate), _
                                        New SqlClient.SqlParameter("@_FinYearId", FinYrId))
            ' Returns 1 when bound, or 0 when the table is empty, leaving the repeater's
            ' visibility as it was.
            If dsCum.Tables(0).Rows.Count > 0 Then
                genericRepeater.Visible = True
                dvItms = dsCum.Tables(0).DefaultView
                dvItms.Sort = "t_srno"
                genericRepeater.DataSource = dvItms
                genericRepeater.DataBind()
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            ' After writing the error the function returns -1.
            System.Web.HttpContext.Current.Response.Write("Exception i_generateReport")
            System.Diagnostics.Trace.WriteLine("Exception i_generateReport - " & ex.ToString)
            Return -1
        End Try
    End Function
End Class
