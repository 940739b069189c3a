Imports Microsoft.VisualBasic                         'Basic
Imports System.Data                                   'DataSet
Imports System.Data.SqlClient                         'SqlClient
Imports CommonFiles
Public Class clsCOA : Inherits MasterPopulate
    Public sql As String
    Public ds As DataSet

#Region "before create or update"
    ''' <summary>
    ''' True when a row in the given table has this exact account name for the year. The table name
    ''' is concatenated as is, while the account name has its quotes doubled. On failure it writes
    ''' to the response and returns False.
    ''' </summary>
    Public Function isAlreadyExist(ByVal strTblName As String, ByVal strAcctName As String, ByVal intFinYearId As Integer) As Boolean
        Dim strSQL As String
        Dim dbExist As Boolean = False
        Dim rdrExist As SqlDataReader
        strSQL = "SELECT accmst_sAccName FROM " & strTblName & " WHERE accmst_sAccName = '" & Replace(strAcctName, "'", "''") & "' AND accmst_nFinYearNoFk = " & intFinYearId
        Try
            rdrExist = RunSQLReturnDR(strSQL)
            ' Only the first row is read; any match counts as an existing account.
            If rdrExist.Read Then
                dbExist = True
            End If
            rdrExist.Close()
            rdrExist = Nothing
            Return dbExist
        Catch ex As Exception
            Response.Write("Error in isAlreadyExist <br>")
            System.Diagnostics.Trace.WriteLine("Error in isAlreadyExist " & ex.ToString)
        End Try
    End Function
#End Region
#Region "To insert record into accmst"
    'to insert the new group in to the table
    Public Function saveAccountInfo(ByVal strProcedureName As String, ByVal strAccFlg As String, ByVal intGroupId As Integer, ByVal strOpeningBal As String, ByVal blnCrDr As Boolean, ByVal strAcctName As String, ByVal strLedgerTye As String, ByVal strAcctType As String, ByVal strFinStartDate As String, ByVal strFinEndDate As String, Optional ByVal strFinId As String = "0", Optional ByVal strMoreInfoFlag As String = "N", Optional ByVal strIntialName As String = "", Optional ByVal strAddress1 As String = "", Optional ByVal strAddress2 As String = "", Optional ByVal strCity As String = "", Optional ByVal strPostCode As String = "", Optional ByVal strCountry As String = "", Optional ByVal strEmail As String = "", Optional ByVal strPhoneNo As String = "", Optional ByVal strFaxNo As String = "", Optional ByVal strTempId As String = "0", Optional ByVal strContactName As String = "", Optional ByVal intIsChildParent As Integer = 0, Optional ByVal strParentId As String = "0", Optional ByVal strNotesDesc As String = "") As Integer
        ' Stays Nothing when the flag is neither "G" nor "A", or when a group's type is not A, I,
        ' L or E. In that case it is sent to the procedure as Nothing.
        Dim strDrCr As String
        Dim intResult As Integer
        Try
            If strAccFlg = "G" Then
                strOpeningBal = 0
                If strAcctType = "A" Or strAcctType = "I" Then
                    strDrCr = "D"
                ElseIf strAcctType = "L" Or strAcctType = "E" Then
                    strDrCr = "C"
                End If

            ElseIf strAccFlg = "A" Then
                If blnCrDr = True Then
                    strDrCr = "D"
                Else
                    strDrCr = "C"
                End If
            End If
            ' The short name is upper-cased, has spaces removed and is cut to 10 characters. For
            ' example, "Petty cash book" becomes "PETTYCASHBOOK" and then "PETTYCASHB".
            Dim shortName As String
            shortName = strAcctName.ToUpper()
            shortName = shortName.Replace(" ", "")
            If shortName.Length > 10 Then
                shortName = Microsoft.VisualBasic.Left(shortName, 10)
            End If

            ' For a ledger with an empty or non-numeric balance, CDbl throws and the catch returns
            ' 0. Otherwise the procedure's integer result is returned unchanged.
            intResult = RunSPReturnInteger(strProcedureName, New SqlParameter("@accName", strAcctName), New SqlParameter("@accUprName", shortName), New SqlParameter("@accLdrType", strLedgerTye), New SqlParameter("@grpType", strAcctType), New SqlParameter("@grpId", intGroupId), New SqlParameter("@accOpBal", CDbl(strOpeningBal)), New SqlParameter("@crDrSingh", strDrCr), New SqlParameter("@finYear", strFinStartDate), New SqlParameter("@finEndDate", strFinEndDate), New SqlParameter("@caseFlag", strAccFlg), New SqlParameter("@finYearId", strFinId), New SqlParameter("@moreDetailFlag", strMoreInfoFlag), New SqlParameter("@intialName", strIntialName), New SqlParameter("@CustomerAddress1", strAddress1), New SqlParameter("@CustomerAddress2", strAddress2), New SqlParameter("@CustomerCity", strCity), New SqlParameter("@CustomerPostalCode", strPostCode), New SqlParameter("@CustomerCountry", strCountry), New SqlParameter("@CustomerEmail", strEmail), New SqlParameter("@CustomerPhone", strPhoneNo), New SqlParameter("@CustomerFax", strFaxNo), New SqlParameter("@TempId", strTempId), New SqlParameter("@Customer_Contact_Name", strContactName), New SqlParameter("@Customer_Is_Child_Parent", intIsChildParent), New SqlParameter("@Customer_Parrent_Id", strParentId), New SqlParameter("@notes_sNarr_Desc", strNotesDesc))
            Return intResult
        Catch ex As Exception
            Response.Write("Error in saveAccountInfo <br>")
            System.Diagnostics.Trace.WriteLine("Error in saveAccountInfo " & ex.ToString)
        End Try
    End Function

#End Region
#Region "to check if pure parent group and eligible to edit or not"
    'for check edit of parent group or not
    Public Function isopen_bal_0(ByVal strAcctId As String, ByVal strFinId As String) As Boolean
        ' Starts as True so that a missing account row also reports a zero balance.
        Dim blnZeroBalance As Boolean
        Dim rdrData As SqlDataReader
        Dim sqlstr As String
        Try
            blnZeroBalance = True
            ' CInt throws on a non-numeric year id, and the catch then returns False.
            sqlstr = "select isnull(accmst_dCurrOpnBal,0) from accmst where accmst_nAccNo='" & Replace(strAcctId, "'", "''") & "' and accmst_nFinYearNoFk=" & CInt(strFinId) & ""
            rdrData = RunSQLReturnDR(sqlstr)
            If rdrData.Read() Then
                ' Only a positive balance clears the flag, so negative balances also report True.
                ' For example, 150.5 gives False, while -20 or NULL (read as 0) gives True.
                If Val(rdrData(0)) > 0.0 Then
                    blnZeroBalance = False
                End If
            End If
            rdrData.Close()
            Return blnZeroBalance
        Catch ex As Exception
            Response.Write("Error in isopen_bal_0 <br>")
            System.Diagnostics.Trace.WriteLine("Error in isopen_bal_0 " & ex.ToString)
        End Try
    End Function
#End Region
#Region "to check if parent or leaf"
    ''' <summary>
    ''' True when at least one accmst row names this account as its group for the year. ISNULL lets
    ''' a year id of "0" match rows whose year is NULL. Returns False after an error.
    ''' </summary>
    Public Function isParaent(ByVal strAcctId As String, ByVal strFinId As String) As Boolean
        Dim blnHasChild As Boolean
        Dim rdrData As SqlDataReader
        Dim sqlstr As String
        Try
            blnHasChild = False
            sqlstr = "select accmst_nAccNo from accmst where accmst_nGrpNo='" & Replace(strAcctId, "'", "''") & "' and ISNULL(accmst_nFinYearNoFk,'0') = " & CInt(strFinId)
            rdrData = RunSQLReturnDR(sqlstr)
            If rdrData.Read Then
                blnHasChild = True
            End If
            rdrData.Close()
            Return blnHasChild
        Catch ex As Exception
            Response.Write("Error in isParaent <br>")
            System.Diagnostics.Trace.WriteLine("Error in isParaent " & ex.ToString)
        End Try
    End Function
#End Region
#Region "to delete the which is not used in any transaction"
    'it deletes lager from database
    Public Function returnResultDeleteAcct(ByVal strProcedureName As String, ByVal strLedgerId As String, ByVal strAccFlag As String, ByVal strFinId As String) As Integer
        ' The result is whatever integer the named procedure returns for this id, flag and year,
        ' or 0 when the call throws.
        Dim intResult As Integer
        Try
            intResult = RunSPReturnInteger(strProcedureName, New SqlParameter("@accId", strLedgerId), New SqlParameter("@caseFlag", strAccFlag), New SqlParameter("@finYearId", strFinId))
            Return intResult
        Catch ex As Exception
            Response.Write("Error in returnResultDeleteAcct <br>")
            System.Diagnostics.Trace.WriteLine("Error in returnResultDeleteAcct " & ex.ToString)
        End Try
    End Function

#End Region
#Region "delete temp data"
    ''' <summary>
    ''' Runs OACS_updateAccounts with the given choice and returns the first column of the first
    ''' row. It returns 0 when no row comes back or the call fails.
    ''' </summary>
    Public Function returnResultDeleteAcctTemp(ByVal strAccId As String, ByVal strTempId As String, ByVal intCase As Integer) As Integer
        Dim dbResult As SqlDataReader
        Try
            dbResult = RunSPReturnDR("OACS_updateAccounts", New SqlParameter("@accId", strAccId), New SqlParameter("@_tmpID", strTempId), New SqlParameter("@choice", intCase))
            If dbResult.Read Then
                returnResultDeleteAcctTemp = CInt(dbResult(0))
            End If
        Catch ex As Exception
            Response.Write("Error in returnResultDeleteAcctTemp <br>")
            System.Diagnostics.Trace.WriteLine("Error in returnResultDeleteAcctTemp " & ex.ToString)
        Finally
            ' dbResult is still Nothing if the call itself threw, so it is checked before closing
            ' on every path.
            If Not dbResult Is Nothing Then dbResult.Close()
        End Try
    End Function
#End Region
#Region "To edit the record"
    'it basically edit the information 
    Public Function returnResultEditAcct(ByVal strProcedureName As String, ByVal strAcctId As String, ByVal strAccGrpName As String, ByVal strGroupId As String, ByVal strAcctType As String, ByVal strOpeningBal As String, ByVal blnSing As Boolean, ByVal strGrpAccFlag As String, ByVal strFinId As String, Optional ByVal strMoreInfoFlag As String = "N", Optional ByVal strIntialName As String = "", Optional ByVal strAddress1 As String = "", Optional ByVal strAddress2 As String = "", Optional ByVal strCity As String = "", Optional ByVal strPostCode As String = "", Optional ByVal strCountry As String = "", Optional ByVal strEmail As String = "", Optional ByVal strPhoneNo As String = "", Optional ByVal strFaxNo As String = "", Optional ByVal strContactName As String = "", Optional ByVal intIsChildParent As Integer = 0, Optional ByVal strParentId As String = "0", Optional ByVal strNotesDesc As String = "") As Integer
        Dim strDrCr As String
        Dim intResult As Integer
        Dim shortName As String

        Try
            ' Uses the same short-name rule as saveAccountInfo, so an edited name yields the same
            ' short form a fresh save would.
            shortName = strAccGrpName.ToUpper()
            shortName = shortName.Replace(" ", "")
            If shortName.Length > 10 Then
                shortName = Microsoft.VisualBasic.Left(shortName, 10)
            End If

            ' Unlike saveAccountInfo, the sign always comes from blnSing, whatever strGrpAccFlag
            ' holds.
            If blnSing = True Then
                strDrCr = "D"
            Else
                strDrCr = "C"
            End If
            ' An empty balance becomes "0" so that CDbl does not throw. Other non-numeric text
            ' still lands in the catch and returns 0.
            If strOpeningBal = "" Then
                strOpeningBal = "0"
            End If
            intResult = RunSPReturnInteger(strProcedureName, New SqlParameter("@accId", strAcctId), New SqlParameter("@accName", strAccGrpName), New SqlParameter("@accUprName", shortName), New SqlParameter("@grpId", strGroupId), New SqlParameter("@accLdrType", strAcctType), New SqlParameter("@accOpBal", CDbl(strOpeningBal)), New SqlParameter("@crDrSingh", strDrCr), New SqlParameter("@caseFlag", strGrpAccFlag), New SqlParameter("@finYearId", strFinId), New SqlParameter("@moreDetailFlag", strMoreInfoFlag), New SqlParameter("@intialName", strIntialName), New SqlParameter("@CustomerAddress1", strAddress1), New SqlParameter("@CustomerAddress2", strAddress2), New SqlParameter("@CustomerCity", strCity), New SqlParameter("@CustomerPostalCode", strPostCode), New SqlParameter("@CustomerCountry", strCountry), New SqlParameter("@CustomerEmail", strEmail), New SqlParameter("@CustomerPhone", strPhoneNo), New SqlParameter("@CustomerFax", strFaxNo), New SqlParameter("@Customer_Contact_Name", strContactName), New SqlParameter("@Customer_Is_Child_Parent", intIsChildParent), New SqlParameter("@Customer_Parrent_Id", strParentId), New SqlParameter("@notes_sNarr_Desc", strNotesDesc))
            Return intResult
        Catch ex As Exception
            Response.Write("Error in returnResultEditAcct <br>")
            System.Diagnostics.Trace.WriteLine("Error in returnResultEditAcct " & ex.ToString)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' to check if the given ledger is parent of any other ledger or not 
    ''' </summary>
    ''' <param name="id">id</param>
    ''' <returns>true or false</returns>
    ''' <remarks></remarks>
    Public Function isParaent(ByVal id As String) As Boolean
        Try
            Dim blnFlg As Boolean = False
            Dim rdrObj As SqlDataReader
            ' This overload reads OACS_ACCMST with no year filter, so a child in any year counts.
            ' Errors are swallowed and the result is False.
            Dim strSQL As String = "select accmst_nAccNo from OACS_ACCMST where accmst_nGrpNo=" & "'" & Replace(id, "'", "''") & "'"
            rdrObj = RunSQLReturnDR(strSQL)
            If (rdrObj.Read) Then
                blnFlg = True
            End If
            rdrObj.Close()
            rdrObj = Nothing
            Return blnFlg
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader that the caller must read and close. The notes subquery takes the
    ''' year's narration with document id 0, or an empty string when there is none. It must yield at
    ''' most one row, or SQL Server raises an error.
    ''' </summary>
    Public Function returnLedgerDetail(ByVal pAccId As Integer, ByVal pFinYrId As Integer) As SqlDataReader
        Dim strSQLQuery As String
        strSQLQuery = "SELECT accmst_nAccNo,accmst_sAccName,accmst_nLevelNo,accmst_dCurrOpnBal," _
                    & " accmst_nGrpNo,accmst_cAccgrpflg,accmst_cCurrBalSign," _
                    & "accmst_cLdgType,  ISNULL((select notes_sNarr_Desc from TRANSNOTES where notes_lAcctId = accmst_nAccNo AND notes_lDocId=0 AND notes_nFinYearIdFk=" & pFinYrId & ")," & " '')  AS notes_sNarr_Desc from ACCMST where accmst_nAccNo=" & pAccId & " and accmst_nFinYearNoFk =" & pFinYrId
        returnLedgerDetail = RunSQLReturnDR(strSQLQuery)
    End Function

    ''' <summary>
    ''' Returns an open reader over every column of the customer or supplier record for the account
    ''' and year; the caller closes it.
    ''' </summary>
    Public Function returnSupplierCustomerDetail(ByVal pAccId As Integer, ByVal pFinYrId As Integer) As SqlDataReader
        Dim strSQLQuery As String
        strSQLQuery = "SELECT * FROM OACS_SupplierCustomerInfo" _
                    & " WHERE CustomerAccId= " & pAccId & " AND  Customer_nFinYearFk=" & pFinYrId & ""
        returnSupplierCustomerDetail = RunSQLReturnDR(strSQLQuery)
    End Function
    'Checking Ledger Type
    Public Function getLedgerType(ByVal strLedgerId As String) As String
        Dim dbLedgerTyp As SqlDataReader
        Dim stLedger As String
        ' ParentGrpType must contain the account type kept in session, with quotes doubled. The
        ' result is the first matching LadgerType, or Nothing when no row matches.
        stLedger = "SELECT LadgerType FROM LedgerTypeMaster WHERE LadgerID ='" & Replace(strLedgerId, "'", "''") & "' AND ParentGrpType LIKE '%" & Replace(CStr(Session("DORROVIA.OACS.CLIENT.CHARTACCT.ACC_TYPE")), "'", "''") & "%'"
        dbLedgerTyp = RunSQLReturnDR(stLedger)
        If dbLedgerTyp.Read Then
            getLedgerType = dbLedgerTyp.Item("LadgerType")
        End If
        dbLedgerTyp.Close()
    End Function
    ''' <summary>
    ''' Like returnLedgerDetail, but every column is defaulted through ISNULL. SubAccType is the
    ''' name of the parent group, found by matching accmst_ngrpNo to another row's account number in
    ''' the same year. The caller closes the reader.
    ''' </summary>
    Public Function returnGroupLedgerDetail(ByVal pAccNo As String, ByVal pFinYrId As Integer) As SqlDataReader
        Dim strSQLQuery As String
        strSQLQuery = "SELECT ISNULL(accmst_nAccNo,0) As accmst_nAccNo,ISNULL(accmst_sAccName,'') As accmst_sAccName," _
                    & " ISNULL(accmst_nLevelNo,0) as accmst_nLevelNo, ISNULL(accmst_dcurropnBal,0) As accmst_dcurropnBal, ISNULL(accmst_ngrpNo,0) As accmst_ngrpNo,ISNULL(accmst_cAccgrpflg,'') As accmst_cAccgrpflg," _
                    & "  ISNULL(accmst_cCurrBalSign,'') As accmst_cCurrBalSign, ISNULL(accmst_cLdgType,'') As accmst_cLdgType," _
                    & " ISNULL(accmst_nTransfer,0) As accmst_nTransfer , (SELECT ISNULL(accmst_sAccName,'') As accmst_sAccName FROM ACCMST WHERE accmst_nAccNo = A.accmst_ngrpNo AND accmst_nFinYearNoFk =" & pFinYrId & ") AS SubAccType, " _
                    & " ISNULL((select notes_sNarr_Desc from TRANSNOTES where notes_lAcctId = accmst_nAccNo AND notes_lDocId=0 AND notes_nFinYearIdFk=" & pFinYrId & ")," & " '')  AS notes_sNarr_Desc " _
                    & " FROM ACCMST A where accmst_nAccNo='" & Replace(pAccNo, "'", "''") & "' AND accmst_nFinYearNoFk =" & pFinYrId & ""
        returnGroupLedgerDetail = RunSQLReturnDR(strSQLQuery)
    End Function
End Class
