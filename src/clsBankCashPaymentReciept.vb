''' <summary>
''' Carries one bank or cash voucher's values, which are set through the ten-argument constructor
''' and read back through read-only properties, and runs the account queries used while entering
''' such a voucher. The query methods share the strSql and dreader fields, so each call overwrites
''' the previous query text and reader. returnCurrentBalance reads the year from _finYearId, which
''' only the finYearId setter assigns, so that setter must be called first or the query filters on
''' year 0. returnFlagPendingInvoice and returnCurrentBalance report failures to the response and
''' trace and return False and 0, while returnResultSavePayment lets exceptions reach its caller.
''' </summary>
Public Class clsBankCashPaymentReciept : Inherits CommonFiles.MasterPopulate

    Dim strSql As String
    Dim dreader As SqlClient.SqlDataReader

    Dim strDocId As String
    Dim strDocType As String
    Dim strBankAcct As String
    Dim strPaymentAcct As String
    Dim strNarration As String
    Dim strCheqDate As String
    Dim strTransAmount As String
    Dim strCheqNo As String
    Dim strCurrDate As String
    Dim strVoucherType As String
    ''' <summary>
    ''' Stays 0 until finYearId is set, because neither constructor assigns it.
    ''' </summary>
    Dim _finYearId As Integer
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal pstrDocId As String, ByVal pstrDocType As String, ByVal pstrBankAcct As String, ByVal pstrPaymentAcct As String, ByVal pstrNarration As String, ByVal pstrCheqDate As String, ByVal pstrTransAmount As String, ByVal pstrCheqNo As String, ByVal pstrCurrDate As String, ByVal pstrVoucherType As String)
        strDocId = pstrDocId
        strDocType = pstrDocType
        strBankAcct = pstrBankAcct
        strPaymentAcct = pstrPaymentAcct
        strNarration = pstrNarration
        strCheqDate = pstrCheqDate
        strTransAmount = pstrTransAmount
        strCheqNo = pstrCheqNo
        strCurrDate = pstrCurrDate
        strVoucherType = pstrVoucherType
    End Sub

    ''' <summary>
    ''' Returns the stored value only when myTrim of it is non-empty; otherwise the getter falls
    ''' through and returns Nothing. Every read-only property below follows the same rule.
    ''' </summary>
    Public ReadOnly Property DocId() As String
        Get
            If myTrim(strDocId).Length <> 0 Then Return strDocId
        End Get
    End Property

    Public ReadOnly Property DocType() As String
        Get
            If myTrim(strDocType).Length <> 0 Then Return strDocType
        End Get
    End Property

    Public ReadOnly Property BankAcct() As String
        Get
            If myTrim(strBankAcct).Length <> 0 Then Return strBankAcct
        End Get
    End Property

    Public ReadOnly Property PaymentAcct() As String
        Get
            If myTrim(strPaymentAcct).Length <> 0 Then Return strPaymentAcct
        End Get
    End Property

    Public ReadOnly Property Narration() As String
        Get
            If myTrim(strNarration).Length <> 0 Then Return strNarration
        End Get
    End Property

    Public ReadOnly Property CheqDate() As String
        Get
            If myTrim(strCheqDate).Length <> 0 Then Return strCheqDate
        End Get
    End Property

    Public ReadOnly Property CheqNo() As String
        Get
            If myTrim(strCheqNo).Length <> 0 Then Return strCheqNo
        End Get
    End Property

    Public ReadOnly Property TransAmount() As String
        Get
            If myTrim(strTransAmount).Length <> 0 Then Return strTransAmount
        End Get
    End Property

    Public ReadOnly Property CurrDate() As String
        Get
            If myTrim(strCurrDate).Length <> 0 Then Return strCurrDate
        End Get
    End Property

    Public ReadOnly Property VoucherType() As String
        Get
            If myTrim(strVoucherType).Length <> 0 Then Return strVoucherType
        End Get
    End Property

    Public WriteOnly Property finYearId() As Integer
        Set(ByVal Value As Integer)
            _finYearId = Value
        End Set
    End Property

    ''' <summary>
    ''' True when the account has at least one allocation row in status 'P' or 'U' whose document
    ''' type matches either argument; e.g. types "P" and "BP" with two such rows give True. An
    ''' exception leaves the function without a return, so it yields False.
    ''' </summary>
    Public Function returnFlagPendingInvoice(ByVal intAcctId As Integer, ByVal strAsa_sdoctype1 As String, ByVal strAsa_sdoctype2 As String) As Boolean
        Dim intRCount As Integer

        Try

            ' Single quotes in the document types are doubled so they stay inside the SQL
            ' literals, e.g. B'P becomes 'B''P'. The account id is an Integer and goes in as
            ' digits.
            strSql = " SELECT COUNT(1)  FROM AS_AllocateAmount" & _
                        " WHERE Asa_nAccNo = " & intAcctId & " AND (Asa_Status = 'P' or Asa_Status = 'U')" & _
                        " AND (Asa_sdoctype = '" & Replace(strAsa_sdoctype1, "'", "''") & "' or" & _
                        " Asa_sdoctype = '" & Replace(strAsa_sdoctype2, "'", "''") & "') AND Asa_Status!='A' "



            intRCount = RunSQLReturnRecordCount(strSql)


            If intRCount > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Response.Write("Error in returnFlagPendingInvoice")
            System.Diagnostics.Trace.WriteLine("Error in returnFlagPendingInvoice - " & ex.ToString)
        End Try


    End Function

    ''' <summary>
    ''' Passes every value, the year included, as a string parameter to whichever procedure the
    ''' caller names. There is no Try, so errors reach the caller.
    ''' </summary>
    Public Function returnResultSavePayment(ByVal strProcedure As String, ByVal strBankAcct As String, ByVal strReceiptAcct As String, ByVal strTrType As String, ByVal strNarrative As String, ByVal strChequeDate As String, ByVal strTrAmount As String, ByVal strChequeNo As String, ByVal strCurrDate As String, ByVal strFinYrId As String) As Integer

        Return RunSPReturnInteger(strProcedure, New SqlClient.SqlParameter("@_BankAcc", strBankAcct), _
                                     New SqlClient.SqlParameter("@_trType", strTrType), _
                                                 New SqlClient.SqlParameter("@_ReceiptAcc", strReceiptAcct), _
                                                 New SqlClient.SqlParameter("@_Narrative", strNarrative), _
                                                 New SqlClient.SqlParameter("@_Date", strChequeDate), _
                                                 New SqlClient.SqlParameter("@_Amount", strTrAmount), _
                                                 New SqlClient.SqlParameter("@_ChequeNo", strChequeNo), _
                                                 New SqlClient.SqlParameter("@_curDate", strCurrDate), _
                                                 New SqlClient.SqlParameter("@_finYearId", strFinYrId))

    End Function

    ''' <summary>
    ''' Returns the balance of one account of ledger type 'B' or 'M' over the month-end range.
    ''' Unlike FillAccounts, a non-'D' sign is not negated: opening 500, debits 200 and credits 50
    ''' give 650 for 'D' and 500 - 150 = 350 otherwise. No matching row, or an error, leaves 0.
    ''' </summary>
    Public Function returnCurrentBalance(ByVal intAccId As Integer, ByVal strStartFinDate As String, ByVal strEndFinDate As String) As Double

        Dim dblCurrBalance As Double

        Try
            ' Both dates are pasted unquoted, so they must be bare numeric values comparable with
            ' accbal_lMonthEndDt. _finYearId filters both the join and the account master.
            strSql = " SELECT CASE accmst_cCurrBalSign " & _
                            " WHEN 'D' THEN CONVERT(VARCHAR, (accmst_dCurrOpnBal + (SUM (accbal_dTotMonthDr) - SUM(accbal_dTotMonthCr)))) " & _
                            " ELSE CONVERT(VARCHAR, (accmst_dCurrOpnBal- (SUM(accbal_dTotMonthDr)- SUM(accbal_dTotMonthCr)))) END " & _
                            " as leadger_Value " & _
                            " FROM (accbal INNER JOIN accmst ON " & _
                            " accbal.accbal_nAccNo=accmst.accmst_nAccNo and accbal_nFinYearNoFk=" & _finYearId & ") " & _
                            " WHERE  accmst_nAccNo = " & intAccId & _
                            " AND  accmst_cAccGrpFlg = 'A' AND accmst_cLdgType in('B','M')  AND accbal_lMonthEndDt >= " & strStartFinDate & " AND accbal_lMonthEndDt <=" & strEndFinDate & _
                            " and accmst_nfinYearNoFk=" & _finYearId & " GROUP BY accmst_dCurrOpnBal,accmst_cCurrBalSign "

            dreader = RunSQLReturnDR(strSql)

            ' Grouping by the account's opening balance and sign yields one row per account, so
            ' only the first row is read. Its varchar result passes through myDBNull and CDbl back
            ' to Double.
            If dreader.Read() Then dblCurrBalance = CDbl(myDBNull(dreader(0)))

            dreader.Close()
            ' Clears the shared field so that no later call sees the closed reader.
            dreader = Nothing


        Catch ex As Exception
            Response.Write("Error in returnCurrentBalance <br>")
            System.Diagnostics.Trace.WriteLine("Error in returnCurrentBalance " & ex.ToString)
        End Try

        Return dblCurrBalance

    End Function

    ' Routine to find out financial end date depending upon the current date
    Public Sub Create_CurrDate(ByVal strCurrentDate As String, ByRef strEndFinDate As String, ByRef strDocId As String)

        ' Receive a date from form to create current date
        Try
            ' An empty date leaves both ByRef outputs as the caller passed them. Otherwise the
            ' date must be dd/mm/yyyy: characters 1-2, 4-5 and the last four are taken as day,
            ' month and year.
            If strCurrentDate <> "" Then

                Dim strDay As String = Left(strCurrentDate, 2)
                Dim strMonth As String = Right(Left(strCurrentDate, 5), 2)
                Dim strYear As String = Right(strCurrentDate, 4)

                ' Routine to find out end date of finacial date date

                If strMonth = "05" Or strMonth = "07" Or strMonth = "08" Or strMonth = "10" Or strMonth = "12" Then
                    ' Month ends are built as yyyymmdd, e.g. "15/07/2024" gives "20240731". A
                    ' month outside 01-12 matches no branch and leaves strEndFinDate unchanged.
                    strEndFinDate = strYear & strMonth & "31"
                ElseIf strMonth = "04" Or strMonth = "06" Or strMonth = "09" Or strMonth = "11" Then
                    strEndFinDate = strYear & strMonth & "30"
                ElseIf strMonth = "01" Or strMonth = "03" Then
                    strEndFinDate = strYear & strMonth & "31"
                ElseIf strMonth = "02" Then
                    ' Any year divisible by 4 gets the 29th: "2024" gives 20240229 and "2023"
                    ' gives 20230228. A non-numeric year throws here, and the empty Catch swallows
                    ' the error, leaving the outputs unset.
                    If Int(strYear) Mod 4 = 0 Then
                        strEndFinDate = strYear & strMonth & "29"
                    Else
                        strEndFinDate = strYear & strMonth & "28"
                    End If
                End If

                ' This writes the ByRef parameter, which shadows the strDocId field, so the field
                ' is unchanged; "15/07/2024" gives "15072024".
                strDocId = strDay & strMonth & strYear

            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
