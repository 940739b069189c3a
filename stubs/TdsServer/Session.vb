' Stand-in for SQL Server (a small TDS server on PostgreSQL), not the real thing.
' One client connection: PRELOGIN, LOGIN7, SQL batches and RPC calls, each run on the
' session's own PostgreSQL connection.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Serves one SqlClient connection on its own thread. It reads TDS messages, answers PRELOGIN and
''' LOGIN7, runs SQL batches and RPC calls on one PostgreSQL connection, and sends back result sets,
''' row counts and errors as tokens. Three pieces of state carry from one message to the next: the
''' negotiated TDS version, the login database and the current database. A USE in a batch changes
''' the current database, and a pooled connection reset restores it. Unlike SQL Server, it checks no
''' credentials and finishes each request before it reads the next message.
''' </summary>
Public Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly pgConnString As String
    Private io As PacketIO
    Private conn As NpgsqlConnection
    Private tdsVersion As UInteger = &H74000004UI
    Private loginDb As String = "master"
    Private currentDb As String = "master"

    Public Sub New(c As TcpClient, pg As String)
        client = c
        pgConnString = pg
    End Sub

    Public Sub Run()
        Try
            io = New PacketIO(client.GetStream())
            Do
                Dim type As Byte, status As Byte
                Dim msg = io.ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case 18 : PreLogin()
                    Case 16 : If Not Login(msg) Then Exit Do
                    Case 1, 3
                        Dim tw As New TokenWriter()
                        Try
                            EnsureConnection()
                            ' 0x08 / 0x10: a pooled connection is being reused
                            If (status And &H18) <> 0 AndAlso currentDb <> loginDb Then UseDatabase(loginDb)
                            If type = 1 Then SqlBatch(msg, tw) Else Rpc(msg, tw)
                        Catch ex As Exception
                            Dim errTw As New TokenWriter()
                            ' Every failure here reaches SqlClient as error 50000, class 16.
                            ' SqlException.Number therefore never shows the real cause, as it
                            ' would from SQL Server.
                            errTw.ErrorToken(50000, 16, ex.Message, "")
                            errTw.Done(&HFD, 2, 0, 0)
                            tw = errTw
                        End Try
                        io.WriteMessage(4, tw.ToArray())
                    ' The attention is acknowledged without cancelling anything, because the
                    ' previous request has already finished. SQL Server would stop the batch that
                    ' is running.
                    Case 6                          ' attention: acknowledge
                        Dim tw As New TokenWriter()
                        tw.Done(&HFD, &H20, 0, 0)
                        io.WriteMessage(4, tw.ToArray())
                    Case Else
                        Dim tw As New TokenWriter()
                        tw.ErrorToken(50000, 16, "TDS request type " & type & " is not supported by the stand-in", "")
                        tw.Done(&HFD, 2, 0, 0)
                        io.WriteMessage(4, tw.ToArray())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("TdsServer: session ended: " & ex.ToString())
        Finally
            If conn IsNot Nothing Then conn.Dispose()
            client.Close()
        End Try
    End Sub

    ' PRELOGIN reply: version, no encryption, no instance, no MARS.
    Private Sub PreLogin()
        Dim opts As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim ids As Byte() = {0, 1, 2, 4}
        Dim ms As New MemoryStream()
        Dim offset = ids.Length * 5 + 1
        For i = 0 To ids.Length - 1
            ms.Write(New Byte() {ids(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(opts(i).Length)}, 0, 5)
            offset += opts(i).Length
        Next
        ms.WriteByte(&HFF)
        For Each o In opts
            ms.Write(o, 0, o.Length)
        Next
        io.WriteMessage(4, ms.ToArray())
    End Sub

    Private Function Login(msg As Byte()) As Boolean
        tdsVersion = BitConverter.ToUInt32(msg, 4)
        Dim packetSize = CInt(Math.Min(Math.Max(BitConverter.ToUInt32(msg, 8), 512UI), 32767UI))
        Dim ib = BitConverter.ToUInt16(msg, 68), cch = BitConverter.ToUInt16(msg, 70)
        Dim db = If(cch > 0, Encoding.Unicode.GetString(msg, ib, cch * 2), "master")
        ' No user name or password is read or checked; only the database name can make the login
        ' fail. SQL Server rejects a login it cannot authenticate.
        Dim tw As New TokenWriter()
        Try
            conn = New NpgsqlConnection(pgConnString)
            conn.Open()
            If Not SchemaExists(db) Then
                tw.ErrorToken(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.", "")
                tw.Done(&HFD, 2, 0, 0)
                io.WriteMessage(4, tw.ToArray())
                Return False
            End If
            UseDatabase(db)
        Catch ex As Exception
            tw.ErrorToken(18456, 14, "Login failed: " & ex.Message, "")
            tw.Done(&HFD, 2, 0, 0)
            io.WriteMessage(4, tw.ToArray())
            Return False
        End Try
        loginDb = db
        tw.EnvChange(1, db, "master")
        tw.EnvCollation()
        tw.EnvChange(4, packetSize.ToString(CultureInfo.InvariantCulture), "4096")
        tw.LoginAck(tdsVersion)
        tw.Done(&HFD, 0, 0, 0)
        io.WriteMessage(4, tw.ToArray())
        io.PacketSize = packetSize
        Return True
    End Function

    Private Sub EnsureConnection()
        If conn.State = ConnectionState.Open Then Return
        conn.Dispose()
        conn = New NpgsqlConnection(pgConnString)
        conn.Open()
        UseDatabase(currentDb)
    End Sub

    Private Function SchemaExists(db As String) As Boolean
        Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_namespace WHERE nspname = $1", conn)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = db.ToLowerInvariant()})
            Return CLng(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Sub UseDatabase(db As String)
        Using cmd As New NpgsqlCommand("SET search_path TO " & Translator.QuoteIdent(db.ToLowerInvariant()) & ", tsql", conn)
            cmd.ExecuteNonQuery()
        End Using
        currentDb = db
    End Sub

    ' Skips ALL_HEADERS (TDS 7.2 and later): a 4-byte total length that counts itself.
    Private Function AfterHeaders(msg As Byte()) As Integer
        If tdsVersion < &H72000000UI OrElse msg.Length < 4 Then Return 0
        Dim total = BitConverter.ToInt32(msg, 0)
        Return If(total >= 4 AndAlso total <= msg.Length, total, 0)
    End Function

    Private Sub SqlBatch(msg As Byte(), tw As TokenWriter)
        Dim pos = AfterHeaders(msg)
        Statements(Encoding.Unicode.GetString(msg, pos, msg.Length - pos), Nothing, Nothing, tw, False)
    End Sub

    ' A batch, or the statement of an sp_executesql call with its parameters (names with their @,
    ' untyped values); rpc says which DONE tokens close it.
    Private Sub Statements(sql As String, names As List(Of String), values As List(Of String), tw As TokenWriter, rpc As Boolean)
        Try
            Dim tr = Translator.Translate(sql, AddressOf Describe, names)
            Dim affected As Long = -1
            If tr.Sql.Trim().Length > 0 Then
                Using cmd As New NpgsqlCommand(tr.Sql, conn)
                    cmd.CommandTimeout = 0
                    If values IsNot Nothing Then
                        For Each v In values
                            cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = If(v Is Nothing, CObj(DBNull.Value), v)})
                        Next
                    End If
                    Using rdr = cmd.ExecuteReader()
                        Do
                            If rdr.FieldCount > 0 Then
                                Dim rs = ReadResult(rdr)
                                tw.Result(rs)
                                tw.Done(If(rpc, CByte(&HFF), CByte(&HFD)), &H11, &HC1, rs.Rows.Count)
                            End If
                        Loop While rdr.NextResult()
                        affected = rdr.RecordsAffected
                    End Using
                End Using
            End If
            If tr.UsedDb IsNot Nothing Then
                tw.EnvChange(1, tr.UsedDb, currentDb)
                currentDb = tr.UsedDb
            End If
            If rpc Then
                tw.Done(&HFF, If(affected >= 0, &H10, 0), &HE0, affected)
                tw.ReturnStatus(0)
                tw.Done(&HFE, 0, 0, 0)
            Else
                tw.Done(&HFD, If(affected >= 0, &H10, 0), 0, affected)
            End If
        Catch ex As Exception
            Report(tw, ex, "", sql)
            tw.Done(If(rpc, CByte(&HFE), CByte(&HFD)), 2, 0, 0)
        End Try
    End Sub

    ' The column names and types of a query, without running it (Nothing when it fails).
    Private Function Describe(query As String) As List(Of (Name As String, Type As Type))
        Try
            Using cmd As New NpgsqlCommand("SELECT * FROM (" & query & ") AS tds_q LIMIT 0", conn)
                Using rdr = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
                    Dim cols As New List(Of (Name As String, Type As Type))
                    For i = 0 To rdr.FieldCount - 1
                        cols.Add((rdr.GetName(i), rdr.GetFieldType(i)))
                    Next
                    Return cols
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' RPC by procedure name: SELECT * FROM name(_param => $1, ...) with untyped values.
    Private Sub Rpc(msg As Byte(), tw As TokenWriter)
        Dim pos = AfterHeaders(msg)
        Dim nameLen = BitConverter.ToUInt16(msg, pos)
        pos += 2
        Dim procName As String
        If nameLen = &HFFFF Then                    ' a system procedure by number: 10 is sp_executesql
            procName = If(BitConverter.ToUInt16(msg, pos) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(msg, pos))
            pos += 4                                ' number, option flags
        Else
            procName = Encoding.Unicode.GetString(msg, pos, nameLen * 2)
            pos += nameLen * 2 + 2                  ' name, option flags
        End If
        Dim names As New List(Of String)
        Dim values As New List(Of String)
        While pos < msg.Length AndAlso msg(pos) <> &H80 AndAlso msg(pos) <> &HFF
            Dim pl = msg(pos)
            names.Add(Encoding.Unicode.GetString(msg, pos + 1, pl * 2))
            pos += 1 + pl * 2 + 1                   ' name, status flags
            values.Add(ReadParamValue(msg, pos))
        End While

        If procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ' @stmt, @params (the declarations), then the parameters by name
            Statements(values(0), names.Skip(2).Select(Function(n) n.ToLowerInvariant()).ToList(), values.Skip(2).ToList(), tw, True)
            Return
        End If
        Dim fn = procName.Replace("[", "").Replace("]", "")
        fn = fn.Substring(fn.LastIndexOf("."c) + 1).ToLowerInvariant()
        Dim sql As New StringBuilder("SELECT * FROM " & Translator.QuoteIdent(fn) & "(")
        For i = 0 To names.Count - 1
            If i > 0 Then sql.Append(", ")
            sql.Append(Translator.QuoteIdent(ArgName(names(i))) & " => $" & (i + 1))
        Next
        sql.Append(")")
        Try
            Using tx = conn.BeginTransaction()
                Dim rs As ResultSet
                Using cmd As New NpgsqlCommand(sql.ToString(), conn, tx)
                    cmd.CommandTimeout = 0
                    For Each v In values
                        cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = If(v Is Nothing, CObj(DBNull.Value), v)})
                    Next
                    Using rdr = cmd.ExecuteReader()
                        rs = ReadResult(rdr)
                    End Using
                End Using
                If rs.Names.Count > 0 AndAlso rs.PgTypes.TrueForAll(Function(t) t = "refcursor") Then
                    ' one result set per cursor, in order
                    For Each row In rs.Rows
                        For Each cursor In row
                            If cursor Is Nothing Then Continue For
                            Using cmd As New NpgsqlCommand("FETCH ALL FROM " & Translator.QuoteIdent(CStr(cursor)), conn, tx)
                                Using rdr = cmd.ExecuteReader()
                                    Dim crs = ReadResult(rdr)
                                    tw.Result(crs)
                                    tw.Done(&HFF, &H11, &HC1, crs.Rows.Count)
                                End Using
                            End Using
                        Next
                    Next
                ElseIf rs.Names.Count > 0 AndAlso Not rs.PgTypes.Contains("void") Then
                    tw.Result(rs)
                    tw.Done(&HFF, &H11, &HC1, rs.Rows.Count)
                End If
                tx.Commit()
            End Using
            ' The return status is always 0, and no output parameter values are sent back. SQL
            ' Server returns the procedure's RETURN value and its OUTPUT parameters.
            tw.ReturnStatus(0)
            tw.Done(&HFE, 0, 0, 0)
        Catch ex As Exception
            Report(tw, ex, procName, sql.ToString())
            tw.Done(&HFE, 2, 0, 0)
        End Try
    End Sub

    ' @accName -> _accname, @_FinYearId -> _finyearid
    Private Shared Function ArgName(p As String) As String
        Dim n = p.TrimStart("@"c)
        If Not n.StartsWith("_") Then n = "_" & n
        Return n.ToLowerInvariant()
    End Function

    ' One RPC parameter's TYPE_INFO and value, as the text PostgreSQL will read (Nothing = NULL).
    Private Shared Function ReadParamValue(m As Byte(), ByRef p As Integer) As String
        Dim inv = CultureInfo.InvariantCulture
        Dim type = m(p)
        p += 1
        Select Case type
            Case &H26, &H6D, &H68, &H6F           ' INTN, FLTN, BITN, DATETIMEN
                p += 1                            ' max length
                Dim len = m(p)
                p += 1
                Dim at = p
                p += len
                If len = 0 Then Return Nothing
                Select Case type
                    Case &H26
                        Select Case len
                            Case 1 : Return m(at).ToString(inv)
                            Case 2 : Return BitConverter.ToInt16(m, at).ToString(inv)
                            Case 4 : Return BitConverter.ToInt32(m, at).ToString(inv)
                            Case Else : Return BitConverter.ToInt64(m, at).ToString(inv)
                        End Select
                    Case &H6D
                        If len = 4 Then Return BitConverter.ToSingle(m, at).ToString("R", inv)
                        Return BitConverter.ToDouble(m, at).ToString("R", inv)
                    Case &H68
                        Return If(m(at) <> 0, "1", "0")
                    Case Else
                        Dim d As Date
                        If len = 4 Then
                            d = New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, at)).AddMinutes(BitConverter.ToUInt16(m, at + 2))
                        Else
                            d = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(BitConverter.ToUInt32(m, at + 4) / 0.3)
                        End If
                        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
                End Select
            Case &H6A, &H6C                       ' DECIMALN, NUMERICN
                Dim scale = m(p + 2)
                p += 3
                Dim len = m(p)
                p += 1
                If len = 0 Then Return Nothing
                Dim mag(len - 1) As Byte          ' little-endian magnitude plus a zero sign byte
                Array.Copy(m, p + 1, mag, 0, len - 1)
                Dim positive = m(p) = 1
                p += len
                Dim digits = New BigInteger(mag).ToString(inv).PadLeft(scale + 1, "0"c)
                If scale > 0 Then digits = digits.Insert(digits.Length - scale, ".")
                Return If(positive, "", "-") & digits
            Case &HE7, &HEF, &HA7, &HAF           ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim maxLen = BitConverter.ToUInt16(m, p)
                p += 2 + 5                        ' max length, collation
                Dim enc = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1)
                If maxLen = &HFFFF Then           ' PLP: total length, chunks, zero terminator
                    Dim total = BitConverter.ToUInt64(m, p)
                    p += 8
                    If total = ULong.MaxValue Then Return Nothing
                    Dim ms As New MemoryStream()
                    Do
                        Dim chunk = BitConverter.ToInt32(m, p)
                        p += 4
                        If chunk = 0 Then Exit Do
                        ms.Write(m, p, chunk)
                        p += chunk
                    Loop
                    Return enc.GetString(ms.ToArray())
                End If
                Dim n = BitConverter.ToUInt16(m, p)
                p += 2
                If n = &HFFFF Then Return Nothing
                p += n
                Return enc.GetString(m, p - n, n)
            Case Else
                ' Parameter types such as uniqueidentifier, varbinary, datetime2 or money fail
                ' here, while SQL Server accepts them as RPC parameters.
                Throw New InvalidOperationException("Parameter type 0x" & type.ToString("X2") & " is not supported by the stand-in")
        End Select
    End Function

    ' Reads a whole result set. Text stands for every type without a closer TDS type.
    Private Shared Function ReadResult(rdr As NpgsqlDataReader) As ResultSet
        Dim rs As New ResultSet()
        For i = 0 To rdr.FieldCount - 1
            rs.Names.Add(rdr.GetName(i))
            Dim pgType = rdr.GetDataTypeName(i)
            rs.PgTypes.Add(pgType)
            Dim kind = ColKind.Text
            If pgType <> "void" Then
                Dim t = rdr.GetFieldType(i)
                If t Is GetType(Short) Then
                    kind = ColKind.Int16
                ElseIf t Is GetType(Integer) Then
                    kind = ColKind.Int32
                ElseIf t Is GetType(Long) Then
                    kind = ColKind.Int64
                ElseIf t Is GetType(Decimal) Then
                    kind = ColKind.Dec
                ElseIf t Is GetType(Double) Then
                    kind = ColKind.Dbl
                ElseIf t Is GetType(Single) Then
                    kind = ColKind.Sng
                ElseIf t Is GetType(Boolean) Then
                    kind = ColKind.Bool
                ElseIf t Is GetType(DateTime) OrElse t Is GetType(DateOnly) Then
                    kind = ColKind.DateTime
                End If
            End If
            rs.Kinds.Add(kind)
            rs.Scales.Add(0)
        Next
        While rdr.Read()
            Dim row(rdr.FieldCount - 1) As Object
            For i = 0 To row.Length - 1
                If rs.PgTypes(i) = "void" OrElse rdr.IsDBNull(i) Then Continue For
                Select Case rs.Kinds(i)
                    Case ColKind.Text
                        Dim v = rdr.GetValue(i)
                        row(i) = If(TypeOf v Is String, CStr(v), Convert.ToString(v, CultureInfo.InvariantCulture))
                    Case ColKind.Dec
                        Dim d = rdr.GetDecimal(i)
                        row(i) = d
                        rs.Scales(i) = Math.Max(rs.Scales(i), (Decimal.GetBits(d)(3) >> 16) And &HFF)
                    Case ColKind.DateTime
                        row(i) = rdr.GetDateTime(i)
                    Case Else
                        row(i) = rdr.GetValue(i)
                End Select
            Next
            rs.Rows.Add(row)
        End While
        Return rs
    End Function

    ' A PostgreSQL error as a SQL Server error of class 16 (SqlClient throws SqlException).
    Private Shared Sub Report(tw As TokenWriter, ex As Exception, proc As String, sql As String)
        Dim msg = ex.Message
        Dim pex = TryCast(ex, PostgresException)
        If pex IsNot Nothing Then
            msg = pex.MessageText
            If Not String.IsNullOrEmpty(pex.Detail) Then msg &= " (" & pex.Detail & ")"
        End If
        Console.Error.WriteLine("TdsServer: " & msg & " -- in: " & If(sql.Length > 300, sql.Substring(0, 300) & "...", sql))
        tw.ErrorToken(50000, 16, msg, proc)
    End Sub
End Class
