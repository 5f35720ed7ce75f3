' Stands in for Microsoft SQL Server: a small TDS server on 127.0.0.1 (Session.vb speaks the
' protocol) handing the SQL to SQLite through Mono.Data.Sqlite, after rewriting the T-SQL that
' MiriNix and its schema use (this file).
' Start: mono SqlServer.exe <port> <database file> [schema.sql]
' With a schema file the database file is made anew and the schema (batches split by GO) loaded.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Serves SQL Server's wire protocol on the loopback address while running every statement on one
''' SQLite connection shared by all sessions. Start registers the custom SQL functions once per
''' process, opens the database, creates _routines and a sysobjects view, loads stored routines into
''' Routines and optionally runs a schema script. Only then does it accept clients, each served by a
''' Session on its own background thread. Literals are masked before Rewrite translates the T-SQL.
''' Hints, KindOf and Conv turn results back into the .NET types SqlClient returns.
''' </summary>
Public Class SqlServer
    Public Db As SqliteConnection
    ' Procedures and functions: name -> {kind P or FN, parameter names joined by ",", body}.
    Public Routines As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    Shared Registered As Boolean
    Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Shared Sub Main(Args As String())
        Start(CInt(Args(0)), Args(1), If(Args.Length > 2, Args(2), ""))
        Console.WriteLine("SqlServer listening on 127.0.0.1:" & Args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Opens the database (made anew when a schema file is given), starts listening on a
    ''' background thread and returns once listening.</summary>
    Public Shared Sub Start(Port As Integer, DatabaseFile As String, Optional SchemaFile As String = "")
        If Not Registered Then
            For Each F In {GetType(UserNameFunction), GetType(GetDateFunction), GetType(ConvertFunction), GetType(DboFunction)}
                SqliteFunction.RegisterFunction(F)
            Next
            Registered = True
        End If
        If SchemaFile <> "" AndAlso File.Exists(DatabaseFile) Then File.Delete(DatabaseFile)
        Dim Srv As New SqlServer
        Srv.Db = New SqliteConnection("Data Source=" & DatabaseFile)
        Srv.Db.Open()
        ' The sysobjects view reports only user tables as U, views as V and the rows of _routines,
        ' unlike SQL Server's sysobjects, which also lists system tables, keys, constraints and
        ' triggers.
        Using Cmd As New SqliteCommand("CREATE TABLE IF NOT EXISTS _routines (NAME TEXT PRIMARY KEY COLLATE NOCASE, KIND TEXT, PARAMS TEXT, BODY TEXT);" &
                                       "CREATE VIEW IF NOT EXISTS sysobjects AS SELECT name COLLATE NOCASE AS NAME, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS XTYPE FROM sqlite_master " &
                                       "WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%' AND name NOT IN ('_routines', 'sysobjects') UNION ALL SELECT NAME, KIND FROM _routines", Srv.Db)
            Cmd.ExecuteNonQuery()
            Cmd.CommandText = "SELECT NAME, KIND, PARAMS, BODY FROM _routines"
            Using R = Cmd.ExecuteReader()
                While R.Read()
                    Srv.Routines(R.GetString(0)) = {R.GetString(1), R.GetString(2), R.GetString(3)}
                End While
            End Using
        End Using
        If SchemaFile <> "" Then
            Dim S As New Session(Nothing, Srv)
            S.Run(File.ReadAllText(SchemaFile))
            If S.LastError <> "" Then Throw New Exception("Schema: " & S.LastError)
        End If
        Dim L As New TcpListener(IPAddress.Loopback, Port)
        L.Start()
        Dim T As New Threading.Thread(Sub()
                                          Do
                                              Dim C = L.AcceptTcpClient()
                                              C.NoDelay = True
                                              Dim S As New Session(C, Srv)
                                              Dim Th As New Threading.Thread(AddressOf S.Serve)
                                              Th.IsBackground = True
                                              Th.Start()
                                          Loop
                                      End Sub)
        T.IsBackground = True
        T.Start()
    End Sub

    ' String literals are swapped for markers (chr 1, index, chr 1) so that rewrites and splits
    ' never touch their content; N'..' loses its N; -- comments are dropped.
    Public Shared Function Mask(Text As String, Lits As List(Of String)) As String
        Return Regex.Replace(Text, "(\bN)?'((?:[^']|'')*)'|--[^\r\n]*", Function(M)
                                                                          If M.Value.StartsWith("--") Then Return ""
                                                                          Lits.Add("'" & M.Groups(2).Value & "'")
                                                                          Return ChrW(1) & (Lits.Count - 1) & ChrW(1)
                                                                      End Function)
    End Function

    Public Shared Function Unmask(Text As String, Lits As List(Of String)) As String
        Return Regex.Replace(Text, ChrW(1) & "(\d+)" & ChrW(1), Function(M) Lits(CInt(M.Groups(1).Value)))
    End Function

    ' Splits at the commas outside parentheses.
    Public Shared Function SplitTop(Text As String) As List(Of String)
        Dim L As New List(Of String), Depth = 0, Start = 0
        For i = 0 To Text.Length - 1
            If Text(i) = "(" Then Depth += 1
            If Text(i) = ")" Then Depth -= 1
            If Text(i) = "," And Depth = 0 Then L.Add(Text.Substring(Start, i - Start)) : Start = i + 1
        Next
        L.Add(Text.Substring(Start))
        Return L
    End Function

    ' T-SQL to SQLite, on masked text.
    Public Function Rewrite(S As String) As String
        S = Regex.Replace(S, "\bdbo\.(\w+)\s*\(\s*(\))?", Function(M) If(Routines.ContainsKey(M.Groups(1).Value) AndAlso Routines(M.Groups(1).Value)(0) = "FN",
            "dbofn('" & M.Groups(1).Value & "'" & If(M.Groups(2).Success, ")", ", "), M.Value), Opt)
        S = Regex.Replace(S, "(\[dbo\]|\bdbo)\.", "", Opt)
        S = Regex.Replace(S, "\bSELECT\s+USER\b", "SELECT user_name()", Opt)
        S = Regex.Replace(S, "\bISNULL\s*\(", "ifnull(", Opt)
        S = Regex.Replace(S, "\bCONVERT\s*\(\s*(\w+)(\s*\([^)]*\))?\s*,", "tconv('$1$2', ", Opt)
        S = Regex.Replace(S, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", Opt)
        S = Regex.Replace(S, "^\s*INSERT\s+(?!INTO\b)", "INSERT INTO ", Opt)
        Dim Top = Regex.Match(S, "^\s*SELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?", Opt)
        If Top.Success Then S = "SELECT " & Top.Groups(1).Value & S.Substring(Top.Length) & " LIMIT " & Top.Groups(2).Value
        If Regex.IsMatch(S, "^\s*CREATE\s+TABLE\b", Opt) Then
            S = Regex.Replace(S, "\(\s*MAX\s*\)", "", Opt)
            ' Any IDENTITY seed and increment are dropped, so numbering starts at 1 and steps by
            ' 1, unlike SQL Server, which honours IDENTITY(seed, increment).
            S = Regex.Replace(S, "\b(BIG)?INT\s+(NOT\s+NULL\s+)?IDENTITY(\s*\(\s*\d+\s*,\s*\d+\s*\))?(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", Opt)
            S = Regex.Replace(S, "\b(NON)?CLUSTERED\b", "", Opt)
            S = Regex.Replace(S, "\bDEFAULT\s+(\w+\s*\(\s*\))", "DEFAULT ($1)", Opt)
            S = Regex.Replace(S, "\b(N?VARCHAR|N?CHAR|N?TEXT)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", Opt)
        End If
        Return S
    End Function

    ' Types named by CONVERT(type, ...) items of a SELECT list, by column index.
    Public Shared Function Hints(S As String) As Dictionary(Of Integer, String)
        Dim H As New Dictionary(Of Integer, String)
        Dim M = Regex.Match(S, "^\s*SELECT\s+(?:DISTINCT\s+)?(?:TOP\s*\(?\s*\d+\s*\)?\s*)?(.*)$", Opt)
        If Not M.Success Then Return H
        Dim Items = SplitTop(M.Groups(1).Value)
        For i = 0 To Items.Count - 1
            Dim C = Regex.Match(Items(i), "^\s*CONVERT\s*\(\s*(\w+(\s*\([^)]*\))?)", Opt)
            If C.Success Then H(i) = C.Groups(1).Value
            If Regex.IsMatch(Items(i), "\bFROM\b", Opt) Then Exit For
        Next
        Return H
    End Function

    ' The kind of value sent for a SQL Server type name (empty when there is none).
    Public Shared Function KindOf(T As String) As String
        T = T.ToUpper
        If T = "" Then Return ""
        If T.Contains("BIT") Then Return "BIT"
        If T.Contains("BIGINT") Then Return "BIGINT"
        If T.Contains("INT") Then Return "INT"
        If T.Contains("DEC") Or T.Contains("NUMERIC") Or T.Contains("MONEY") Then Return "DEC"
        If T.Contains("FLOAT") Or T.Contains("REAL") Or T.Contains("DOUB") Then Return "FLT"
        If T.Contains("DATE") Or T.Contains("TIME") Then Return "DATE"
        If T.Contains("BIN") Or T.Contains("IMAGE") Or T.Contains("BLOB") Then Return "BIN"
        Return "STR"
    End Function

    Public Shared Function ScaleOf(T As String) As Integer
        Dim M = Regex.Match(T, ",\s*(\d+)\s*\)")
        If M.Success Then Return CInt(M.Groups(1).Value)
        Return If(T.ToUpper.Contains("MONEY"), 4, 0)
    End Function

    Public Shared Function Iso(D As Date) As String
        Return D.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    End Function

    Public Shared Function IsIsoDate(V As Object) As Boolean
        Return TypeOf V Is String AndAlso Regex.IsMatch(V, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")
    End Function

    ' A value as SQLite stores it: dates as ISO text, booleans as 0/1.
    Public Shared Function ToSqlite(V As Object) As Object
        If TypeOf V Is Date Then Return Iso(V)
        If TypeOf V Is Boolean Then Return If(V, 1L, 0L)
        ' Decimals are stored as Double, so values beyond about 15 significant digits lose
        ' precision, unlike SQL Server's exact decimal and money types.
        If TypeOf V Is Decimal Then Return CDbl(V)
        If TypeOf V Is Guid Then Return V.ToString
        Return V
    End Function

    ' CONVERT(type, value) inside SQLite; failures give NULL.
    Public Shared Function TConv(T As String, V As Object) As Object
        If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
        Dim U = T.ToUpper, S = Convert.ToString(V, Inv)
        Try
            Select Case KindOf(U)
                Case "BIT" : Return If(S.ToLower = "true", 1L, If(S.ToLower = "false", 0L, If(Val(S) <> 0, 1L, 0L)))
                Case "INT", "BIGINT" : Return CLng(Fix(Double.Parse(S, Inv)))
                Case "DEC", "FLT" : Return Double.Parse(S, Inv)
                Case "DATE"
                    Dim D As Date
                    If Date.TryParseExact(S, {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd", "yyyy-MM-dd HH:mm"}, Inv, DateTimeStyles.None, D) _
                        OrElse Date.TryParse(S, D) Then Return Iso(If(U.StartsWith("DATETIME") Or U.Contains("SMALL"), D, D.Date))
                    Return DBNull.Value
                Case "BIN" : Return If(TypeOf V Is Byte(), V, Text.Encoding.UTF8.GetBytes(S))
                Case Else : Return If(TypeOf V Is Byte(), Text.Encoding.UTF8.GetString(V), S)
            End Select
        Catch
            Return DBNull.Value
        End Try
    End Function

    ' A value read from SQLite as the .NET type SqlClient gives for the kind; failures give DBNull.
    Public Shared Function Conv(K As String, V As Object, Scale As Integer) As Object
        If IsDBNull(V) Then Return V
        Try
            Select Case K
                Case "BIT" : Return CBool(TConv("BIT", V))
                Case "INT" : Return CInt(TConv("INT", V))
                Case "BIGINT" : Return CLng(TConv("BIGINT", V))
                Case "FLT" : Return CDbl(TConv("FLOAT", V))
                Case "DEC" : Return Math.Round(Decimal.Parse(Convert.ToString(V, Inv), NumberStyles.Float, Inv), Scale, MidpointRounding.AwayFromZero)
                Case "DATE" : Return If(TypeOf V Is Date, V, Date.ParseExact(TConv("DATETIME", V), "yyyy-MM-dd HH:mm:ss.fff", Inv))
                Case "BIN" : Return TConv("VARBINARY", V)
                Case Else : Return If(TypeOf V Is Date, Iso(V), TConv("NVARCHAR", V))
            End Select
        Catch
            Return DBNull.Value
        End Try
    End Function

    ' The kind for a column without a declared type, from its values.
    Public Shared Function KindOfValues(Values As IEnumerable(Of Object)) As String
        Dim L = Values.Where(Function(V) Not IsDBNull(V)).ToList
        Dim Types = L.Select(Function(V) V.GetType).Distinct.ToList
        If Types.Count = 0 Then Return "STR"
        If Types.All(Function(T) T Is GetType(Long)) Then Return If(L.All(Function(V) V >= Integer.MinValue And V <= Integer.MaxValue), "INT", "BIGINT")
        If Types.All(Function(T) T Is GetType(Long) Or T Is GetType(Double)) Then Return "FLT"
        If Types.Count > 1 Then Return "STR"
        If Types(0) Is GetType(Byte()) Then Return "BIN"
        If Types(0) Is GetType(Boolean) Then Return "BIT"
        If Types(0) Is GetType(Decimal) Then Return "DEC"
        If Types(0) Is GetType(Date) Or L.All(Function(V) IsIsoDate(V)) Then Return "DATE"
        Return "STR"
    End Function
End Class

<SqliteFunction(Name:="user_name", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class UserNameFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(Args() As Object) As Object
        Return If(Session.Current Is Nothing, "dbo", Session.Current.User)
    End Function
End Class

<SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class GetDateFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(Args() As Object) As Object
        Return SqlServer.Iso(Now)
    End Function
End Class

<SqliteFunction(Name:="tconv", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class ConvertFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(Args() As Object) As Object
        Return SqlServer.TConv(Args(0), Args(1))
    End Function
End Class

' dbo.NAME(args) of a CREATE FUNCTION is rewritten as dbofn('NAME', args).
<SqliteFunction(Name:="dbofn", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class DboFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(Args() As Object) As Object
        Try
            ' An error inside the called function gives NULL, whereas SQL Server raises it to the
            ' caller.
            Return Session.Current.CallFunction(Args)
        Catch
            Return DBNull.Value
        End Try
    End Function
End Class
