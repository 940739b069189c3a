Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Stores a company's details, reads them back, and builds a separate SQL Server database for each
''' new company. returnResultSaveData sends the form fields to the CompanyPersonalDetails procedure,
''' with each partner field flattened from a StringBuilder. returnCompanyInfo and returnPersonalInfo
''' read the stored company and partner rows back. CreateNewDB builds a database name from two
''' lookup tables, creates the files, and replays stored table, trigger, view, function and
''' procedure scripts into it. It then calls CreateAccount and, on success, stores a login and mails
''' the credentials. Every method catches its exceptions rather than letting them reach the caller.
''' </summary>
Public Class clsCreateCompany
    Inherits CommonFiles.MailComponent

    ''' <summary>
    ''' Returns the procedure's integer result, -1 for the "!!!" case below, or the Integer default
    ''' 0 when anything throws.
    ''' </summary>
    Public Function returnResultSaveData(ByVal intCallType As Integer, ByVal strFinStartDate As String, ByVal strFinEndDate As String, ByVal strCompanyName As String, ByVal strRegistredAddress As String, ByVal strCity As String, ByVal strPostalCode As String, ByVal intPayeeFlag As Integer, ByVal strPayeeDisticRef As String, ByVal strAccountRef As String, ByVal intVatFlag As Integer, ByVal strVatRegNo As String, ByVal strVatPhoneNo As String, ByVal strVatRate1 As String, ByVal strVatRate2 As String, ByVal strVatRate3 As String, ByVal strLogo As String, ByVal intTempId As Integer, ByVal intConType As Integer, ByVal strInvoiceSuffix As String, ByVal strInvoiceStart As String, ByVal intNoOfPartners As Integer, ByVal strbManaging As System.Text.StringBuilder, ByVal strbPercentage As System.Text.StringBuilder, ByVal strbFirstName As System.Text.StringBuilder, ByVal strbLastName As System.Text.StringBuilder, ByVal strbAddress1 As System.Text.StringBuilder, ByVal strbAddress2 As System.Text.StringBuilder, ByVal strbPhoneNo As System.Text.StringBuilder, ByVal strbFaxNo As System.Text.StringBuilder, ByVal strbMobNo As System.Text.StringBuilder, ByVal strbEmail As System.Text.StringBuilder, Optional ByVal strCmpId As String = "", Optional ByVal strIncorporationNo As String = "", Optional ByVal strIncorporationDate As String = "", Optional ByVal strCorporationTaxRef As String = "", Optional ByVal CountryId As String = "") As Integer
        Try
            '*************************************************************************************************
            'Check for 3 displaing partner from 5 personal partners :
            '*************************************************************************************************
            If strbPercentage.ToString = "!!!" Then
                ' The literal "!!!" as percentage text stops the save before any database call,
                ' and -1 lets callers tell this apart from the 0 that follows an exception.
                Return -1
            End If

            ' Each partner StringBuilder goes over as one string through ToString, so per-partner
            ' values reach the procedure already joined. The VAT rates pass through CDbl first, so
            ' an empty or non-numeric rate throws here, before the call. intCallType travels as
            ' text in @_Choice, and strCmpId defaults to an empty string.
            returnResultSaveData = RunSPReturnInteger("CompanyPersonalDetails", New System.Data.SqlClient.SqlParameter("@_Choice", intCallType.ToString), New System.Data.SqlClient.SqlParameter("@_CmpID", strCmpId), New System.Data.SqlClient.SqlParameter("@_FinancialYear", strFinStartDate), New System.Data.SqlClient.SqlParameter("@_EndFinancialYear", strFinEndDate), New System.Data.SqlClient.SqlParameter("@_tmpID", intTempId), New System.Data.SqlClient.SqlParameter("@ConcernType", intConType), New System.Data.SqlClient.SqlParameter("@_CompanyName", strCompanyName), New System.Data.SqlClient.SqlParameter("@_RegisteredAddress", strRegistredAddress), New System.Data.SqlClient.SqlParameter("@_City", strCity), New System.Data.SqlClient.SqlParameter("@_PostalCode", strPostalCode), New System.Data.SqlClient.SqlParameter("@CompanyLogo", strLogo), New System.Data.SqlClient.SqlParameter("@PayeeScheme", intPayeeFlag), New System.Data.SqlClient.SqlParameter("@_IncorporationNo", strIncorporationNo), New System.Data.SqlClient.SqlParameter("@_IncorporationDate", strIncorporationDate), New System.Data.SqlClient.SqlParameter("@_CorporationTaxRef", strCorporationTaxRef), New System.Data.SqlClient.SqlParameter("@_PayeDistrictRef", strPayeeDisticRef), New System.Data.SqlClient.SqlParameter("@_AccountingRef", strAccountRef), New System.Data.SqlClient.SqlParameter("@vataplly", intVatFlag), New System.Data.SqlClient.SqlParameter("@_VATRegistrationNo", strVatRegNo), New System.Data.SqlClient.SqlParameter("@_VATPhone", strVatPhoneNo), New System.Data.SqlClient.SqlParameter("@VatRate1", CDbl(strVatRate1)), New System.Data.SqlClient.SqlParameter("@VatRate2", CDbl(strVatRate2)), New System.Data.SqlClient.SqlParameter("@VatRate3", CDbl(strVatRate3)), New System.Data.SqlClient.SqlParameter("@No_of_Patners", intNoOfPartners), New System.Data.SqlClient.SqlParameter("@ManagingFlag", strbManaging.ToString), New System.Data.SqlClient.SqlParameter("@PartnerShipPercentage", strbPercentage.ToString), New System.Data.SqlClient.SqlParameter("@_LastName", strbLastName.ToString), New System.Data.SqlClient.SqlParameter("@_FirstName", strbFirstName.ToString), New System.Data.SqlClient.SqlParameter("@_Address1", strbAddress1.ToString), New System.Data.SqlClient.SqlParameter("@_Address2", strbAddress2.ToString), New System.Data.SqlClient.SqlParameter("@_Phone", strbPhoneNo.ToString), New System.Data.SqlClient.SqlParameter("@_Mobile", strbMobNo.ToString), New System.Data.SqlClient.SqlParameter("@_Fax", strbFaxNo.ToString), New System.Data.SqlClient.SqlParameter("@_Email", strbEmail.ToString), New System.Data.SqlClient.SqlParameter("@InvoiceSuffix", strInvoiceSuffix), New System.Data.SqlClient.SqlParameter("@InvoiceStart", strInvoiceStart), New System.Data.SqlClient.SqlParameter("@CountryIdFk", CountryId))


            '*********************************************************************************************************
            'Set all stringBuilder Object to nothing:
            '*********************************************************************************************************

            strbAddress1 = Nothing
            strbAddress2 = Nothing
            strbEmail = Nothing
            strbFaxNo = Nothing
            strbFirstName = Nothing
            strbLastName = Nothing
            strbManaging = Nothing
            strbMobNo = Nothing
            strbPercentage = Nothing
            strbPhoneNo = Nothing

        Catch err As Exception
            ' On failure the assignment above never completes, so the function returns 0. A short
            ' notice goes to the response and the full exception to the trace.
            Response.Write("Error in returnResultSaveData <br>")
            System.Diagnostics.Trace.WriteLine("Error in returnResultSaveData " & err.ToString)
        End Try
    End Function

    Public Function returnCompanyInfo(ByVal cmpId As String) As SqlDataReader
        Try
            Dim strsql As String
            ' CLng turns the id into a number before it is joined into the SQL, so a non-numeric
            ' id throws and the function returns Nothing. ISNULL gives '' or 0 for the optional
            ' columns, so readers of the result see those values instead of DBNull.
            strsql = " Select CompanyName, RegisteredAddress, City, PostalCode, " & _
            " IncorporationNo, DateOfIncorporation, CorporationTaxRef," & _
            " PayeDisrictRef, AccountingRef, ISNULL(CompanyLogo,'') AS CompanyLogo, " & _
            " VATRegistrationNo, VATPhoneNo, FinancialYear," & _
            " FinancialYear_EndDate,TamplateID , ISNULL(ConcernType,0) AS ConcernType, " & _
            " ISNULL(InvoiceSuffix,'') AS InvoiceSuffix, ISNULL(InvoiceStart,0) AS InvoiceStart, " & _
            " ISNULL(No_of_Patners, 0) AS No_of_Patners, " & _
            " ISNULL(VatRate1, 0) AS VatRate1 , ISNULL(VatRate2, 0) AS VatRate2, " & _
            " ISNULL(VatRate3, 0) AS VatRate3, " & _
            " ISNULL(vataplly, 0) AS vatapply, ISNULL(PayeeScheme, 0) AS PayeeScheme, " & _
            " ISNULL(CmpDBName, 0) AS CmpDBName, isnull(CountryIdFk,'') as CountryIdFk  " & _
            " FROM OACS_CompanyInformation " & _
            " WHERE CompanyID = " & CStr(CLng(cmpId))
            ' The open reader is handed to the caller, who has to read it and close it.
            Return RunSQLReturnDR(strsql)
        Catch err As Exception
            Response.Write("Error in returnCompanyInfo")
            System.Diagnostics.Trace.WriteLine("Error in returnCompanyInfo - " & err.ToString)
        End Try
    End Function

    Public Function returnPersonalInfo(ByVal cmpId As String, ByVal ManagingFlag As String) As DataSet
        Try
            ' On failure the catch leaves the result as Nothing, so callers must check it before
            ' touching Tables.
            Return RunSPReturnDataSet("psPersonalInfo", New System.Data.SqlClient.SqlParameter("@CompanyFK", cmpId), New System.Data.SqlClient.SqlParameter("@ManageFlag", ManagingFlag))
        Catch err As Exception
            Response.Write("Error in returnPersonalInfo")
            System.Diagnostics.Trace.WriteLine("Error in returnPersonalInfo - " & err.ToString)
        End Try
    End Function

    Public Function returnStatusNumgen(ByVal pstrDB_Name As String) As Boolean
        ' An exception here is swallowed with no trace and leaves the Boolean default False, the
        ' same value as the "enable" branch.
        Try
            Dim strsql As String
            Dim iCnt As Integer
            ' Doubling any "]" keeps the whole name inside the bracketed identifier. The empty
            ' schema part of db..NUMGEN resolves NUMGEN under the default schema of that database.
            strsql = "SELECT COUNT(*) FROM [" & Replace(pstrDB_Name, "]", "]]") & "]..NUMGEN WHERE (numgen_sTxnTyp = 'PLR') OR (numgen_sTxnTyp = 'SLR')"
            iCnt = RunSQLReturnRecordCount(strsql)
            ' Only a zero count of PLR or SLR rows gives True; any count above zero gives False.
            If iCnt = 0 Then
                'disable
                Return True
            Else
                'enable
                Return False
            End If

        Catch err As Exception
        End Try
    End Function

    ''' <summary>
    ''' The work runs in three stages: name lookup, creation with script replay, then account and
    ''' login. Each stage has its own Try, so a failure in a later stage cannot run the earlier one
    ''' again.
    ''' </summary>
    Protected Function CreateNewDB(ByVal cmpId As Integer, ByVal strFinStartDate As String, ByVal strFinEndDate As String, ByVal intTempId As Integer) As Boolean

        Dim strnewDBName As String
        Dim rs1 As SqlDataReader
        Try
            '****************************************************
            'Getting the database name for the new database
            '****************************************************
            rs1 = RunSQLReturnDR("Select alphabet+CONVERT(varchar(5),LastNumber) from aSLastDBName DB left join asAlphabets AP on (DB.AId = AP.AId)")
            ' Only the first row is read. The alphabet value joined with LastNumber as text
            ' becomes the database name and the stem of the logical and physical file names.
            If rs1.Read() Then
                strnewDBName = rs1.Item(0)

            End If
            rs1.Close()
        Catch ex As Exception
            ' A failed name lookup returns before anything is created, so Session has not been
            ' touched yet.
            Return False
        End Try

        Try
            Dim strMdfname, strRootPath, strldfname, strDatafileName, strLogfileName As String
            Dim rs As SqlDataReader
            Dim dsScript As DataSet
            Dim intTrg, intvw, intFun, intPro As Integer

            '***************************************************
            'Creating the new database using CREATE DATABASE
            '***************************************************
            strDatafileName = strnewDBName & "Data"
            strLogfileName = strnewDBName & "Log"
            ' The files go in the folder named by the DBAttachPath app setting. For example, a
            ' database named X gets X.mdf and X.ldf, with logical names XData and XLog.
            strRootPath = System.Configuration.ConfigurationSettings.AppSettings("DBAttachPath") & "\" & strnewDBName

            strMdfname = strRootPath & ".mdf"
            strldfname = strRootPath & ".ldf"

            ' SIZE equals MAXSIZE for both files (data 100MB, log 25MB), so FILEGROWTH never
            ' applies and the database cannot grow past these sizes.
            RunSQL(" USE master " & _
                   " CREATE DATABASE " & strnewDBName & " ON PRIMARY( NAME = " & strDatafileName & _
                   ", FILENAME ='" & strMdfname & "', SIZE = 100MB, MAXSIZE = 100MB, FILEGROWTH = 10MB) " & _
                   "LOG ON  ( NAME = " & strLogfileName & ", FILENAME = '" & strldfname & "',  SIZE = 25MB, MAXSIZE = 25MB, FILEGROWTH = 1MB )")

            ' Session(DBNameKey) holds the new name only while the scripts below run. It is set
            ' back to "OACS" before CreateAccount and again in the outer catch.
            Session(DBNameKey) = strnewDBName

            '********************************************************************************
            '********************************************************************************

            rs = RunSQLReturnDR("select Table_Script from OACS.dbo.OACS_SCRIPTTABE")
            ' Only the first row of the table script is run, so all table definitions must sit in
            ' that one value. Tables come first because the triggers replayed next are created on
            ' them.
            If rs.Read() Then
                RunSQL(rs(0))
            End If

            rs.Close()

            ' FOR TRIGGER
            dsScript = RunSQLReturnDS("SELECT Trg_Trigger FROM OACS.dbo.OACS_TRIGGER_TABLE")
            ' Each stored trigger is run as its own RunSQL call, and an empty table skips the
            ' loop. A script that throws jumps to the outer catch and none of the later scripts
            ' run.
            If dsScript.Tables(0).Rows.Count > 0 Then
                For intTrg = 0 To dsScript.Tables(0).Rows.Count - 1
                    RunSQL(dsScript.Tables(0).Rows(intTrg).Item("Trg_Trigger"))
                Next
            End If

            dsScript.Dispose()

            'FOR VIEW
            dsScript = RunSQLReturnDS("SELECT View_ViewScript FROM OACS.dbo.OACS_VIEW_SCRIPT_TABLE")
            ' Views follow the same row-by-row pattern and must build on the tables and triggers
            ' already created.
            If dsScript.Tables(0).Rows.Count > 0 Then
                For intvw = 0 To dsScript.Tables(0).Rows.Count - 1
                    RunSQL(dsScript.Tables(0).Rows(intvw).Item("View_ViewScript"))
                Next
            End If
            dsScript.Dispose()

            ' FOR FUNCTION
            dsScript = RunSQLReturnDS("SELECT Udf_Function FROM OACS.dbo.OACS_FUNCTION_SCRIPT_TABALE")
            ' Functions are created after views and before procedures.
            If dsScript.Tables(0).Rows.Count > 0 Then
                For intFun = 0 To dsScript.Tables(0).Rows.Count - 1
                    RunSQL(dsScript.Tables(0).Rows(intFun).Item("Udf_Function"))
                Next
            End If
            dsScript.Dispose()

            'FOR PROCEDURE
            dsScript = RunSQLReturnDS("SELECT Prc_Procedure FROM OACS.dbo.OACS_PROCEDURE_SCRIPT_TABLE")
            ' Procedures are replayed last, once the tables, triggers, views and functions exist.
            If dsScript.Tables(0).Rows.Count > 0 Then
                For intPro = 0 To dsScript.Tables(0).Rows.Count - 1
                    RunSQL(dsScript.Tables(0).Rows(intPro).Item("Prc_Procedure"))
                Next
            End If
            dsScript.Dispose()

            'Now changing the session of the database name to the default for the new account
            Session(DBNameKey) = "OACS"
            '***********************************************************
            'Now create an account with an initial default settings
            '***********************************************************
            If CreateAccount(strnewDBName, cmpId, strFinStartDate, strFinEndDate, intTempId) Then
                ' CreateAccount returns an Integer, which the If treats as True for any nonzero
                ' value, so its 0 on failure falls to the Else branch and sets the "I" flag.
                CreateNewDB = True
                Session("DORROVIA.OACS.ENQUIRY.SUCCESS") = "A"


                'if create Account successfull than generate user id and password
                Try

                    Dim rsGeneratePassword As SqlDataReader
                    ' GeneratePassword(8, 0) gives eight characters with no minimum of
                    ' non-alphanumeric ones. The plain text goes only into the mail, while the
                    ' stored copy passes through EncodeBase64.
                    Dim strPassword As String = System.Web.Security.Membership.GeneratePassword(8, 0)
                    rsGeneratePassword = RunSPReturnDR("CompanyGeneratePassword", New System.Data.SqlClient.SqlParameter("@_CmpID", cmpId), New System.Data.SqlClient.SqlParameter("@_CmpName", strnewDBName))
                    ' From the CompanyGeneratePassword row, column 1 is the login name and column
                    ' 0 the mail recipient. With no row, no login is stored and no mail is sent.
                    If rsGeneratePassword.Read Then
                        RunSQL("INSERT INTO aSTormeTor (LgUsername, LgPassword, LgCategory, LgIsActive, LgDBName, LgCmpID)" & _
                    " VALUES ('" & myTrim(rsGeneratePassword(1)) & "', '" & EncodeBase64(strPassword) & "', 0, 1, '" & strnewDBName & "'," & cmpId & ")")


                        '***************************************************************************
                        'need to send the mail to the customer
                        '***************************************************************************

                        Dim Mail As New CommonFiles.MailComponent
                        Mail.MailFrom = "accounts@mailhost.example"
                        Mail.MailTo = myTrim(rsGeneratePassword(0))
                        Mail.MailCc = "accounts@mailhost.example"
                        Mail.MailSubject = "UserID-Password"
                        Mail.MailBody = "Your Userid - " & myTrim(rsGeneratePassword(1)) & " & Password is- " & strPassword
                        Mail.SendMail()
                    End If
                    rsGeneratePassword.Close()
                Catch ex As Exception
                    ' A failure while storing the login or sending the mail keeps the True result,
                    ' because the database and account already exist by this point.
                    CreateNewDB = True
                End Try

            Else
                Session("DORROVIA.OACS.ENQUIRY.SUCCESS") = "I"
                ' Reached when CreateAccount returned 0. The database built above is left in
                ' place.
                CreateNewDB = False
            End If

        Catch ex As Exception
            ' Any failure from CREATE DATABASE through the account stage lands here, and the
            ' session name is set back to "OACS".
            CreateNewDB = False
            Session(DBNameKey) = "OACS"
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

    End Function

    Public Function CreateAccount(ByVal dbName As String, ByVal cmpId As String, ByVal strFinStartDate As String, ByVal strFinEndDate As String, ByVal intTempId As Integer) As Integer

        Dim strDay, strMonth, strYear As String
        Dim arrstr() As String
        Dim strFinancialStartDate As String
        Dim strFinancialEndDate As String
        Try

            'converting the date from finYearStrip format

            strFinancialStartDate = Me.SQLEscape(strFinStartDate)

            ' The split expects day/month/year and rejoins the parts as year, month, day with no
            ' separator or padding. Two-digit day and month give an eight-character yyyymmdd
            ' value; single-digit parts give a shorter string.
            arrstr = strFinancialStartDate.Split("/"c)

            strDay = arrstr(0)
            strMonth = arrstr(1)
            strYear = arrstr(2)

            strFinancialStartDate = strYear & strMonth & strDay
            arrstr = Nothing


            'converting the date from finYearEndStrip format

            strFinancialEndDate = Me.SQLEscape(Trim(strFinEndDate))

            arrstr = strFinancialEndDate.Split("/"c)

            strDay = arrstr(0)
            strMonth = arrstr(1)
            strYear = arrstr(2)

            strFinancialEndDate = strYear & strMonth & strDay

            ' The procedure's integer result is returned unchanged, and CreateNewDB counts any
            ' nonzero value as success. @finYearId is always 1 here, and both dates are in the
            ' reordered form.
            Return RunSPReturnInteger("CompanyActivateDelete", _
            New System.Data.SqlClient.SqlParameter("@_Choice", "3"), _
            New System.Data.SqlClient.SqlParameter("@finYear", strFinancialStartDate), _
            New System.Data.SqlClient.SqlParameter("@finEndDate", strFinancialEndDate), _
            New System.Data.SqlClient.SqlParameter("@finYearId", 1), _
            New System.Data.SqlClient.SqlParameter("@DBName", dbName), _
            New System.Data.SqlClient.SqlParameter("@TID", intTempId), _
            New System.Data.SqlClient.SqlParameter("@_CmpID", cmpId))

        Catch ex As Exception
            ' 0 is the failure value. A date with fewer than three "/" parts, or any error from
            ' the procedure call, ends here.
            CreateAccount = 0
            Response.Write("Error in CreateAccount <br>")
            System.Diagnostics.Trace.WriteLine("Error in CreateAccount " & ex.ToString)


        End Try
    End Function


End Class
