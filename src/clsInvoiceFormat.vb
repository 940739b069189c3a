' Reads and sets which invoice format is flagged as the default in the INVOICEFORMAT table,
' writing any exception to trace instead of raising it.
Imports System
Imports System.Data.SqlClient

Public Class clsInvoiceFormat
    Inherits CommonFiles.MasterPopulate

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The key of the format flagged as default; 0 when there is none or the query throws.
    ''' </summary>
    Public Function checkedRdoInvFormat() As Integer
        Try
            ' If this throws, the Catch falls through and the function returns 0, the Integer
            ' default.
            Return RunSQLReturnRecordCount("SELECT InvoiceFormatPk  FROM INVOICEFORMAT WHERE DefualtFormat = 1")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("At checkedRdoInvFormat" & ex.ToString)
        End Try

    End Function
    Public Sub UpdateInvFormat(ByVal intInvFormat As Integer)

        Try

            ' All flags are cleared before one is set so that at most one format stays flagged; a
            ' key that matches no row leaves none flagged.
            RunSQL("UPDATE INVOICEFORMAT SET DefualtFormat = 0")

            RunSQL("UPDATE INVOICEFORMAT SET DefualtFormat = 1 WHERE InvoiceFormatPk = " & intInvFormat & "")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("At UpdateInvFormat" & ex.ToString)
        End Try
    End Sub

End Class
