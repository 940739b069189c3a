Imports Microsoft.VisualBasic                                     'Basic
Imports System.Data                                               'dataset
Imports System.Data.SqlClient                                     'SqlClient
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls                                 'WebControls
Imports CommonFiles
Public Class clsCashStatement : Inherits MasterPopulate

    ''' <summary>
    ''' Returns 1 when rows were bound, 0 when the report is empty or AccId is 0, and -1 on an
    ''' exception. When AccId is 0 the repeater is left untouched.
    ''' </summary>
    Public Function i_generateReport(ByVal genericRepeater As Repeater, ByVal FDate As String, ByVal EDate As String, ByVal AccId As Integer, ByVal finYrStDate As String, ByVal FinYrId As Integer) As Integer

        Try
            ' Reorders a DD/MM/YYYY string into YYYYMMDD purely by position: the last four
            ' characters, then characters 4 and 5, then the first two. Any other layout gives a
            ' wrong value, and finYrStDate is passed on unconverted.
            Dim FromDate As String = Microsoft.VisualBasic.Right(FDate, 4) & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(FDate, 5), 2) & Microsoft.VisualBasic.Left(FDate, 2)
            Dim endDate As String = Microsoft.VisualBasic.Right(EDate, 4) & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(EDate, 5), 2) & Microsoft.VisualBasic.Left(EDate, 2)
            If Not (AccId = 0) Then
                Dim dsReport As DataSet
                dsReport = RunSPReturnDataSet("PeriodicBankDetailReport", New SqlParameter("@_FromDate", FromDate), New SqlParameter("@_ToDate", endDate), New SqlParameter("@AccId", AccId), New SqlParameter("@_FinStartDate", finYrStDate), New SqlParameter("@_FinYearId", FinYrId))
                If dsReport.Tables(0).Rows.Count > 0 Then
                    genericRepeater.Visible = True
                    Dim dvReport As DataView = dsReport.Tables(0).DefaultView
                    genericRepeater.DataSource = dvReport     ''used data view as data source
                    genericRepeater.DataBind()
                    dvReport.Dispose()
                    dvReport = Nothing
                    dsReport.Dispose()
                    dsReport = Nothing
                    Return 1


                Else
                    ' The empty view is still bound so that the repeater drops any items left from
                    ' an earlier run.
                    genericRepeater.Visible = True
                    genericRepeater.DataSource = dsReport.Tables(0).DefaultView    ''used data view as data source
                    genericRepeater.DataBind()
                    dsReport.Dispose()
                    dsReport = Nothing
                    Return 0

                End If
            End If
        Catch ex As Exception
            Current.Response.Write("Exception generateReport")
            System.Diagnostics.Trace.WriteLine("Exception generateReport - " & ex.ToString)
            Return -1
        End Try

    End Function

End Class
