Imports System.Web.UI.WebControls

''' <summary>
''' Wraps the account dropdown fill, the voucher save and the voucher view around the query and
''' procedure helpers inherited from CommonFiles.CommonFunction.
''' </summary>
Public Class clsBankCashJournal

    Inherits CommonFiles.CommonFunction

    ''' <summary>
    ''' Each item's value packs the account number and its signed running balance as
    ''' "accNo#balance", so whoever reads the selection must split on '#'. strLedgerType is pasted
    ''' right after accmst_cLdgType, so it must carry its own operator, e.g. "in('B','M')". The
    ''' dates are pasted unquoted.
    ''' </summary>
    Public Sub FillAccounts(ByVal genericDropDown As DropDownList, ByVal strLedgerType As String, ByVal strStartDate As String, ByVal strCurrentDate As String, ByVal intFinId As Integer)

        Dim dreader As SqlClient.SqlDataReader
        Dim strSQLQuery As String
        ' The upper bound of the month range comes from returnEndDateString, not from
        ' strCurrentDate as passed.
        Dim strCurrentFinEndDate As String = returnEndDateString(strCurrentDate)

        ' Debit-sign accounts show opening + (debits - credits), and the others show the negated
        ' balance. Example: opening 1000, debits 300 and credits 100 give 1200 for 'D' and -(1000
        ' - 200) = -800 otherwise. Account 7 and rows whose group flag is not 'A' are left out.
        strSQLQuery = " select convert(varchar,accbal_nAccNo)+'#'+  case accmst_cCurrBalSign " & _
                                           " when 'D' then convert(varchar, (accmst_dCurrOpnBal + (sum(accbal_dTotMonthDr)-sum(accbal_dTotMonthCr)))) " & _
                                     " else convert(varchar, (-1 *(accmst_dCurrOpnBal- (sum(accbal_dTotMonthDr)-sum(accbal_dTotMonthCr))))) end " & _
                                     " as leadger_Value, accmst_sAccName " & _
                                    " from accbal inner join accmst on  (accbal.accbal_nAccNo=accmst.accmst_nAccNo " & _
                                    " and accmst_nFinYearNoFk=" & intFinId & ") " & _
        " where accmst.accmst_nAccNo <> '7' and accmst_cAccGrpFlg='A'and accmst_cLdgType " & strLedgerType & _
              " and accbal_lMonthEndDt >= " & strStartDate & " and accbal_lMonthEndDt <= " & strCurrentFinEndDate & " and accbal_nFinYearNoFk=" & intFinId & _
              " group by accmst_sAccName,accbal_nAccNo,accmst_cCurrBalSign,accmst_dCurrOpnBal" & _
              " order by  accmst_sAccName"


        dreader = RunSQLReturnDR(strSQLQuery)

        With genericDropDown
            .DataTextField = "accmst_sAccname"
            .DataValueField = "leadger_Value"
            .DataSource = dreader
            .DataBind()
        End With

        ' The reader is closed only after DataBind, which reads the forward-only reader to its
        ' end.
        dreader.Close()

    End Sub

    ''' <summary>
    ''' On any failure the error goes to the response and the trace, and the function falls through
    ''' and returns 0, the same value as a procedure that returns 0.
    ''' </summary>
    Public Function returnResultSaveTranscation(ByVal strPorcedure As String, ByVal strbTransString As System.Text.StringBuilder, ByVal strVoucherDate As String, ByVal dblNetAmount As Double, ByVal intFinId As Integer) As Integer

        Try

            Return RunSPReturnInteger(strPorcedure, New SqlClient.SqlParameter("@Sql_String", strbTransString.ToString), _
                                             New SqlClient.SqlParameter("@CurrDate", strVoucherDate), _
                                             New SqlClient.SqlParameter("@NetAmt", dblNetAmount), New SqlClient.SqlParameter("@_finYearId", intFinId))

        Catch ex As Exception
            Response.Write("Error in returnResultSaveTranscation")
            System.Diagnostics.Trace.WriteLine("Error in returnResultSaveTranscation " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing if the BankReport call throws.
    ''' </summary>
    Public Function returnDSViewVoucher(ByVal strDocSeries As String, ByVal intInvoiceId As Integer, ByVal strDocType As String, ByVal intFinId As Integer) As Data.DataSet
        Try
            Return RunSPReturnDataSet("BankReport", New SqlClient.SqlParameter("@_DocSeries", strDocSeries), _
                                                                 New SqlClient.SqlParameter("@PassInvoiceNo", intInvoiceId), _
                                                                 New SqlClient.SqlParameter("@DocType", strDocType), New SqlClient.SqlParameter("@_finYearId", intFinId))


        Catch ex As Exception
            Response.Write("Error in returnDSViewVoucher")
            System.Diagnostics.Trace.WriteLine("Error in returnDSViewVoucher " & ex.ToString)
        End Try

    End Function

End Class
