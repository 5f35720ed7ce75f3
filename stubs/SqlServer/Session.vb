' Stands in for Microsoft SQL Server: one client connection of the small TDS server (public spec
' MS-TDS, TDS 7.4 as Mono's System.Data.SqlClient speaks it): PRELOGIN (no encryption), LOGIN7,
' SQL batches, RPC (sp_executesql or a procedure), attention. Statements run on SQLite.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class Session
    <ThreadStatic> Public Shared Current As Session
    Public User As String = "dbo"
    Public LastError As String = ""
    ReadOnly Client As TcpClient
    ReadOnly Srv As SqlServer
    Dim Out As MemoryStream, W As BinaryWriter
    Dim LastDone As Long
    Dim FmtOnly As Boolean
    Dim Depth As Integer
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}
    Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Sub New(Client As TcpClient, Srv As SqlServer)
        Me.Client = Client
        Me.Srv = Srv
        Begin()
    End Sub

    Sub Begin()
        Out = New MemoryStream
        W = New BinaryWriter(Out)
        LastDone = -1
        Depth = 0
    End Sub

    ' Runs a script (schema) without a client.
    Public Sub Run(Script As String)
        Current = Me
        SyncLock Srv
            Batch(Script, New Dictionary(Of String, Object))
        End SyncLock
    End Sub

    Public Sub Serve()
        Current = Me
        Dim Net = Client.GetStream()
        Try
            Do
                ' A message is the packets up to the end-of-message bit; the reset bit of a pooled
                ' connection (sp_reset_connection) needs nothing here.
                Dim Type As Byte, Msg As New MemoryStream
                Do
                    Dim H = ReadN(Net, 8)
                    If H Is Nothing Then Exit Try
                    Type = H(0)
                    Dim D = ReadN(Net, H(2) * 256 + H(3) - 8)
                    If D Is Nothing Then Exit Try
                    Msg.Write(D, 0, D.Length)
                    If (H(1) And 1) = 1 Then Exit Do
                Loop
                Dim Data = Msg.ToArray
                Begin()
                Select Case Type
                    Case &H12 ' PRELOGIN: version, encryption not supported, no instance, no MARS
                        W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10 ' LOGIN7
                        Login(Data)
                    Case 1 ' SQL batch, after its ALL_HEADERS
                        ' Requests from all connections run one at a time under the lock on Srv,
                        ' while SQL Server runs sessions concurrently.
                        SyncLock Srv
                            Dim Skip = BitConverter.ToInt32(Data, 0)
                            Batch(Encoding.Unicode.GetString(Data, Skip, Data.Length - Skip), New Dictionary(Of String, Object))
                        End SyncLock
                    Case 3 ' RPC
                        SyncLock Srv
                            Try
                                Rpc(Data)
                            Catch Ex As Exception
                                Begin()
                                Fail(Ex.Message)
                            End Try
                        End SyncLock
                    Case 6 ' attention: the answer was already sent whole, so only acknowledged
                        Done(&HFD, &H20, 0, 0)
                End Select
                If LastDone < 0 And Type <> &H12 Then Done(&HFD, 0, 0, 0)
                If LastDone >= 0 Then Out.GetBuffer()(LastDone) = Out.GetBuffer()(LastDone) And &HFE
                Send(Net, Out.ToArray)
            Loop
        Catch
        End Try
        Client.Close()
    End Sub

    Shared Function ReadN(Net As NetworkStream, N As Integer) As Byte()
        Dim B(N - 1) As Byte, P = 0
        While P < N
            Dim R = Net.Read(B, P, N - P)
            If R <= 0 Then Return Nothing
            P += R
        End While
        Return B
    End Function

    ' Tabular result packets of 4096 bytes at most.
    Shared Sub Send(Net As NetworkStream, Data As Byte())
        Dim Pos = 0, Id = 1
        Do
            Dim N = Math.Min(4088, Data.Length - Pos)
            Dim Last = Pos + N >= Data.Length
            Net.Write(New Byte() {4, If(Last, 1, 0), (N + 8) >> 8, (N + 8) And 255, 0, 0, Id Mod 256, 0}, 0, 8)
            Net.Write(Data, Pos, N)
            Pos += N
            Id += 1
        Loop Until Pos >= Data.Length
    End Sub

    Shared Sub BVar(X As BinaryWriter, S As String)
        If S.Length > 128 Then S = S.Substring(0, 128)
        X.Write(CByte(S.Length))
        X.Write(Encoding.Unicode.GetBytes(S))
    End Sub

    ' A token with a USHORT length before its body.
    Sub Token(Type As Byte, Body As Action(Of BinaryWriter))
        Dim M As New MemoryStream
        Body(New BinaryWriter(M))
        W.Write(Type)
        W.Write(CUShort(M.Length))
        W.Write(M.ToArray)
    End Sub

    ' DONE (FD), DONEPROC (FE), DONEINPROC (FF); the MORE bit of the last one is cleared at the end.
    Sub Done(Type As Byte, Status As Integer, CurCmd As Integer, Count As Long)
        W.Write(Type)
        LastDone = Out.Position
        W.Write(CUShort(Status Or 1))
        W.Write(CUShort(CurCmd))
        W.Write(Count)
    End Sub

    Function DoneType() As Byte
        Return If(Depth > 0, &HFF, &HFD)
    End Function

    ' ERROR token (number 50000, state 1, class 16, message, server, procedure, line), then DONE.
    Sub Fail(Msg As String)
        LastError = Msg
        If Msg.Length > 4000 Then Msg = Msg.Substring(0, 4000)
        Token(&HAA, Sub(X)
                        X.Write(50000)
                        X.Write(CByte(1))
                        X.Write(CByte(16))
                        X.Write(CUShort(Msg.Length))
                        X.Write(Encoding.Unicode.GetBytes(Msg))
                        BVar(X, "SqlServer")
                        BVar(X, "")
                        X.Write(1)
                    End Sub)
        Done(DoneType, 2, 0, 0)
    End Sub

    Sub Login(D As Byte())
        Dim Str = Function(P As Integer) Encoding.Unicode.GetString(D, BitConverter.ToUInt16(D, P), BitConverter.ToUInt16(D, P + 2) * 2)
        ' No password is read or checked, so any login succeeds, whereas SQL Server authenticates
        ' it.
        User = Str(40)
        If User = "" Or User.ToLower = "sa" Then User = "dbo"
        Dim Db = Str(68)
        Token(&HE3, Sub(X)
                        X.Write(CByte(1))
                        BVar(X, Db)
                        BVar(X, "master")
                    End Sub)
        Token(&HE3, Sub(X)
                        X.Write(CByte(7))
                        X.Write(CByte(5))
                        X.Write(Collation)
                        X.Write(CByte(0))
                    End Sub)
        Token(&HAD, Sub(X)
                        X.Write(CByte(1))
                        X.Write(New Byte() {&H74, 0, 0, 4})
                        BVar(X, "Microsoft SQL Server")
                        X.Write(New Byte() {15, 0, 7, &HD0})
                    End Sub)
        ' The packet size is announced as 4096 whatever the client asked for in LOGIN7, matching
        ' the size Send cuts packets to.
        Token(&HE3, Sub(X)
                        X.Write(CByte(4))
                        BVar(X, "4096")
                        BVar(X, "4096")
                    End Sub)
        Done(&HFD, 0, 0, 0)
    End Sub

    ' RPC: sp_executesql (statement, declarations, parameters) or a procedure by name.
    Sub Rpc(D As Byte())
        Dim R As New BinaryReader(New MemoryStream(D))
        R.ReadBytes(R.ReadInt32() - 4)
        Dim NameLen = R.ReadUInt16(), Name As String
        ' Only procedure id 10 (sp_executesql) is known. Any other id leaves an empty name, which
        ' then fails as a stored procedure that cannot be found.
        If NameLen = &HFFFF Then Name = If(R.ReadUInt16() = 10, "sp_executesql", "") Else Name = Encoding.Unicode.GetString(R.ReadBytes(NameLen * 2))
        R.ReadUInt16()
        Dim Names As New List(Of String), Values As New List(Of Object)
        While R.BaseStream.Position < R.BaseStream.Length
            Names.Add(Encoding.Unicode.GetString(R.ReadBytes(R.ReadByte() * 2)))
            ' The status byte is skipped, so OUTPUT parameters are never sent back, unlike SQL
            ' Server's RETURNVALUE tokens.
            R.ReadByte()
            Values.Add(ReadValue(R))
        End While
        ' SET options inside the call end with it, as in SQL Server.
        Dim Saved = FmtOnly
        Depth = 1
        If Name.ToLower = "sp_executesql" Then
            Dim P As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i = 2 To Names.Count - 1
                P(Names(i)) = Values(i)
            Next
            Batch(Values(0), P)
        Else
            Exec(Regex.Replace(Name, "^(\[?dbo\]?\.)?\[?(\w+)\]?$", "$2", Opt), Names, Values)
        End If
        Depth = 0
        FmtOnly = Saved
        ' The return status is always 0, whatever the procedure returned.
        W.Write(CByte(&H79))
        W.Write(0)
        Done(&HFE, 0, 0, 0)
    End Sub

    ' TYPE_INFO and value of an RPC parameter.
    Shared Function ReadValue(R As BinaryReader) As Object
        Dim T = R.ReadByte()
        Select Case T
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24 ' INTN BITN FLTN DATETIMN MONEYN GUID
                R.ReadByte()
                Dim L = R.ReadByte()
                If L = 0 Then Return DBNull.Value
                Dim B = R.ReadBytes(L)
                Select Case T
                    Case &H26 : Return If(L = 1, CLng(B(0)), If(L = 2, BitConverter.ToInt16(B, 0), If(L = 4, BitConverter.ToInt32(B, 0), BitConverter.ToInt64(B, 0))))
                    Case &H68 : Return B(0) <> 0
                    Case &H6D : Return If(L = 4, BitConverter.ToSingle(B, 0), BitConverter.ToDouble(B, 0))
                    Case &H6F
                        If L = 4 Then Return #1/1/1900#.AddDays(BitConverter.ToUInt16(B, 0)).AddMinutes(BitConverter.ToUInt16(B, 2))
                        Return #1/1/1900#.AddDays(BitConverter.ToInt32(B, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(B, 4) / 0.3))
                    Case &H6E : Return If(L = 4, BitConverter.ToInt32(B, 0), (CLng(BitConverter.ToInt32(B, 0)) << 32) Or BitConverter.ToUInt32(B, 4)) / 10000D
                    Case Else : Return New Guid(B)
                End Select
            Case &H6A, &H6C ' DECIMALN NUMERICN
                R.ReadBytes(2)
                Dim Scale = R.ReadByte(), L = R.ReadByte()
                If L = 0 Then Return DBNull.Value
                Dim Sign = R.ReadByte(), B(15) As Byte
                R.Read(B, 0, L - 1)
                Return New Decimal(BitConverter.ToInt32(B, 0), BitConverter.ToInt32(B, 4), BitConverter.ToInt32(B, 8), Sign = 0, Scale)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' N/VARCHAR N/CHAR VARBINARY BINARY
                Dim Max = R.ReadUInt16(), Bin = T = &HA5 Or T = &HAD
                If Not Bin Then R.ReadBytes(5)
                Dim B As Byte() = Nothing
                If Max = &HFFFF Then
                    If R.ReadUInt64() <> ULong.MaxValue Then
                        Dim M As New MemoryStream
                        Do
                            Dim L = R.ReadInt32()
                            If L = 0 Then Exit Do
                            M.Write(R.ReadBytes(L), 0, L)
                        Loop
                        B = M.ToArray
                    End If
                Else
                    Dim L = R.ReadUInt16()
                    If L <> &HFFFF Then B = R.ReadBytes(L)
                End If
                If B Is Nothing Then Return DBNull.Value
                If Bin Then Return B
                Return If(T = &HE7 Or T = &HEF, Encoding.Unicode.GetString(B), Encoding.GetEncoding(28591).GetString(B))
        End Select
        ' TDS types not listed above, such as date, time, datetime2, datetimeoffset or
        ' table-valued parameters, are refused here, and that fails the whole RPC.
        Throw New NotSupportedException("TDS type " & T)
    End Function

    ' Runs T-SQL: batches split by GO, statements by ";" (and before SET FMTONLY / NO_BROWSETABLE
    ' that SqlClient appends); CREATE PROCEDURE / FUNCTION are kept in _routines.
    Function Batch(Text As String, P As Dictionary(Of String, Object)) As Boolean
        Dim Lits As New List(Of String), Ok = True
        ' GO is split out here by the server itself; SQL Server does not accept GO, which only
        ' client tools such as sqlcmd treat as a batch separator.
        For Each Part In Regex.Split(SqlServer.Mask(Text, Lits), "^\s*GO\s*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Dim M = Regex.Match(Part, "^\s*CREATE\s+(PROC|PROCEDURE|FUNCTION)\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*?)\bAS\b(.*)$", Opt)
            If M.Success Then
                Dim Kind = If(M.Groups(1).Value.ToUpper = "FUNCTION", "FN", "P")
                Dim Pars = String.Join(",", Regex.Matches(Regex.Replace(M.Groups(3).Value, "\bRETURNS\b.*", "", Opt), "@\w+").Cast(Of Match).Select(Function(X) X.Value))
                Dim Body = M.Groups(4).Value
                If Regex.IsMatch(Body, "^\s*BEGIN\b", Opt) Then Body = Regex.Replace(Regex.Replace(Body, "^\s*BEGIN\b", "", Opt), "\bEND\s*;?\s*$", "", Opt)
                If Kind = "FN" Then Body = Regex.Replace(Regex.Replace(Body, "^\s*RETURN\b", "", Opt), ";\s*$", "")
                Body = SqlServer.Unmask(Body, Lits)
                Srv.Routines(M.Groups(2).Value) = {Kind, Pars, Body}
                Using Cmd As New SqliteCommand("INSERT OR REPLACE INTO _routines VALUES (@n, @k, @p, @b)", Srv.Db)
                    Cmd.Parameters.AddWithValue("@n", M.Groups(2).Value)
                    Cmd.Parameters.AddWithValue("@k", Kind)
                    Cmd.Parameters.AddWithValue("@p", Pars)
                    Cmd.Parameters.AddWithValue("@b", Body)
                    Cmd.ExecuteNonQuery()
                End Using
                Done(DoneType, 0, 0, 0)
                Continue For
            End If
            ' After a failure only SET statements still run (SqlClient's SET FMTONLY OFF).
            For Each S In Regex.Split(Part, ";|(?=\bSET\s+(?:FMTONLY|NO_BROWSETABLE)\b)", RegexOptions.IgnoreCase)
                If S.Trim <> "" And (Ok Or Regex.IsMatch(S, "^\s*SET\b", Opt)) Then Ok = Statement(S.Trim, Lits, P) And Ok
            Next
        Next
        Return Ok
    End Function

    Function Statement(S As String, Lits As List(Of String), P As Dictionary(Of String, Object)) As Boolean
        Dim M = Regex.Match(S, "^SET\s+(\w+)\s*(\w*)", Opt)
        If M.Success Then
            ' FMTONLY is the only SET option acted on; any other SET is accepted and ignored.
            If M.Groups(1).Value.ToUpper = "FMTONLY" Then FmtOnly = M.Groups(2).Value.ToUpper = "ON"
            Return True
        End If
        Try
            M = Regex.Match(S, "^EXEC(?:UTE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*)$", Opt)
            If M.Success Then
                Dim Names As New List(Of String), Values As New List(Of Object)
                If M.Groups(2).Value.Trim <> "" Then
                    For Each A In SqlServer.SplitTop(M.Groups(2).Value)
                        Dim N = Regex.Match(A, "^\s*(@\w+)\s*=(.*)$", Opt)
                        Names.Add(If(N.Success, N.Groups(1).Value, ""))
                        Values.Add(Scalar("SELECT " & If(N.Success, N.Groups(2).Value, A), Lits, P))
                    Next
                End If
                Return Exec(M.Groups(1).Value, Names, Values)
            End If
            If FmtOnly And Not Regex.IsMatch(S, "^(SELECT|WITH)\b", Opt) Then Return True
            Dim Hints = SqlServer.Hints(S)
            Using Cmd = Prepare(S, Lits, P), Rd = Cmd.ExecuteReader(If(FmtOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default))
                If Rd.FieldCount = 0 Then
                    Rd.Close()
                    Dim Counted = Regex.IsMatch(S, "^(INSERT|UPDATE|DELETE)\b", Opt)
                    Done(DoneType, If(Counted, &H10, 0), 0, If(Counted, Rd.RecordsAffected, 0))
                Else
                    Result(Rd, Hints)
                End If
            End Using
            Return True
        Catch Ex As Exception
            Fail(Regex.Replace(Regex.Replace(Ex.Message, "^SQLite error\s*", ""), "\s+", " "))
            Return False
        End Try
    End Function

    Function Prepare(S As String, Lits As List(Of String), P As Dictionary(Of String, Object)) As SqliteCommand
        Dim Cmd As New SqliteCommand(SqlServer.Unmask(Srv.Rewrite(S), Lits), Srv.Db)
        For Each K In P
            Cmd.Parameters.AddWithValue(K.Key, SqlServer.ToSqlite(K.Value))
        Next
        Return Cmd
    End Function

    Function Scalar(S As String, Lits As List(Of String), P As Dictionary(Of String, Object)) As Object
        Using Cmd = Prepare(S, Lits, P)
            Return If(Cmd.ExecuteScalar(), DBNull.Value)
        End Using
    End Function

    ' EXEC of a procedure: its body runs with its parameters bound by position or by name.
    Function Exec(Name As String, Names As List(Of String), Values As List(Of Object)) As Boolean
        Dim R As String() = Nothing
        If Not Srv.Routines.TryGetValue(Name, R) OrElse R(0) <> "P" Then Fail("Could not find stored procedure '" & Name & "'.") : Return False
        Dim Q = Bind(R(1), Names, Values)
        Depth += 1
        Dim Ok = Batch(R(2), Q)
        Depth -= 1
        If Ok Then Done(If(Depth > 0, &HFF, &HFE), 0, 0, 0)
        Return Ok
    End Function

    Shared Function Bind(Pars As String, Names As List(Of String), Values As List(Of Object)) As Dictionary(Of String, Object)
        Dim Q As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim L = Pars.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        For i = 0 To L.Length - 1
            ' Defaults in the CREATE PROCEDURE header are not kept, since Pars holds only names.
            ' An omitted parameter is therefore NULL, where SQL Server would use its declared
            ' default.
            Q(L(i)) = If(i < Values.Count AndAlso Names(i) = "", Values(i), DBNull.Value)
        Next
        For i = 0 To Names.Count - 1
            If Names(i) <> "" Then Q(If(Names(i).StartsWith("@"), Names(i), "@" & Names(i))) = Values(i)
        Next
        Return Q
    End Function

    ' dbofn('NAME', args): the function's RETURN expression with its parameters bound.
    Public Function CallFunction(Args As Object()) As Object
        Dim R = Srv.Routines(Args(0))
        Dim Lits As New List(Of String)
        Dim Values = Args.Skip(1).ToList
        Return Scalar(SqlServer.Mask("SELECT " & R(2), Lits), Lits, Bind(R(1), Values.Select(Function(V) "").ToList, Values))
    End Function

    ' COLMETADATA, ROW tokens and DONE of a result set. The type of a column comes from its
    ' CONVERT, else its declared type, else its values; an expression without alias has no name.
    Sub Result(Rd As SqliteDataReader, Hints As Dictionary(Of Integer, String))
        Dim N = Rd.FieldCount, Rows As New List(Of Object())
        Dim Kinds(N - 1) As String, Scales(N - 1) As Integer, Names(N - 1) As String
        For i = 0 To N - 1
            Dim T = If(Hints.ContainsKey(i), Hints(i), Rd.GetDataTypeName(i))
            Kinds(i) = SqlServer.KindOf(T)
            Scales(i) = SqlServer.ScaleOf(T)
            Names(i) = Rd.GetName(i)
            If Rd.GetDataTypeName(i) = "" And Not Regex.IsMatch(Names(i), "^[^\d\W][\w ]*$") Then Names(i) = ""
        Next
        While Not FmtOnly AndAlso Rd.Read()
            Dim V(N - 1) As Object
            For i = 0 To N - 1
                Try
                    V(i) = Rd.GetValue(i)
                Catch
                    Try
                        V(i) = Rd.GetString(i)
                    Catch
                        V(i) = DBNull.Value
                    End Try
                End Try
            Next
            Rows.Add(V)
        End While
        For i = 0 To N - 1
            Dim c = i
            If Kinds(i) = "" Then Kinds(i) = SqlServer.KindOfValues(Rows.Select(Function(X) X(c)))
            For Each X In Rows
                X(i) = SqlServer.Conv(Kinds(i), X(i), Scales(i))
            Next
        Next
        W.Write(CByte(&H81))
        W.Write(CUShort(N))
        For i = 0 To N - 1
            W.Write(0)
            W.Write(CUShort(9))
            ' Every date or time column goes out as an 8-byte datetime, every string as
            ' nvarchar(max) and every decimal with precision 38. Each column is also flagged
            ' nullable, rather than carrying the declared type and nullability SQL Server would
            ' report.
            Select Case Kinds(i)
                Case "BIT" : W.Write(New Byte() {&H68, 1})
                Case "INT" : W.Write(New Byte() {&H26, 4})
                Case "BIGINT" : W.Write(New Byte() {&H26, 8})
                Case "FLT" : W.Write(New Byte() {&H6D, 8})
                Case "DATE" : W.Write(New Byte() {&H6F, 8})
                Case "DEC" : W.Write(New Byte() {&H6A, 17, 38, Scales(i)})
                Case "BIN" : W.Write(New Byte() {&HA5, &HFF, &HFF})
                Case Else
                    W.Write(New Byte() {&HE7, &HFF, &HFF})
                    W.Write(Collation)
            End Select
            BVar(W, Names(i))
        Next
        For Each X In Rows
            W.Write(CByte(&HD1))
            For i = 0 To N - 1
                Dim V = X(i), K = Kinds(i)
                If IsDBNull(V) Then
                    If K = "STR" Or K = "BIN" Then W.Write(ULong.MaxValue) Else W.Write(CByte(0))
                    Continue For
                End If
                Select Case K
                    Case "BIT" : W.Write(New Byte() {1, If(V, 1, 0)})
                    Case "INT" : W.Write(CByte(4)) : W.Write(CInt(V))
                    Case "BIGINT" : W.Write(CByte(8)) : W.Write(CLng(V))
                    Case "FLT" : W.Write(CByte(8)) : W.Write(CDbl(V))
                    Case "DATE"
                        Dim D As Date = V
                        W.Write(CByte(8))
                        W.Write(CInt((D.Date - #1/1/1900#).TotalDays))
                        W.Write(CUInt(Math.Round(D.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case "DEC"
                        Dim Bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(CDec(V)) * CDec(10 ^ Scales(i))))
                        W.Write(CByte(17))
                        W.Write(CByte(If(V < 0, 0, 1)))
                        W.Write(Bits(0)) : W.Write(Bits(1)) : W.Write(Bits(2)) : W.Write(0)
                    Case Else
                        Dim B As Byte() = If(K = "BIN", V, Encoding.Unicode.GetBytes(CStr(V)))
                        W.Write(CULng(B.Length))
                        If B.Length > 0 Then W.Write(B.Length) : W.Write(B)
                        W.Write(0)
                End Select
            Next
        Next
        Done(DoneType, &H10, &HC1, Rows.Count)
    End Sub
End Class
