Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Base of every business class: runs SQL text and stored procedures over System.Data.SqlClient.
''' The connection string is the caller's config entry "OACS"; the database is the one that the
''' session names under DBNameKey, or the config's own (the main database) when it names none.
''' </summary>
Public Class DBAccess
    Inherits System.Web.UI.Page

    Public Const DBNameKey As String = "DORROVIA.OACS.DBNAME"

    ' Pages create these classes with New, so the request, response and session are the current
    ' context's, not the Page's own.
    Public Shadows ReadOnly Property Request() As HttpRequest
        Get
            Return HttpContext.Current.Request
        End Get
    End Property

    Public Shadows ReadOnly Property Response() As HttpResponse
        Get
            Return HttpContext.Current.Response
        End Get
    End Property

    Public Shadows ReadOnly Property Session() As SessionState.HttpSessionState
        Get
            Return HttpContext.Current.Session
        End Get
    End Property

    Private Function OpenConnection() As SqlConnection
        Dim builder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("OACS").ConnectionString)
        Dim dbName As Object = Nothing
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
            dbName = HttpContext.Current.Session(DBNameKey)
        End If
        If dbName IsNot Nothing AndAlso CStr(dbName) <> "" Then builder.InitialCatalog = CStr(dbName)
        Dim cn As New SqlConnection(builder.ConnectionString)
        cn.Open()
        Return cn
    End Function

    Private Function NewCommand(ByVal cn As SqlConnection, ByVal text As String, ByVal params() As SqlParameter) As SqlCommand
        Dim cmd As New SqlCommand(text, cn)
        If params IsNot Nothing Then
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddRange(params)
        End If
        Return cmd
    End Function

    Private Function ExecuteReader(ByVal text As String, ByVal params() As SqlParameter) As SqlDataReader
        Dim cn As SqlConnection = OpenConnection()
        Try
            Return NewCommand(cn, text, params).ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            cn.Close()
            Throw
        End Try
    End Function

    Private Function ExecuteDataSet(ByVal text As String, ByVal params() As SqlParameter) As DataSet
        Using cn As SqlConnection = OpenConnection()
            Dim ds As New DataSet
            Call New SqlDataAdapter(NewCommand(cn, text, params)).Fill(ds)
            Return ds
        End Using
    End Function

    ' The first column of the first row, 0 when there is none.
    Private Function ExecuteFirstInteger(ByVal text As String, ByVal params() As SqlParameter) As Integer
        Using cn As SqlConnection = OpenConnection()
            Dim value As Object = NewCommand(cn, text, params).ExecuteScalar()
            If value Is Nothing OrElse IsDBNull(value) Then Return 0
            Return CInt(value)
        End Using
    End Function

    Private Sub ExecuteNonQuery(ByVal text As String, ByVal params() As SqlParameter)
        Using cn As SqlConnection = OpenConnection()
            NewCommand(cn, text, params).ExecuteNonQuery()
        End Using
    End Sub

    Public Sub RunSQL(ByVal strSQL As String)
        ExecuteNonQuery(strSQL, Nothing)
    End Sub

    ''' <summary>The reader closes its connection when it is closed.</summary>
    Public Function RunSQLReturnDR(ByVal strSQL As String) As SqlDataReader
        Return ExecuteReader(strSQL, Nothing)
    End Function

    Public Function RunSQLReturnDS(ByVal strSQL As String) As DataSet
        Return ExecuteDataSet(strSQL, Nothing)
    End Function

    Public Function RunSQLReturnRecordCount(ByVal strSQL As String) As Integer
        Return ExecuteFirstInteger(strSQL, Nothing)
    End Function

    Public Sub RunSP(ByVal strSP As String, ByVal ParamArray params() As SqlParameter)
        ExecuteNonQuery(strSP, params)
    End Sub

    Public Function RunSPReturnDR(ByVal strSP As String, ByVal ParamArray params() As SqlParameter) As SqlDataReader
        Return ExecuteReader(strSP, params)
    End Function

    ''' <summary>Every result set of the procedure, as Tables(0), Tables(1), ...</summary>
    Public Function RunSPReturnDataSet(ByVal strSP As String, ByVal ParamArray params() As SqlParameter) As DataSet
        Return ExecuteDataSet(strSP, params)
    End Function

    Public Function RunSPReturnInteger(ByVal strSP As String, ByVal ParamArray params() As SqlParameter) As Integer
        Return ExecuteFirstInteger(strSP, params)
    End Function
End Class
