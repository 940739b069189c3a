Imports System.Data.SqlClient

Public Class clsProfileMgmt : Inherits CommonFiles.MasterPopulate
    ''' <summary>
    ''' A call type of 0 sends choice 0. Any other value sends choice 1, which also passes the user
    ''' name, the financial year id from the session and the Base64-encoded password, and trims the
    ''' database name. Returns the first column of the first row read, or 0 if there is no row or an
    ''' error occurs.
    ''' </summary>
    Public Function returnResultSaveData(ByVal intCallType As Integer, ByVal strEmployeeID As String, ByVal strEmployeeName As String, ByVal strDesignation As String, ByVal strResAdd1 As String, ByVal strResAdd2 As String, ByVal strCity As String, ByVal strPostalCode As String, ByVal strCountry As String, ByVal strNiNumber As String, ByVal strTaxCode As String, ByVal strDOB As String, ByVal strGender As String, ByVal strMarital As String, ByVal strGrossSalary As String, ByVal strNiLetter As String, ByVal strDOJ As String, ByVal strIsDirector As String, ByVal strUserNAme As String, ByVal strPassword As String) As Integer
        Dim _dr As SqlDataReader
        Dim _value As Integer
        Try
            If intCallType = 0 Then
                ' CObj gives the argument the type Object, so only the SqlParameter(name, value)
                ' overload can take it.
                _dr = RunSPReturnDR("PAYROLL_EMPLOYEE", _
                 New SqlParameter("@_choice", CObj(0)),
                 New SqlParameter("@_EmployeeId", strEmployeeID),
                 New SqlParameter("@_EmployeeName", strEmployeeName),
                 New SqlParameter("@_Designation", strDesignation),
                 New SqlParameter("@_ResAddress1", strResAdd1),
                  New SqlParameter("@_ResAddress2", strResAdd2),
                 New SqlParameter("@_City", strCity),
                 New SqlParameter("@_PostalCode", strPostalCode),
                 New SqlParameter("@_Country", strCountry),
                 New SqlParameter("@_NINumber", strNiNumber),
                 New SqlParameter("@_Taxnumber", strTaxCode),
                 New SqlParameter("@_DOB", strDOB),
                 New SqlParameter("@_Gender", strGender),
                 New SqlParameter("@_Martial", strMarital),
                 New SqlParameter("@_GrossSalary", strGrossSalary),
                 New SqlParameter("@_NILetter", strNiLetter),
                 New SqlParameter("@_DOJ", strDOJ),
                 New SqlParameter("@_IsDirector", strIsDirector),
                 New SqlParameter("@_Db", Session(DBNameKey)))

            Else
                _dr = RunSPReturnDR("PAYROLL_EMPLOYEE", _
                  New SqlParameter("@_choice", 1),
                  New SqlParameter("@_EmployeeId", strEmployeeID),
                  New SqlParameter("@_EmployeeName", strEmployeeName),
                  New SqlParameter("@_Designation", strDesignation),
                  New SqlParameter("@_ResAddress1", strResAdd1),
                   New SqlParameter("@_ResAddress2", strResAdd2),
                  New SqlParameter("@_City", strCity),
                  New SqlParameter("@_PostalCode", strPostalCode),
                  New SqlParameter("@_Country", strCountry),
                  New SqlParameter("@_NINumber", strNiNumber),
                  New SqlParameter("@_Taxnumber", strTaxCode),
                  New SqlParameter("@_DOB", strDOB),
                  New SqlParameter("@_Gender", strGender),
                  New SqlParameter("@_Martial", strMarital),
                  New SqlParameter("@_GrossSalary", strGrossSalary),
                  New SqlParameter("@_NILetter", strNiLetter),
                  New SqlParameter("@_DOJ", strDOJ),
                  New SqlParameter("@_IsDirector", strIsDirector),
                  New SqlParameter("@_Db", myTrim(Session(DBNameKey))),
                  New SqlParameter("@_Usernm", strUserNAme),
                    New SqlParameter("@_nFinYearNoFk", myTrim(Session("DORROVIA.OACS.CLIENT.FINYRID"))),
                  New SqlParameter("@_Userpwd", EncodeBase64(strPassword)))

            End If

            ' Only the first row's first column is used. It is converted to Integer on assignment,
            ' and a value that cannot convert ends in the catch.
            If _dr.Read Then
                _value = _dr.Item(0)
            End If


        Catch ex As Exception
            ' The error is not rethrown, so the caller sees 0 or whatever was read before the
            ' failure.
            Response.Write("Error in returnResultSaveData")
            System.Diagnostics.Trace.WriteLine("Error in returnResultSaveData : " & ex.ToString)
        Finally
            ' Closes the reader on both success and failure. If RunSPReturnDR threw, _dr is
            ' Nothing and the check skips the close.
            If Not _dr Is Nothing Then _dr.Close()
        End Try
        Return _value
    End Function

    ''' <summary>
    ''' Returns the reader from choice 2 still open, so the caller must read and close it. On an
    ''' exception it returns Nothing.
    ''' </summary>
    Public Function returnEmployeeInfo(ByVal strEmployeeId As String)
        Dim _RecordSet As Object
        Try
            _RecordSet = RunSPReturnDR("PAYROLL_EMPLOYEE", _
                 New SqlParameter("@_choice", 2),
                 New SqlParameter("@_EmployeeId", strEmployeeId))
        Catch ex As Exception
            Response.Write("Error in returnEmployeeInfo")
            System.Diagnostics.Trace.WriteLine("Error in returnEmployeeInfo : " & ex.ToString)
        End Try
        Return _RecordSet
    End Function
End Class
