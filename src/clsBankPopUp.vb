''' <summary>
''' Lists a supplier's or customer's open allocation documents, and saves bank vouchers and their
''' allocations through stored procedures. ReturnInvoiceDetail first runs the account number and the
''' document date through NumericValue, which accepts only digit strings, because both are pasted
''' into the SQL text. It then stores the query it builds in the public sql field before running it.
''' The two save methods hand their values to stored procedures as string parameters. Every public
''' method catches its own errors, so a failure shows up as Nothing or 0 rather than as an
''' exception.
''' </summary>
Public Class clsBankPopUp : Inherits CommonFiles.MasterPopulate

    ''' <summary>
    ''' Holds the last query built. For a voucher type other than "P" or "R", ReturnInvoiceDetail
    ''' runs whatever this field still holds from an earlier call.
    ''' </summary>
    Public sql As String
    Public ds As Data.DataSet

    ''' <summary>
    ''' For "P" it selects document types 'P' and 'BP', and for "R" types 'S' and 'BR', limited to
    ''' rows in finyearID dated on or before docDate. Returns Nothing when validation or the query
    ''' fails.
    ''' </summary>
    Public Function ReturnInvoiceDetail(ByVal strVocherType As String, ByVal Asa_nAccNo As String, ByVal finyearID As Integer, ByVal docDate As String) As Data.DataSet

        Dim dsInvoice As Data.DataSet

        Try

            ' Non-digit input such as "12A" or "-5" throws here and ends in the Catch, so nothing
            ' is queried; " 42 " comes back as "42".
            Asa_nAccNo = NumericValue(Asa_nAccNo)
            docDate = NumericValue(docDate)

            If strVocherType = "P" Then
                ' For status 'P' the amount is the base amount on the document's row in its
                ' earliest year minus all allocations up to finyearID. A base of 1000 with
                ' allocations of 300 and 200 shows 500, while a fully allocated 1000 gives 0 and
                ' is filtered out. Asa_iDocDt 20240315 is shown as 15/03/2024.
                sql = " SELECT Asa_sDocSeries, RIGHT(Asa_iDocDt,2)+'/'+LEFT(RIGHT(Asa_iDocDt,4),2)+'/'+LEFT(Asa_iDocDt,4) AS Asa_iDocDt, " & _
                        " CASE Asa_Status WHEN 'P' THEN  (SELECT ISNULL(Asa_dAmtBase,0) FROM AS_AllocateAmount WHERE Asa_nAccNo = " & Asa_nAccNo & " AND Asa_sDocSeries = AP.Asa_sDocSeries  AND Asa_nFinYearNoFk = (SELECT MIN([Asa_nFinYearNoFk]) FROM AS_AllocateAmount WHERE Asa_nAccNo =" & Asa_nAccNo & " and Asa_sDocSeries = AP.Asa_sDocSeries))- (SELECT SUM(ISNULL(Asa_dAmtAllocate,0)) FROM " & _
                        " AS_AllocateAmount WHERE Asa_nAccNo = " & Asa_nAccNo & " AND Asa_sDocSeries = AP.Asa_sDocSeries AND Asa_nFinYearNoFk  <= " & finyearID & ") WHEN 'U' then  isnull(Asa_dAmtAllocate,0) end  as Amount, CASE Asa_cAmtSign WHEN 'C' THEN 'Debit to supplier' WHEN 'B'THEN 'Bank Payment' END AS InvType, ISNULL(Asa_sReferenceNo,0)As Asa_sReferenceNo FROM AS_AllocateAmount AS AP WHERE Asa_nAccNo = " & Asa_nAccNo & _
                        "  AND (Asa_Status ='P' OR Asa_Status ='U')and (Asa_sdoctype = 'P' or Asa_sdoctype = 'BP') and Asa_Status!='A' AND 0 <> case Asa_Status when 'P' then (SELECT ISNULL(Asa_dAmtBase,0) FROM AS_AllocateAmount WHERE Asa_nAccNo = " & Asa_nAccNo & _
                    " AND Asa_sDocSeries = AP.Asa_sDocSeries AND Asa_nFinYearNoFk = (SELECT MIN([Asa_nFinYearNoFk]) FROM AS_AllocateAmount WHERE Asa_nAccNo =" & Asa_nAccNo & " and Asa_sDocSeries = AP.Asa_sDocSeries) )-(SELECT SUM(ISNULL(Asa_dAmtAllocate,0)) FROM " & _
                        " AS_AllocateAmount WHERE Asa_nAccNo = " & Asa_nAccNo & " AND Asa_sDocSeries = AP.Asa_sDocSeries AND Asa_nFinYearNoFk  <= " & finyearID & ") END" & _
                        " AND Asa_iDocDt <= " & docDate & "  AND Asa_nFinYearNoFk = " & finyearID & _
                        " --when 'U' then  isnull(Asa_dAmtAllocate,0)-ISNULL(Asa_dAmtBase,0)"

            ElseIf strVocherType = "R" Then
                ' Same shape as the "P" query, but it labels 'D' sign rows "Credit to customer"
                ' and 'B' rows "Bank Reciept".
                sql = " SELECT Asa_sDocSeries, " & _
                       " RIGHT(Asa_iDocDt,2)+'/'+LEFT(RIGHT(Asa_iDocDt,4),2)+'/'+LEFT(Asa_iDocDt,4) AS Asa_iDocDt, " & _
                       " CASE Asa_Status WHEN 'P' THEN (SELECT ISNULL(Asa_dAmtBase,0) " & _
                       " FROM AS_AllocateAmount " & _
                       " WHERE Asa_nAccNo = " & Asa_nAccNo & _
                       "  AND Asa_sDocSeries = AP.Asa_sDocSeries  " & _
                       " AND Asa_nFinYearNoFk = (SELECT MIN([Asa_nFinYearNoFk]) FROM AS_AllocateAmount  " & _
                       " WHERE Asa_nAccNo =" & Asa_nAccNo & _
                       "  and Asa_sDocSeries = AP.Asa_sDocSeries))-" & _
                       " (SELECT SUM(ISNULL(Asa_dAmtAllocate,0)) FROM  " & _
                       " AS_AllocateAmount " & _
                       " WHERE Asa_nAccNo = " & Asa_nAccNo & _
                       "  AND Asa_sDocSeries = AP.Asa_sDocSeries " & _
                       " AND Asa_nFinYearNoFk  <=" & finyearID & ") " & _
                       " WHEN 'U' then  ISNULL(Asa_dAmtAllocate,0)" & _
                       "END AS Amount,  " & _
                       " case Asa_cAmtSign when 'D' then 'Credit to customer'  " & _
                       " when 'B'then 'Bank Reciept' end as InvType,ISNULL(Asa_sReferenceNo,0)As Asa_sReferenceNo  FROM AS_AllocateAmount AP WHERE Asa_nAccNo = " & Asa_nAccNo & _
                       "  AND(Asa_Status ='P' OR Asa_Status ='U') and (Asa_sdoctype = 'S' or Asa_sdoctype = 'BR') and Asa_Status!='A' AND 0 <> case Asa_Status when 'P' then (SELECT ISNULL(Asa_dAmtBase,0) " & _
                       " FROM AS_AllocateAmount " & _
                       " WHERE Asa_nAccNo = " & Asa_nAccNo & _
                       "  AND Asa_sDocSeries = AP.Asa_sDocSeries " & _
                       " AND Asa_nFinYearNoFk = (SELECT MIN([Asa_nFinYearNoFk]) FROM AS_AllocateAmount " & _
                       "WHERE Asa_nAccNo =" & Asa_nAccNo & " and Asa_sDocSeries = AP.Asa_sDocSeries)" & _
                       " )-  (SELECT SUM(ISNULL(Asa_dAmtAllocate,0)) FROM  " & _
                       " AS_AllocateAmount " & _
                       " WHERE Asa_nAccNo = " & Asa_nAccNo & _
                       "  AND Asa_sDocSeries = AP.Asa_sDocSeries " & _
                       " AND Asa_nFinYearNoFk  <=" & finyearID & ")" & _
                       "END " & _
                       " AND Asa_iDocDt <= " & docDate & " " & _
                       " AND Asa_nFinYearNoFk = " & finyearID & "" & _
                       " --when 'U' then   isnull(Asa_dAmtAllocate,0)-ISNULL(Asa_dAmtBase,0) "

            End If

            dsInvoice = RunSQLReturnDS(sql)

        Catch ex As Exception
            Response.Write("Error in class bank popup ReturnInvoiceDetail <br>")
            System.Diagnostics.Trace.WriteLine("Error in class bank popup ReturnInvoiceDetail " & ex.ToString)
        End Try

        Return dsInvoice

    End Function

    ''' <summary>
    ''' Trims the value and throws ArgumentException when it is empty or holds any character outside
    ''' 0-9. Signs, decimal points and inner spaces all fail, while a run of digits of any length
    ''' passes.
    ''' </summary>
    Private Function NumericValue(ByVal strValue As String) As String
        Dim strTrimmed As String = Trim(strValue)
        Dim ch As Char
        If strTrimmed.Length = 0 Then Throw New ArgumentException("Numeric value expected.")
        For Each ch In strTrimmed.ToCharArray()
            If ch < "0"c Or ch > "9"c Then Throw New ArgumentException("Numeric value expected.")
        Next
        Return strTrimmed
    End Function

    ''' <summary>
    ''' Takes the same parameter set as clsBankCashPaymentReciept.returnResultSavePayment, but an
    ''' exception is written to the response and the trace, and 0 is returned.
    ''' </summary>
    Public Function RetunIntSaveData(ByVal strProcedurName As String, ByVal strBankAcc As String, ByVal strTransType As String, _
                                     ByVal strLedgerAcc As String, ByVal strNarrative As String, ByVal strChequeDate As String, _
                                     ByVal strAmount As String, ByVal strChequeNo As String, ByVal strCurrDate As String, ByVal strFinYearId As String) As Integer

        Dim intrid As Integer

        Try
            intrid = RunSPReturnInteger(strProcedurName, New SqlClient.SqlParameter("@_BankAcc", strBankAcc), _
                                        New SqlClient.SqlParameter("@_trType", strTransType), _
                                        New SqlClient.SqlParameter("@_ReceiptAcc", strLedgerAcc), _
                                        New SqlClient.SqlParameter("@_Narrative", strNarrative), _
                                        New SqlClient.SqlParameter("@_Date", strChequeDate), _
                                        New SqlClient.SqlParameter("@_Amount", strAmount), _
                                        New SqlClient.SqlParameter("@_ChequeNo", strChequeNo), _
                                        New SqlClient.SqlParameter("@_curDate", strCurrDate), _
                                        New SqlClient.SqlParameter("@_finYearId", strFinYearId))

        Catch ex As Exception
            Response.Write("Error in class bank popup RetunIntSaveData <br>")
            System.Diagnostics.Trace.WriteLine("Error in class bank popup RetunIntSaveData " & ex.ToString)
        End Try

        Return intrid
    End Function

    ' This function saves the infomation
    Public Function ReturnIntSaveAllocationDetails(ByVal strDocSeries As String, ByVal strAllcationAmt As String, ByVal strRcnt As String, ByVal strBankAcc As String, ByVal strVoucherNo As String, ByVal strTransDate As String, ByVal strRemainAmt As String, ByVal strTotalAmt As String, ByVal strDocType As String, ByVal strFinId As String) As Integer

        ' An empty Catch makes any failure return 0 with no message.
        Try
            ' The document series and the allocation amounts travel as single strings, with "!!!"
            ' sent as the delimiter, so callers must join their lists with exactly that delimiter.
            Return RunSPReturnInteger("spBankPmtAllocation", New SqlClient.SqlParameter("@_Arr_DocSeries", strDocSeries), _
                                       New SqlClient.SqlParameter("@_Arr_AllocAmt", strAllcationAmt), _
                                       New SqlClient.SqlParameter("@_Delimiter", "!!!"), _
                                       New SqlClient.SqlParameter("@_Rcnt", strRcnt), _
                                       New SqlClient.SqlParameter("@_AccId", strBankAcc), _
                                       New SqlClient.SqlParameter("@_DocSeriesId", strVoucherNo), _
                                       New SqlClient.SqlParameter("@_TrDate", strTransDate), _
                                       New SqlClient.SqlParameter("@_RemainAmt", strRemainAmt), _
                                       New SqlClient.SqlParameter("@_TotAllocAmt", strTotalAmt), _
                                       New SqlClient.SqlParameter("@_DocType1", strDocType), _
                                       New SqlClient.SqlParameter("@_finYearId", strFinId), _
                                       New SqlClient.SqlParameter("@_TransferId", strFinId))

        Catch ex As Exception

        End Try

    End Function

End Class
