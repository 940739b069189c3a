Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls

''' <summary>
''' Form checks and value helpers shared by the business classes.
''' </summary>
Public Class MasterPopulate
    Inherits CommonFunction

    ''' <summary>
    ''' Checks one form value and returns strErrors with a message added when it fails. The types
    ''' are number, date (dd/mm/yyyy), text_area, narration and alpha numeric. A blank value fails
    ''' unless strOptional is "yes".
    ''' </summary>
    Public Function frmCheck(ByVal strType As String, ByVal strValue As String, ByVal strErrors As String, ByVal strLabel As String, ByVal strOptional As String) As String
        Dim value As String = myTrim(strValue)
        If value = "" Then
            If strOptional = "yes" Then Return strErrors
            Return strErrors & strLabel & " is required.<br>"
        End If
        Dim valid As Boolean = True
        Select Case strType
            Case "number"
                valid = IsNumeric(value)
            Case "date"
                valid = Date.TryParseExact(value, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing)
            Case "alpha numeric"
                valid = Regex.IsMatch(value, "^[A-Za-z0-9]+$")
        End Select
        If valid Then Return strErrors
        Return strErrors & strLabel & " is not a valid " & strType & ".<br>"
    End Function

    ''' <summary>The value as trimmed text; Nothing and DBNull give "".</summary>
    Public Function myTrim(ByVal value As Object) As String
        Return Trim(myDBNull(value))
    End Function

    ''' <summary>The value as text; Nothing and DBNull give "".</summary>
    Public Function myDBNull(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value)
    End Function

    ''' <summary>The value as an Integer; Nothing, DBNull and "" give 0.</summary>
    Public Function checkNull_Int(ByVal value As Object) As Integer
        If myTrim(value) = "" Then Return 0
        Return CInt(value)
    End Function

    ''' <summary>Doubles single quotes for a value written into SQL text.</summary>
    Public Function SQLEscape(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    Public Function EncodeBase64(ByVal value As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(value))
    End Function

    ''' <summary>
    ''' Moves the grid back to its last page when its page index lies past the rows of the view,
    ''' and binds it again.
    ''' </summary>
    Public Sub ResetPageIndex(ByVal grid As DataGrid, ByVal view As DataView)
        Dim pageCount As Integer = Math.Max(1, CInt(Math.Ceiling(view.Count / grid.PageSize)))
        If grid.CurrentPageIndex >= pageCount Then
            grid.CurrentPageIndex = pageCount - 1
            grid.DataSource = view
            grid.DataBind()
        End If
    End Sub
End Class
