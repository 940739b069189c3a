''' <summary>
''' Builds a statement for one account: the postings of all other accounts in documents where that
''' account has a positive posting within the given date range, year and document types. Get_Data
''' quotes the date and type arguments through QuoteLiteral and QuoteLiteralList before splicing
''' them into the SQL. The Integer arguments go in directly.
''' </summary>
Public Class clsViewStatement : Inherits CommonFiles.DBAccess
    Function Get_Data(ByVal FrmDate As String, ByVal Todate As String, ByVal docType As String, ByVal accNo As Integer, ByVal intFinId As Integer) As DataSet
        Dim dsStatement As DataSet
        Dim strSQLQuery As String
        Try
            Dim sqlFrmDate As String = QuoteLiteral(FrmDate)
            Dim sqlToDate As String = QuoteLiteral(Todate)
            Dim sqlDocType As String = QuoteLiteralList(docType)
            ' Each posting fills the debit or credit column by its sign, with "0.00" in the other.
            ' Stored yyyymmdd dates display as dd/mm/yyyy, and types outside the six listed give a
            ' NULL Doc_Type. The narration subquery must return at most one row per document and
            ' account, or SQL Server raises an error and the Catch runs. Excluding accNo itself
            ' leaves only the other side of each document.
            strSQLQuery = " SELECT accmst_sAccName,right(dochdr_lDocDt,2)+'/'+left(right(dochdr_lDocDt,4),2)+'/'+left(dochdr_lDocDt,4) as docdate , case postng_cAmtSign when 'D' then postng_dAmtBase else '0.00'  end as debit, " & _
                         " case postng_cAmtSign when 'C' then postng_dAmtBase else '0.00'  end as Credit , " & _
                         " postng_cAmtSign , case when dochdr_sDocType ='MBR' then 'Bank Reciept'  " & _
                         " when  dochdr_sDocType ='MBP' then 'Bank Payment' when dochdr_sDocType ='BT' then 'Bank Contra'" & _
                         " when  dochdr_sDocType ='CP' then 'Cash Payment'" & _
                         " when  dochdr_sDocType ='CR' then 'Cash Receipt' " & _
                         " when  dochdr_sDocType ='CT' then 'Cash Contra' End As Doc_Type" & _
                         " ,(SELECT ISNULL(notes_sNarr_Desc, '') FROM TRANSNOTES  " & _
                         " WHERE notes_lDocId=DOCHDR.dochdr_lDocId " & _
                         " AND notes_lAcctId = POSTNG.postng_nAccNo  " & _
                         " AND notes_nFinYearIdFk = " & intFinId & " ) AS notes_sNarr_Desc," & _
                         "dochdr_lDocId  FROM ((DOCHDR INNER JOIN POSTNG ON DOCHDR.dochdr_lDocId = POSTNG.postng_lDocId) " & _
                         " INNER JOIN ACCMST ON POSTNG.postng_nAccNo = ACCMST.accmst_nAccNo) " & _
                         " WHERE postng_nAccNo!=" & accNo & " " & _
                         " and postng_lDocId in(select postng_lDocId  from postng where  dochdr_lDocDt >=" & sqlFrmDate & _
                         "  and dochdr_lDocDt <=" & sqlToDate & _
                         " and postng_nAccNo=" & accNo & _
                         " and postng_nFinYearNoFk=" & intFinId & _
                         " and postng_dAmtBase > 0.00 and dochdr_sDocType in (" & sqlDocType & ")) group by accmst_sAccName,dochdr_lDocDt,postng_dAmtBase,postng_cAmtSign,dochdr_sDocType, DOCHDR.dochdr_lDocId, POSTNG.postng_nAccNo " & _
                         " order by dochdr_lDocDt,dochdr_lDocId "
            ' Grouping by document, account, amount and sign removes repeated identical postings
            ' from the statement.
            dsStatement = RunSQLReturnDS(strSQLQuery)
            Return dsStatement
        Catch ex As Exception
            ' On an exception, the function writes to the response and falls off the end,
            ' returning Nothing, so callers must test for it.
            Response.Write("Error in getting data")
            System.Diagnostics.Trace.WriteLine("Error in getting data : " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Trims spaces, strips quotes at either end, doubles inner quotes and wraps the result, so
    ''' ab'c becomes 'ab''c'; Nothing becomes ''.
    ''' </summary>
    Private Function QuoteLiteral(ByVal value As String) As String
        If value Is Nothing Then value = ""
        Return "'" & value.Trim().Trim("'"c).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Splits on commas and quotes each part, so "CP, CR" becomes 'CP','CR' because QuoteLiteral
    ''' trims the space; an empty input yields one empty literal.
    ''' </summary>
    Private Function QuoteLiteralList(ByVal values As String) As String
        If values Is Nothing Then values = ""
        Dim parts() As String = values.Split(","c)
        Dim i As Integer
        For i = 0 To parts.Length - 1
            parts(i) = QuoteLiteral(parts(i))
        Next
        Return String.Join(",", parts)
    End Function
End Class
