' Part of the stand-in for SQL Server (see Program.vb): one client connection, spoken in TDS 7.4.
Imports System.IO
Imports System.Net.Sockets
Imports Npgsql
Imports NpgsqlTypes

Public Class TdsSession
    ' Collation zh-TW (LCID 0x0404): the client sends varchar in code page 950.
    Private Shared ReadOnly Collation As Byte() = {&H4, &H4, 0, 0, 0}
    Private Shared ReadOnly VarCharEncoding As Encoding = GetBig5()
    Private Const PacketSize As Integer = 4096

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private pg As NpgsqlConnection
    Private packetId As Byte = 1

    Private Shared Function GetBig5() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(950)
    End Function

    Public Sub New(ByVal client As TcpClient)
        Me.client = client
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim data As Byte() = ReadMessage(type)
                If data Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreLoginResponse())
                    Case &H10 : Send(LoginResponse())
                    Case &H1
                        Dim skip As Integer = BitConverter.ToInt32(data, 0)
                        ' A SQL batch body opens with a 32-bit length of its headers section; the
                        ' query text is the UTF-16 that follows it.
                        Send(Execute(Encoding.Unicode.GetString(data, skip, data.Length - skip), New List(Of NpgsqlParameter), False))
                    Case &H3 : Send(ExecuteRpc(data))
                    ' 0x20 in the DONE status is the attention acknowledgement.
                    Case &H6 : Send(Done(&HFD, &H20, 0, 0))
                    Case Else : Send(Done(&HFD, 0, 0, 0))
                End Select
            Loop
        Catch ex As IOException
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

#Region "Packets"
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return ms.ToArray()
    End Function

    Private Function ReadFull(ByVal buffer As Byte()) As Boolean
        Dim got As Integer = 0
        While got < buffer.Length
            Dim n As Integer = stream.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Sub Send(ByVal payload As Byte())
        Dim pos As Integer = 0
        Do
            Dim n As Integer = Math.Min(PacketSize - 8, payload.Length - pos)
            Dim last As Boolean = pos + n >= payload.Length
            Dim total As Integer = n + 8
            stream.Write({&H4, CByte(If(last, 1, 0)), CByte(total >> 8), CByte(total And &HFF), 0, 0, packetId, 0}, 0, 8)
            stream.Write(payload, pos, n)
            packetId = CByte((packetId + 1) Mod 256)
            pos += n
        Loop Until pos >= payload.Length
        stream.Flush()
    End Sub
#End Region

