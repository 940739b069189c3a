''' <summary>
''' Date helpers shared by the business classes.
''' </summary>
Public Class CommonFunction
    Inherits DBAccess

    ''' <summary>
    ''' The month end of a dd/mm/yyyy date as YYYYMMDD, the key of the ACCBAL month rows:
    ''' "15/02/2024" gives "20240229".
    ''' </summary>
    Public Function returnEndDateString(ByVal strDate As String) As String
        Dim parts() As String = Trim(strDate).Split("/"c)
        Dim monthStart As New Date(CInt(parts(2)), CInt(parts(1)), 1)
        Return monthStart.AddMonths(1).AddDays(-1).ToString("yyyyMMdd")
    End Function
End Class
