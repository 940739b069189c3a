''' <summary>
''' Lists vouchers for a date range as one result: posting rows for the chosen document types, plus
''' one heading row for each JV document in the range. Both halves filter on the same dates and
''' financial year, and the combined rows are ordered by document id and then sign. Dates and types
''' are quoted by this class's own QuoteLiteral and QuoteLiteralList, which match those in
''' clsViewStatement.
''' </summary>
Public Class clsVoucherDetails : Inherits CommonFiles.MasterPopulate
    ''' <summary>
    ''' this function displays all the vouchers of selected dates	
    ''' </summary>
    ''' <param name="genericRepeater">generic repeater</param>    
    ''' <returns>na</returns>
    Public Function i_generateReport(ByVal genericRepeater As System.Web.UI.WebControls.Repeater, _
                                                        ByVal FrmDate As String, ByVal Todate As String, ByVal docType As String, _
                                                        ByVal finYearId As Integer) As Integer

        Dim dsCum As DataSet
        Dim SQL As String
        Try
            ' Dates and types are quoted before splicing, while finYearId is an Integer and goes
            ' in as is.
            Dim sqlFrmDate As String = QuoteLiteral(FrmDate)
            Dim sqlToDate As String = QuoteLiteral(Todate)
            Dim sqlDocType As String = QuoteLiteralList(docType)
            ' Posting rows carry the placeholder "xxxxxxxxx" as their serial. Heading rows carry a
            ' serial rebuilt from dochdr_sDocSeries: series ABCDEFGH with document number 7 gives
            ' JVGHEFABCD-7. Every other heading column is constant per document, so UNION
            ' collapses a document's many postings to a single heading row and also drops
            ' duplicate posting rows.
            SQL = " SELECT 'xxxxxxxxx' as dochdr_nSrno, (SELECT ISNULL(notes_sNarr_Desc, '') " & _
                  " FROM TRANSNOTES " & _
                  " WHERE notes_lDocId=DOCHDR.dochdr_lDocId " & _
                  " AND notes_lAcctId = POSTNG.postng_nAccNo " & _
                  " AND notes_nFinYearIdFk = " & finYearId & ") AS notes_sNarr_Desc, accmst_sAccName,right(dochdr_lDocDt,2)+'/'+left(right(dochdr_lDocDt,4),2)+'/'+left(dochdr_lDocDt,4) as docdate , postng_dAmtBase ,postng_cAmtSign,dochdr_lDocId ,postng_cAmtSign" & _
                     " FROM ((DOCHDR INNER JOIN POSTNG ON DOCHDR.dochdr_lDocId = POSTNG.postng_lDocId) " & _
                      " INNER JOIN ACCMST ON POSTNG.postng_nAccNo = ACCMST.accmst_nAccNo) " & _
                      " WHERE  dochdr_lDocDt >= " & sqlFrmDate & " and dochdr_lDocDt <= " & sqlToDate & _
                      " and postng_nFinYearNoFk=" & finYearId & _
                      " and dochdr_nFinYearNoFk=" & finYearId & _
                      " and  postng_dAmtBase > 0.000000 and dochdr_sDocType in (" & sqlDocType & ")" & _
                      " union " & _
                      " SELECT 'JV' + RIGHT(dochdr_sDocSeries,2) + LEFT(RIGHT(dochdr_sDocSeries,4),2) + LEFT(dochdr_sDocSeries,4)+'-'+convert(varchar,dochdr_nDocNo) as dochdr_nSrno,'' AS notes_sNarr_Desc ,'','','','',dochdr_lDocId,'' " & _
                      " FROM ((DOCHDR INNER JOIN POSTNG ON DOCHDR.dochdr_lDocId = POSTNG.postng_lDocId)  " & _
                      " INNER JOIN ACCMST ON POSTNG.postng_nAccNo = ACCMST.accmst_nAccNo)" & _
                      " WHERE(dochdr_lDocDt >= " & sqlFrmDate & " And dochdr_lDocDt <= " & sqlToDate & _
                      ")  and postng_nFinYearNoFk=" & finYearId & _
                      " and dochdr_nFinYearNoFk=" & finYearId & _
                      " and  postng_dAmtBase > 0.000000 and dochdr_sDocType in ('JV')" & _
                      " order by  dochdr_lDocId ,postng_cAmtSign  "
            dsCum = RunSQLReturnDS(SQL)
            ' Returns 1 when rows were bound and 0 when none matched, in which case the repeater
            ' is not rebound.
            If dsCum.Tables(0).Rows.Count > 0 Then
                genericRepeater.DataSource = dsCum.Tables(0).DefaultView
                genericRepeater.DataBind()
                ' DataBind has already built the repeater items, so the dataset can be disposed
                ' straight after binding.
                dsCum.Dispose()
                dsCum = Nothing
                Return 1
            Else

                dsCum.Dispose()
                dsCum = Nothing
                Return 0
            End If
        Catch ex As Exception
            ' After writing the error the function returns -1.
            System.Web.HttpContext.Current.Response.Write("Exception generateReport")
            System.Diagnostics.Trace.WriteLine("Exception generateReport - " & ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same rule as in clsViewStatement: trim, strip end quotes, double inner quotes and wrap, with
    ''' Nothing becoming ''.
    ''' </summary>
    Private Function QuoteLiteral(ByVal value As String) As String
        If value Is Nothing Then value = ""
        Return "'" & value.Trim().Trim("'"c).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' "JV,CP" becomes 'JV','CP'; each part is quoted on its own, so spaces around commas are
    ''' dropped.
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