#Region "Tokens"
    Private Shared Function BVarChar(ByVal s As String) As Byte()
        Dim b As Byte() = Encoding.Unicode.GetBytes(s)
        Return New Byte() {CByte(s.Length)}.Concat(b).ToArray()
    End Function

    Private Shared Function Token(ByVal type As Byte, ByVal body As Byte()) As Byte()
        Return New Byte() {type}.Concat(BitConverter.GetBytes(CUShort(body.Length))).Concat(body).ToArray()
    End Function

    Private Shared Function Done(ByVal type As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long) As Byte()
        Return New Byte() {type}.Concat(BitConverter.GetBytes(CUShort(status))).Concat(BitConverter.GetBytes(CUShort(curCmd))).Concat(BitConverter.GetBytes(count)).ToArray()
    End Function

    Private Shared Function PreLoginResponse() As Byte()
        ' VERSION 15.0.2000, ENCRYPTION not supported, INSTOPT, MARS off.
        Dim options As Byte()() = {New Byte() {15, 0, &H7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim ids As Byte() = {0, 1, 2, 4}
        Dim head As New List(Of Byte)
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            head.AddRange({ids(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next
        head.Add(&HFF)
        Return head.Concat(options.SelectMany(Function(o) o)).ToArray()
    End Function

    ''' <summary>
    ''' This stub never reads the login packet, so it accepts any user name and password and always
    ''' opens the PostgreSQL connection, unlike SQL Server, which authenticates the login and
    ''' refuses bad credentials.
    ''' </summary>
    Private Function LoginResponse() As Byte()
        pg = New NpgsqlConnection(Program.PgConnectionString)
        pg.Open()
        Dim ms As New MemoryStream
        Dim envs As Byte()() = {
            New Byte() {1}.Concat(BVarChar("TelreLio")).Concat(BVarChar("master")).ToArray(),
            New Byte() {7, 5}.Concat(Collation).Concat({CByte(0)}).ToArray(),
            New Byte() {4}.Concat(BVarChar(PacketSize.ToString())).Concat(BVarChar(PacketSize.ToString())).ToArray()}
        For Each env As Byte() In envs
            ms.Write(Token(&HE3, env))
        Next
        ms.Write(Token(&HAD, New Byte() {1, &H74, 0, 0, &H4}.Concat(BVarChar("Microsoft SQL Server")).Concat({CByte(15), CByte(0), CByte(7), CByte(&HD0)}).ToArray()))
        ms.Write(Done(&HFD, 0, 0, 0))
        Return ms.ToArray()
    End Function

    Private Shared Function ErrorToken(ByVal message As String) As Byte()
        Dim msg As Byte() = Encoding.Unicode.GetBytes(message)
        ' Every failure here is reported as error 50000, state 1, class 16, whatever went wrong,
        ' unlike SQL Server, which reports the error's own number, state and severity.
        Dim body As Byte() = BitConverter.GetBytes(50000).Concat({CByte(1), CByte(16)}) _
            .Concat(BitConverter.GetBytes(CUShort(message.Length))).Concat(msg) _
            .Concat(BVarChar("standin")).Concat(BVarChar("")).Concat(BitConverter.GetBytes(1)).ToArray()
        Return Token(&HAA, body)
    End Function
#End Region

#Region "Requests"
    ''' <summary>An RPC of sp_executesql: the statement, its declarations, then its typed parameters.</summary>
    Private Function ExecuteRpc(ByVal data As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(data))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLen As UShort = r.ReadUInt16()
        ' The procedure name or id is skipped unread, so any RPC is run as sp_executesql, unlike
        ' SQL Server, which runs the procedure it is asked for.
        If nameLen = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLen * 2)
        r.ReadUInt16()
        Dim values As New List(Of NpgsqlParameter)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            values.Add(ReadValue(r, name))
        End While
        Return Execute(CStr(values(0).Value), values.Skip(2).ToList(), True)
    End Function

    Private Shared Function ReadValue(ByVal r As BinaryReader, ByVal name As String) As NpgsqlParameter
        Dim type As Byte = r.ReadByte()
        Dim p As New NpgsqlParameter With {.ParameterName = name.TrimStart("@"c), .Value = DBNull.Value}
        Dim len As Integer
        Select Case type
            Case &H26, &H30, &H34, &H38, &H7F ' INTN and the fixed integers
                len = If(type = &H26, r.ReadByte(), If(type = &H30, 1, If(type = &H34, 2, If(type = &H38, 4, 8))))
                p.NpgsqlDbType = If(len = 8, NpgsqlDbType.Bigint, If(len = 4, NpgsqlDbType.Integer, NpgsqlDbType.Smallint))
                If type = &H26 Then len = r.ReadByte()
                Select Case len
                    Case 1 : p.Value = CShort(r.ReadByte())
                    Case 2 : p.Value = r.ReadInt16()
                    Case 4 : p.Value = r.ReadInt32()
                    Case 8 : p.Value = r.ReadInt64()
                End Select
            Case &H68, &H32 ' BITN, BIT
                If type = &H68 Then r.ReadByte() : len = r.ReadByte() Else len = 1
                p.NpgsqlDbType = NpgsqlDbType.Boolean
                If len = 1 Then p.Value = r.ReadByte() <> 0
            Case &H6D, &H3E ' FLTN, FLT8
                If type = &H6D Then r.ReadByte() : len = r.ReadByte() Else len = 8
                p.NpgsqlDbType = NpgsqlDbType.Double
                If len = 4 Then p.Value = CDbl(r.ReadSingle())
                If len = 8 Then p.Value = r.ReadDouble()
            Case &H6F, &H3D ' DATETIMEN, DATETIME
                If type = &H6F Then r.ReadByte() : len = r.ReadByte() Else len = 8
                p.NpgsqlDbType = NpgsqlDbType.Timestamp
                If len = 4 Then p.Value = New Date(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                If len = 8 Then p.Value = New Date(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                len = r.ReadByte()
                p.NpgsqlDbType = NpgsqlDbType.Numeric
                If len > 0 Then
                    Dim positive As Boolean = r.ReadByte() = 1
                    Dim mag As Byte() = r.ReadBytes(len - 1).Concat(New Byte(15) {}).Take(12).ToArray()
                    p.Value = New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), Not positive, scale)
                End If
            Case &HA7, &HAF, &HE7, &HEF ' BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
                Dim maxLen As UShort = r.ReadUInt16()
                r.ReadBytes(5)
                p.NpgsqlDbType = NpgsqlDbType.Text
                Dim bytes As Byte() = If(maxLen = &HFFFF, ReadPlp(r), ReadUShortBytes(r))
                If bytes IsNot Nothing Then p.Value = If(type >= &HE7, Encoding.Unicode, VarCharEncoding).GetString(bytes)
            Case &H63, &H23 ' NTEXT, TEXT
                r.ReadInt32()
                r.ReadBytes(5)
                p.NpgsqlDbType = NpgsqlDbType.Text
                len = r.ReadInt32()
                If len >= 0 Then p.Value = If(type = &H63, Encoding.Unicode, VarCharEncoding).GetString(r.ReadBytes(len))
            Case Else
                ' IOException is caught in Run, so an unsupported parameter type ends the whole
                ' connection in this stub, unlike SQL Server, which accepts types such as
                ' varbinary and uniqueidentifier.
                Throw New IOException("parameter type " & type & " is not supported")
        End Select
        Return p
    End Function

    Private Shared Function ReadUShortBytes(ByVal r As BinaryReader) As Byte()
        Dim len As UShort = r.ReadUInt16()
        Return If(len = &HFFFF, Nothing, r.ReadBytes(len))
    End Function

    Private Shared Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Exit Do
            ms.Write(r.ReadBytes(chunk))
        Loop
        Return ms.ToArray()
    End Function

    Public Shared Function MakeCommand(ByVal sql As String, ByVal parameters As List(Of NpgsqlParameter), ByVal conn As NpgsqlConnection) As NpgsqlCommand
        For Each pair In SqlRewriter.Spellings(sql)
            Program.KnownNames.TryAdd(pair.Key, pair.Value)
        Next
        Dim cmd As New NpgsqlCommand(SqlRewriter.Rewrite(sql), conn)
        cmd.Parameters.AddRange(parameters.ToArray())
        Return cmd
    End Function

    ''' <summary>Runs the SQL on PostgreSQL and answers with its result sets, or with an ERROR token.</summary>
    Private Function Execute(ByVal sql As String, ByVal parameters As List(Of NpgsqlParameter), ByVal isRpc As Boolean) As Byte()
        Dim results As New List(Of Tuple(Of Byte(), Integer, Integer))
        Dim spelled As Dictionary(Of String, String) = SqlRewriter.Spellings(sql)
        Try
            Using cmd As NpgsqlCommand = MakeCommand(sql, parameters, pg)
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            Dim count As Integer
                            Dim rows As Byte() = ResultSet(reader, spelled, count)
                            results.Add(Tuple.Create(rows, &HC1, count))
                        Else
                            results.Add(Tuple.Create(New Byte() {}, 0, Math.Max(reader.RecordsAffected, 0)))
                        End If
                    Loop While reader.NextResult()
                End Using
            End Using
            ' Each statement ends in a DONE (DONEINPROC in an RPC); all but the last say more follows.
            Dim ms As New MemoryStream
            For i As Integer = 0 To results.Count - 1
                ms.Write(results(i).Item1)
                ms.Write(Done(If(isRpc, &HFF, &HFD), &H10 Or If(i < results.Count - 1 OrElse isRpc, 1, 0), results(i).Item2, results(i).Item3))
            Next
            If isRpc Then
                ms.Write({&H79, 0, 0, 0, 0})
                ms.Write(Done(&HFE, 0, 0, 0))
            End If
            Return ms.ToArray()
        Catch ex As Exception
            Dim message As String = If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message)
            Console.Error.WriteLine("error: " & message)
            Return ErrorToken(message).Concat(Done(If(isRpc, &HFE, &HFD), 2, 0, 0)).ToArray()
        End Try
    End Function
#End Region

#Region "Result sets"
    Private Shared Function ResultSet(ByVal reader As NpgsqlDataReader, ByVal spelled As Dictionary(Of String, String), ByRef count As Integer) As Byte()
        Dim n As Integer = reader.FieldCount
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(n - 1) As Object
            For i As Integer = 0 To n - 1
                values(i) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
            Next
            rows.Add(values)
        End While
        count = rows.Count
        Dim ms As New MemoryStream
        ms.Write({&H81, CByte(n And &HFF), CByte(n >> 8)})
        Dim kinds(n - 1) As Char
        Dim scales(n - 1) As Integer
        Dim plp(n - 1) As Boolean
        For i As Integer = 0 To n - 1
            Dim t As Type = reader.GetFieldType(i)
            ms.Write({0, 0, 0, 0, 1, 0})
            Dim col As Integer = i
            If t Is GetType(Short) OrElse t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Byte) Then
                kinds(i) = "i"c
                scales(i) = If(t Is GetType(Long), 8, If(t Is GetType(Integer), 4, 2))
                ms.Write({&H26, CByte(scales(i))})
            ElseIf t Is GetType(Decimal) Then
                kinds(i) = "d"c
                scales(i) = rows.Where(Function(v) v(col) IsNot Nothing).Select(Function(v) (Decimal.GetBits(CDec(v(col)))(3) >> 16) And &HFF).DefaultIfEmpty(0).Max()
                ' Precision is always sent as 38, unlike SQL Server, which reports the column's
                ' declared precision.
                ms.Write({&H6A, 17, 38, CByte(scales(i))})
            ElseIf t Is GetType(Double) OrElse t Is GetType(Single) Then
                kinds(i) = "f"c
                ms.Write({&H6D, 8})
            ElseIf t Is GetType(Date) Then
                kinds(i) = "t"c
                ms.Write({&H6F, 8})
            ElseIf t Is GetType(Boolean) Then
                kinds(i) = "b"c
                ms.Write({&H68, 1})
            Else
                kinds(i) = "s"c
                plp(i) = rows.Any(Function(v) v(col) IsNot Nothing AndAlso Text(v(col)).Length > 4000)
                ms.Write(If(plp(i), New Byte() {&HE7, &HFF, &HFF}, New Byte() {&HE7, &H40, &H1F}))
                ms.Write(Collation)
            End If
            ms.Write(BVarChar(ColumnName(reader.GetName(i), spelled)))
        Next
        For Each values As Object() In rows
            ms.WriteByte(&HD1)
            For i As Integer = 0 To n - 1
                WriteValue(ms, kinds(i), scales(i), plp(i), values(i))
            Next
        Next
        Return ms.ToArray()
    End Function

    Private Shared Function Text(ByVal v As Object) As String
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub WriteValue(ByVal ms As MemoryStream, ByVal kind As Char, ByVal scale As Integer, ByVal plp As Boolean, ByVal v As Object)
        Select Case kind
            Case "i"c
                If v Is Nothing Then ms.WriteByte(0) : Return
                ms.WriteByte(CByte(scale))
                ms.Write(BitConverter.GetBytes(CLng(v)), 0, scale)
            Case "d"c
                If v Is Nothing Then ms.WriteByte(0) : Return
                Dim d As Decimal = CDec(v)
                Dim mantissa As Decimal = Math.Abs(d)
                For k As Integer = 1 To scale
                    mantissa *= 10D
                Next
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(mantissa))
                ms.Write({17, CByte(If(d < 0, 0, 1))})
                For k As Integer = 0 To 2
                    ms.Write(BitConverter.GetBytes(bits(k)))
                Next
                ms.Write(BitConverter.GetBytes(0))
            Case "f"c
                If v Is Nothing Then ms.WriteByte(0) : Return
                ms.WriteByte(8)
                ms.Write(BitConverter.GetBytes(CDbl(v)))
            Case "t"c
                If v Is Nothing Then ms.WriteByte(0) : Return
                Dim t As Date = CDate(v)
                ms.WriteByte(8)
                ms.Write(BitConverter.GetBytes((t.Date - New Date(1900, 1, 1)).Days))
                ms.Write(BitConverter.GetBytes(CUInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))))
            Case "b"c
                If v Is Nothing Then ms.WriteByte(0) : Return
                ms.Write({1, CByte(If(CBool(v), 1, 0))})
            Case Else
                Dim bytes As Byte() = If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(Text(v)))
                If plp Then
                    If bytes Is Nothing Then ms.Write(BitConverter.GetBytes(UInt64.MaxValue)) : Return
                    ms.Write(BitConverter.GetBytes(CULng(bytes.Length)))
                    If bytes.Length > 0 Then ms.Write(BitConverter.GetBytes(bytes.Length)) : ms.Write(bytes)
                    ms.Write(BitConverter.GetBytes(0))
                Else
                    If bytes Is Nothing Then ms.Write({&HFF, &HFF}) : Return
                    ms.Write(BitConverter.GetBytes(CUShort(bytes.Length)))
                    ms.Write(bytes)
                End If
        End Select
    End Sub

    ''' <summary>PostgreSQL folds unquoted names to lower case; give them back the SQL's spelling.</summary>
    Private Shared Function ColumnName(ByVal name As String, ByVal spelled As Dictionary(Of String, String)) As String
        Dim found As String = Nothing
        If spelled.TryGetValue(name, found) OrElse Program.KnownNames.TryGetValue(name, found) Then Return found
        Return name
    End Function
#End Region
End Class
