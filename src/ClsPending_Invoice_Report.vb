Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls

''' <summary>
''' Builds the pending-invoice report as rows of a web Table from the two result sets that one
''' stored procedure returns.
''' </summary>
Public Class ClsPending_Invoice_Report : Inherits CommonFiles.MasterPopulate
    ''' <summary>
    ''' Appends rows to tbl_PInv and returns 1 when the first result set has rows, 0 when it is
    ''' empty (nothing is added), and -1 on any exception.
    ''' </summary>
    Public Function i_generateReport(ByRef tbl_PInv As System.Web.UI.WebControls.Table, ByVal fromDate As String, ByVal toDate As String, ByVal iAcct_Type As String, ByVal finYrId As Integer, ByVal FinStartDate As String) As Integer

        Dim _dsData As New DataSet
        Dim _iRow As Integer
        Dim _iCol As Integer
        Try
            _dsData = RunSPReturnDataSet("ps_PENDING_INV_REP_PERIODIC", New SqlParameter("@FromDate", myTrim(fromDate)), New SqlParameter("@ToDate", myTrim(toDate)), _
                                New SqlParameter("@DocType", "S"), _
                                New SqlParameter("@_FinStDate", FinStartDate), _
                                New SqlParameter("@FinYearId", finYrId), _
                                New SqlParameter("@accmst_nAccNo", iAcct_Type))

            ' Only when there are rows is the grand total row built, and Tables(1) is read only on
            ' this path.
            If _dsData.Tables(0).Rows.Count > 0 Then
                For _iRow = 0 To _dsData.Tables(0).Rows.Count - 1
                    Dim row As New TableRow
                    _iCol = 0
                    ' The body runs for columns 0 to 4, or stops after column 0 for a heading row.
                    ' The loop checks its test at the bottom, so column 0 is always visited.
                    Do
                        ' Column 3 is checked on every pass, not the current column, so one test
                        ' decides the layout of the whole row. An empty column 3 makes a heading
                        ' row: one bold cell spanning 4 columns that holds column 0.
                        If myDBNull(_dsData.Tables(0).Rows(_iRow).Item(3)) <> "" Then
                            ' A row whose column 2 reads "Total Amount" is drawn as a subtotal.
                            ' Columns 2 to 4 are bold, and columns 3 and 4 are right-aligned like
                            ' the amounts in ordinary rows.
                            If myDBNull(_dsData.Tables(0).Rows(_iRow).Item(2)) = "Total Amount" Then
                                Dim cell As New TableCell
                                cell.Text = myDBNull(_dsData.Tables(0).Rows(_iRow).Item(_iCol))
                                ' Column 0 is never shown in data rows. Each cell goes to index
                                ' _iCol - 1, so columns 1..4 fill positions 0..3; for example,
                                ' column 3 lands at position 2. Each AddAt index equals the
                                ' current cell count, so the cells append in order.
                                If _iCol <> 0 Then
                                    Select Case _iCol
                                        Case 2, 3, 4
                                            cell.Font.Bold = True
                                    End Select
                                    Select Case _iCol
                                        Case 3, 4
                                            cell.HorizontalAlign = HorizontalAlign.Right
                                    End Select
                                    row.Cells.AddAt(_iCol - 1, cell)
                                End If
                            Else
                                Dim cell As New TableCell
                                Select Case _iCol
                                    Case 3, 4
                                        cell.HorizontalAlign = HorizontalAlign.Right
                                End Select
                                cell.Text = myDBNull(_dsData.Tables(0).Rows(_iRow).Item(_iCol))
                                If _iCol <> 0 Then
                                    row.Cells.AddAt(_iCol - 1, cell)
                                End If

                            End If
                        Else
                            Dim cell As New TableCell
                            cell.ColumnSpan = 4
                            cell.Font.Bold = True
                            cell.HorizontalAlign = HorizontalAlign.Left
                            cell.Text = myDBNull(_dsData.Tables(0).Rows(_iRow).Item(_iCol))
                            row.Cells.AddAt(_iCol, cell)
                            Exit Do
                        End If
                        _iCol = _iCol + 1
                    Loop Until _iCol > 4
                    tbl_PInv.Rows.Add(row)
                Next
                ' The grand total row has a label that spans 2 columns, so its two value cells
                ' (positions 1 and 2) sit under data columns 3 and 4.
                Dim row1 As New TableRow
                Dim cell1 As New TableCell
                cell1.ColumnSpan = 2
                cell1.Text = "Grand Total"
                cell1.Font.Bold = True
                cell1.HorizontalAlign = HorizontalAlign.Left
                row1.Cells.AddAt(0, cell1)

                cell1 = New TableCell
                ' If the second result set has no rows, this indexing throws, and the catch
                ' returns -1 after the data rows have already been added.
                cell1.Text = myDBNull(_dsData.Tables(1).Rows(0).Item(0))
                cell1.Font.Bold = True
                cell1.HorizontalAlign = HorizontalAlign.Right
                row1.Cells.AddAt(1, cell1)

                cell1 = New TableCell
                cell1.Text = myDBNull(_dsData.Tables(1).Rows(0).Item(1))
                cell1.Font.Bold = True
                cell1.HorizontalAlign = HorizontalAlign.Right
                row1.Cells.AddAt(2, cell1)

                tbl_PInv.Rows.Add(row1)

                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            ' Rows added before the failure stay in tbl_PInv. The page gets only a fixed message,
            ' and the full exception goes to the trace.
            Current.Response.Write("Exception generateReport")
            System.Diagnostics.Trace.WriteLine("Exception generateReport - " & ex.ToString)
            Return -1
        End Try
    End Function

End Class
