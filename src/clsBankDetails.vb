Imports System.Web
Imports System.Web.UI.WebControls

Public Class clsBankDetails : Inherits CommonFiles.MasterPopulate

    Dim FrmDate As String
    Dim Todate As String

    ''' <summary>
    ''' Returns 1 after binding rows, and 0 when the procedure returns no rows or when AccId is 0,
    ''' in which case the function falls through. Any exception returns -1. Only Fdate and Edate are
    ''' converted; finyrStDate goes to the procedure as passed.
    ''' </summary>
    Public Function i_generateReport(ByVal genericRepeater As Repeater, ByVal Fdate As String, ByVal Edate As String, ByVal AccId As Integer, ByVal finyrStDate As String, ByVal finYrId As Integer) As Integer
        Try
            ' dd/mm/yyyy becomes yyyymmdd, so "05/03/2024" gives "20240305". Both results stay in
            ' the fields after the call.
            FrmDate = Right(Fdate, 4) & Right(Left(Fdate, 5), 2) & Left(Fdate, 2)
            Todate = Right(Edate, 4) & Right(Left(Edate, 5), 2) & Left(Edate, 2)

            Dim ds As DataSet
            Dim dv As DataView

            If AccId <> 0 Then
                ds = RunSPReturnDataSet("PeriodicBankDetailReport", _
                                        New SqlClient.SqlParameter("@_FromDate", FrmDate), _
                                        New SqlClient.SqlParameter("@_ToDate", Todate), _
                                        New SqlClient.SqlParameter("@AccId", AccId), _
                                        New SqlClient.SqlParameter("@_FinStartDate", finyrStDate), _
                                        New SqlClient.SqlParameter("@_FinYearId", finYrId))

                ' When no rows come back, the repeater's visibility and data are left as they
                ' were.
                If (ds.Tables(0).Rows.Count) > 0 Then
                    genericRepeater.Visible = True

                    dv = ds.Tables(0).DefaultView
                    genericRepeater.DataSource = dv
                    genericRepeater.DataBind()
                    ' DataBind has already built the repeater items, so the view and the set are
                    ' disposed right after it.
                    dv.Dispose()
                    dv = Nothing
                    ds.Dispose()
                    ds = Nothing
                    Return (1)
                Else
                    ds.Dispose()
                    ds = Nothing
                    Return (0)
                End If
            End If
        Catch ex As Exception
            HttpContext.Current.Response.Write("Exception generateReport")
            System.Diagnostics.Trace.WriteLine("Exception generateReport - " & ex.ToString)
            Return -1
        End Try
    End Function

End Class
