' Stand-in for SQL Server (a small TDS server on PostgreSQL), not the real thing.
' TDS packets and the tokens of the server's replies.
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Text

' Reads and writes TDS messages: an 8-byte header (type, status, big-endian length, ...)
' before each packet; the last packet of a message has status bit 0x01.
Public Class PacketIO
    Private ReadOnly stream As Stream
    Private packetId As Byte
    Public PacketSize As Integer = 4096

    Public Sub New(s As Stream)
        stream = s
    End Sub

    ' Returns Nothing when the client has gone. status is that of the first packet.
    Public Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim data As New MemoryStream()
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadFull(header, 8) Then Return Nothing
            Dim len = (CInt(header(2)) << 8) Or header(3)
            Dim body(len - 9) As Byte
            If Not ReadFull(body, len - 8) Then Return Nothing
            data.Write(body, 0, body.Length)
            If first Then
                type = header(0)
                status = header(1)
                first = False
            End If
            If (header(1) And 1) <> 0 Then Return data.ToArray()
        Loop
    End Function

    Private Function ReadFull(buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = stream.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Public Sub WriteMessage(type As Byte, data As Byte())
        Dim room = PacketSize - 8
        Dim pos = 0
        Do
            Dim n = Math.Min(room, data.Length - pos)
            Dim last = pos + n >= data.Length
            ' Bytes 4 and 5, the SPID, are always zero in this stub, where SQL Server sends the
            ' session's process id there.
            Dim header As Byte() = {type, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, packetId, 0}
            packetId = CByte((packetId + 1) And &HFF)
            stream.Write(header, 0, 8)
            stream.Write(data, pos, n)
            pos += n
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub
End Class

Public Enum ColKind
    Int16
    Int32
    Int64
    Dec
    Dbl
    Sng
    Bool
    DateTime
    Text
End Enum

' One result set read from PostgreSQL, kept whole so that a decimal column's scale is known
' before its metadata goes out.
Public Class ResultSet
    Public Names As New List(Of String)
    Public PgTypes As New List(Of String)
    Public Kinds As New List(Of ColKind)
    Public Scales As New List(Of Integer)
    Public Rows As New List(Of Object())
End Class

' Builds the token stream of one reply (little-endian, strings as UTF-16).
Public Class TokenWriter
    ' SQL_Latin1_General_CP1_CI_AS
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const ServerName As String = "TDS-STAND-IN"
    Private ReadOnly ms As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(ms)

    Public Function ToArray() As Byte()
        w.Flush()
        Return ms.ToArray()
    End Function

    Public Sub Raw(b As Byte())
        w.Write(b)
    End Sub

    Private Sub UCS2(s As String)
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub BVarchar(s As String)
        w.Write(CByte(s.Length))
        UCS2(s)
    End Sub

    ' ENVCHANGE with string values: 1 database, 4 packet size.
    Public Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type)
        BVarchar(newValue)
        BVarchar(oldValue)
    End Sub

    ' ENVCHANGE 7: the SQL collation (SqlClient needs it to decode and look up names).
    Public Sub EnvCollation()
        w.Write(CByte(&HE3))
        w.Write(CUShort(8))
        w.Write(CByte(7))
        w.Write(CByte(5))
        w.Write(Collation)
        w.Write(CByte(0))
    End Sub

    Public Sub LoginAck(tdsVersion As UInteger)
        Const prog As String = "TdsServer stand-in"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + 2 * prog.Length + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {CByte(tdsVersion >> 24), CByte((tdsVersion >> 16) And &HFF), CByte((tdsVersion >> 8) And &HFF), CByte(tdsVersion And &HFF)})
        BVarchar(prog)
        w.Write(New Byte() {11, 0, 0, 0})
    End Sub

    ' DONE (&HFD), DONEPROC (&HFE), DONEINPROC (&HFF). Status: 1 more, 2 error, &H10 count valid.
    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(curCmd))
        w.Write(CULng(Math.Max(count, 0)))
    End Sub

    Public Sub ErrorToken(number As Integer, cls As Byte, message As String, proc As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        If proc.Length > 128 Then proc = proc.Substring(0, 128)
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * ServerName.Length + 1 + 2 * proc.Length + 4))
        w.Write(number)
        ' The state byte here and the line number written last are both always 1 in this stub,
        ' where SQL Server sends each error's own state and the line of the batch it came from.
        w.Write(CByte(1))
        w.Write(cls)
        w.Write(CUShort(message.Length))
        UCS2(message)
        BVarchar(ServerName)
        BVarchar(proc)
        w.Write(1)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        w.Write(CByte(&H79))
        w.Write(value)
    End Sub

    ' COLMETADATA and one ROW per row.
    Public Sub Result(rs As ResultSet)
        w.Write(CByte(&H81))
        w.Write(CUShort(rs.Names.Count))
        For i = 0 To rs.Names.Count - 1
            w.Write(0UI)            ' user type
            ' Every column is marked nullable in this stub, where SQL Server sets this flag from
            ' the column's definition.
            w.Write(CUShort(1))     ' flags: nullable
            Select Case rs.Kinds(i)
                Case ColKind.Int16 : w.Write(New Byte() {&H26, 2})
                Case ColKind.Int32 : w.Write(New Byte() {&H26, 4})
                Case ColKind.Int64 : w.Write(New Byte() {&H26, 8})
                Case ColKind.Dbl : w.Write(New Byte() {&H6D, 8})
                Case ColKind.Sng : w.Write(New Byte() {&H6D, 4})
                Case ColKind.Bool : w.Write(New Byte() {&H68, 1})
                Case ColKind.DateTime : w.Write(New Byte() {&H6F, 8})
                ' Decimals always go out with precision 38 in this stub, where SQL Server sends
                ' the column's declared precision.
                Case ColKind.Dec : w.Write(New Byte() {&H6C, 17, 38, CByte(rs.Scales(i))})
                Case Else                ' nvarchar(max)
                    w.Write(CByte(&HE7))
                    w.Write(&HFFFFUS)
                    w.Write(Collation)
            End Select
            Dim name = rs.Names(i)
            BVarchar(If(name.Length > 128, name.Substring(0, 128), name))
        Next
        For Each row In rs.Rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                WriteValue(rs.Kinds(i), rs.Scales(i), row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(kind As ColKind, scale As Integer, v As Object)
        If kind = ColKind.Text Then
            If v Is Nothing Then
                w.Write(ULong.MaxValue)         ' PLP NULL
                Return
            End If
            Dim b = Encoding.Unicode.GetBytes(CStr(v))
            w.Write(CULng(b.Length))
            If b.Length > 0 Then
                w.Write(b.Length)
                w.Write(b)
            End If
            w.Write(0)                          ' PLP terminator
            Return
        End If
        If v Is Nothing Then
            w.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case ColKind.Int16 : w.Write(CByte(2)) : w.Write(CShort(v))
            Case ColKind.Int32 : w.Write(CByte(4)) : w.Write(CInt(v))
            Case ColKind.Int64 : w.Write(CByte(8)) : w.Write(CLng(v))
            Case ColKind.Dbl : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case ColKind.Sng : w.Write(CByte(4)) : w.Write(CSng(v))
            Case ColKind.Bool : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case ColKind.Dec
                Dim d = SqlDecimal.ConvertToPrecScale(New SqlDecimal(CDec(v)), 38, scale)
                w.Write(CByte(17))
                w.Write(CByte(If(d.IsPositive, 1, 0)))
                For Each part In d.Data
                    w.Write(part)
                Next
            Case ColKind.DateTime
                ' days since 1900-01-01, then 1/300 seconds since midnight
                Dim dt = CDate(v)
                Dim days = CInt((dt.Date - New Date(1900, 1, 1)).TotalDays)
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))
                ' A time of 23:59:59.999 or later rounds to 25920000 ticks and is held at
                ' 25919999, the last tick of the same day, where SQL Server rounds it up to
                ' midnight of the next day.
                If ticks >= 25920000 Then ticks = 25919999
                w.Write(CByte(8))
                w.Write(days)
                w.Write(CUInt(ticks))
        End Select
    End Sub
End Class
