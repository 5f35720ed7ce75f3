Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Each query opens its own SqlConnection from ConnectionString and disposes it afterwards. Most
''' failures go to the event log and come back as Nothing or -2 rather than as exceptions.
''' </summary>
Public Class PolyData
    Private Const Cryptkey As String = "<CRYPT_KEY>"
    ''' <summary>
    ''' Tries Rijndael with a key derived from an MD5 hash of a fixed seed. Any failure, such as bad
    ''' Base64 or bad padding, falls back to DecryptNet, so the caller gets plaintext or Nothing.
    ''' </summary>
    Public Function Decrypt(ByVal Input As String) As String
        Dim Des As RijndaelManaged = New RijndaelManaged()
        Dim MD5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim Output As String = ""
        Try
            ' An upper bound of 31 gives 32 bytes, a 256-bit key.
            Dim tdesKey(31) As Byte
            Dim hash As Byte() = MD5.ComputeHash(Encoding.ASCII.GetBytes("<KEY_SEED>"))
            Array.Copy(hash, 0, tdesKey, 0, 16)
            ' The second copy starts at index 15, so the hash fills bytes 0-15 and then bytes
            ' 15-30. Byte 31 keeps its initial zero.
            Array.Copy(hash, 0, tdesKey, 15, 16)
            Des.Key = tdesKey
            Des.Mode = CipherMode.ECB
            Dim Crypt As ICryptoTransform = Des.CreateDecryptor()
            Dim ByteInput As Byte() = Convert.FromBase64String(Input)
            ' ASCII decoding turns any byte above 127 into '?'.
            Output = Encoding.ASCII.GetString(Crypt.TransformFinalBlock(ByteInput, 0, ByteInput.Length))
            Return Output
        Catch ex As Exception
            Return Me.DecryptNet(Input)
        End Try

    End Function
    ''' <summary>
    ''' An empty input returns "", while a failure returns Nothing. The key is the ASCII bytes of
    ''' Cryptkey, so its length must be a valid AES key size (16, 24 or 32 characters), or the Key
    ''' setter throws and the result is Nothing.
    ''' </summary>
    Public Function DecryptNet(ByVal Input As String) As String
        If Input = "" Then Return ""
        Try
            Dim aesAlg = Aes.Create()
            aesAlg.Key = Encoding.ASCII.GetBytes(Cryptkey)
            aesAlg.Mode = CipherMode.ECB
            Dim decrypter = aesAlg.CreateDecryptor()
            Dim ByteInput As Byte() = Convert.FromBase64String(Input)
            Dim Output As String = Encoding.ASCII.GetString(decrypter.TransformFinalBlock(ByteInput, 0, ByteInput.Length))
            Return Output
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Sub New(ByVal Server As String, ByVal Database As String, ByVal UserName As String, ByVal Password As String, ByVal WindowsConnexion As Boolean)
        ' The password is decrypted even when Windows authentication ignores it.
        Pwd = Me.Decrypt(Password)
        If WindowsConnexion Then
            Me.CreateConnection("Integrated Security=SSPI;data source=" & Server & ";initial catalog=" & Database & ";workstation id=" & Environment.MachineName & ";packet size=4096")
        Else
            ' The password clause is added only when the raw Password is non-empty. If decryption
            ' failed, Pwd is Nothing and the clause ends as "password=" with no value.
            Me.CreateConnection("data source=" & Server & ";initial catalog=" & Database & ";persist security info=True;user id=" & UserName & ";workstation id=" & Environment.MachineName & ";packet size=4096" & If(Password = "", "", ";password=" & Pwd))
        End If

    End Sub
    ''' <summary>
    ''' Building a SqlConnection parses DataSource and Database without opening anything. The SELECT
    ''' USER call is the first real round trip, and on failure User stays Nothing.
    ''' </summary>
    Public Sub CreateConnection(ByVal BaseConnectionString As String)
        ConnectionString = BaseConnectionString
        Dim TestCon As New SqlConnection(ConnectionString)
        Server = TestCon.DataSource
        DataBase = TestCon.Database

        User = Me.GetDataScalar("SELECT USER")
    End Sub
    ''' <summary>
    ''' An empty SQLString returns _Dt as given, Nothing by default. When _Dt is supplied, rows are
    ''' filled into it. With StructureOnly set as well, it is returned untouched with no schema
    ''' read.
    ''' </summary>
    Public Function GetDataQuery(ByVal SQLString As String, Optional ByVal StructureOnly As Boolean = False, Optional ByVal NothingIfZero As Boolean = False, Optional ByVal _Dt As DataTable = Nothing) As DataTable
        If SQLString = "" Then Return _Dt
        Dim _CN As New SqlClient.SqlConnection(ConnectionString)
        Dim _CMD As New SqlCommand(SQLString, _CN)
        Dim _Da As New SqlDataAdapter(_CMD)
        Dim _Dt2 As DataTable
        If _Dt Is Nothing = False Then
            _Dt2 = _Dt
        Else

            _Dt2 = New DataTable
            If StructureOnly = True Then
                Try
                    _Da.FillSchema(_Dt2, SchemaType.Mapped)
                Catch SqlEx As SqlException
                    WriteErrorInEventLog(Me, SQLString & vbLf & SqlEx.Message)
                    _CN.Dispose()
                    Return Nothing
                Catch ex As Exception
                    WriteErrorInEventLog(Me, ex.Message)
                    _CN.Dispose()
                    Return Nothing
                End Try
                ' Dropping the key, the constraints and the NOT NULL flags lets the schema-only
                ' table accept rows that the source table would reject.
                _Dt2.PrimaryKey = Nothing
                _Dt2.Constraints.Clear()
                For Each dc As DataColumn In _Dt2.Columns
                    dc.AllowDBNull = True
                Next
            End If
        End If

        If StructureOnly Then
            _CN.Dispose()
            Return _Dt2
        Else
            Try
                ' Fill opens and closes the connection itself, so no explicit Open is needed here.
                _Da.Fill(_Dt2)
            Catch ex As Exception
                ' Written to the event log alone: the journal is in the database, which may be what failed.
                WriteErrorInEventLog(Nothing, SQLString & vbLf & ex.Message)
                _CN.Dispose()
                Return Nothing
            End Try
            ' With NothingIfZero, an empty result is reported as Nothing, the same as a failed
            ' query.
            If NothingIfZero Then
                If _Dt2 Is Nothing = False Then
                    If _Dt2.Rows.Count = 0 Then
                        Return Nothing
                    End If
                End If
            End If
            _CN.Dispose()
            Return _Dt2
        End If

    End Function
    Public Function ExecuteQuery(ByVal SQLString As String) As Integer
        ' Empty or Nothing SQL returns Nothing, which as an Integer is 0.
        If SQLString = Nothing Then Return Nothing
        Dim _CN As New SqlClient.SqlConnection(ConnectionString)
        Dim _CMD As New SqlCommand(SQLString, _CN)
        ' 14400 seconds is four hours, for long-running statements.
        _CMD.CommandTimeout = 14400
        ' Open sits outside the Try, so connection failures reach the caller as exceptions instead
        ' of -2.
        _CN.Open()
        Try
            Dim Result As Integer = _CMD.ExecuteNonQuery()
            _CN.Close()
            _CN.Dispose()
            _CN = Nothing
            Return Result
        Catch Ex As Exception
            WriteErrorInEventLog(Me, Ex.Message)
            _CN.Close()
            _CN.Dispose()
            Return -2
        End Try
    End Function
    ''' <summary>
    ''' A DBNull result and an error both become Nothing, so callers cannot tell a missing value
    ''' from a failure.
    ''' </summary>
    Public Function GetDataScalar(ByVal SQLString As String) As Object
        If SQLString = Nothing Then Return Nothing
        Dim _CN As New SqlClient.SqlConnection(ConnectionString)
        Dim _CMD As New SqlCommand(SQLString, _CN)
        Try
            _CN.Open()
            Dim Result As Object = _CMD.ExecuteScalar()
            _CN.Close()
            _CN.Dispose()
            If IsDBNull(Result) Then
                Return Nothing
            Else
                Return Result
            End If
        Catch Ex As Exception
            WriteErrorInEventLog(Me, Ex.Message)
        End Try
        _CN.Dispose()
        Return Nothing

    End Function
    Public Function GetResultTestSQL(ByVal Value As String) As String
        ' The match needs "SELECT" followed by a space and ignores case. For example, "select 1"
        ' runs and returns "1", while "SELECTED" comes back unchanged.
        If Value.ToUpper.StartsWith("SELECT ") Then
            Return Me.GetDataScalar(Value)
        Else
            Return Value
        End If
    End Function
    Public Function GetSQLCondition(ByVal SQL As String) As Boolean
        ' English and French literals are handled without touching the database.
        If SQL.ToLower = "true" Or SQL = "1" Or SQL.ToLower = "vrai" Or SQL.ToLower = "yes" Then Return True
        If SQL.ToLower = "false" Or SQL = "" Or SQL = "0" Or SQL.ToLower = "faux" Or SQL.ToLower = "no" Then Return False
        If SQL.ToUpper.Trim.StartsWith("IIF") Or SQL.ToUpper.Trim.StartsWith("CASE WHEN ") Then SQL = "SELECT " & SQL
        If Not SQL.ToUpper.StartsWith("SELECT ") Then
            ' Any other expression becomes a bit test. For example, "1=2" becomes SELECT
            ' CONVERT(Bit, CASE WHEN 1=2 THEN 1 ELSE 0 END), which returns False.
            SQL = "SELECT CONVERT(Bit, CASE WHEN " & SQL & " THEN 1 ELSE 0 END)"
        End If

        SQL = Me.GetDataScalar(SQL)
        ' A Nothing scalar, from NULL or an error, compares equal to "" in VB and gives False.
        If SQL = "" Then Return False
        Try
            ' A Bit comes back as a Boolean, which converts to the string "True" or "False".
            If SQL.ToLower = "true" Or SQL = "1" Or SQL.ToLower = "vrai" Or SQL.ToLower = "yes" Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try

    End Function
    Public Function GetDate() As Date
        ' When the query fails, Nothing converts to the default Date value.
        Return GetDataScalar("SELECT GETDATE()")
    End Function

    Public Function DataColumnIsNumeric(ByVal Dc As DataColumn) As Boolean
        ' The full type name is compared, so Byte and SByte columns count as non-numeric.
        Return {"System.Int16", _
                "System.UInt16", _
                "System.Int32", _
                "System.UInt32", _
                "System.Int64", _
                "System.UInt64", _
                "System.Single", _
                "System.Double", _
                "System.Decimal"}.Contains(Dc.DataType.ToString)
    End Function
    Public Function GetParameter(ByVal Parameter As String) As Object
        ' Single quotes are doubled so the name stays inside the string literal.
        Return Me.GetDataScalar("SELECT VALEUR FROM SYS_PARAMETRE WHERE SYS_PARAMETRE='" & Parameter.Replace("'", "''") & "'")
    End Function
    Public Sub SetConfig(ByVal Parameter As String, ByVal Value As String)
        ' Settings are kept per database user. The old row is deleted first, so a Nothing value
        ' simply removes the setting.
        Me.ExecuteQuery("DELETE POLYCONFIG3 WHERE PARAMETRE = '" & Parameter.Replace("'", "''") & "' AND UTILISATEUR = USER_NAME()")
        If Value Is Nothing Then Exit Sub
        Me.ExecuteQuery("INSERT POLYCONFIG3(PARAMETRE, VALEUR) SELECT '" & Parameter.Replace("'", "''") & "','" & Value.Replace("'", "''") & "'")
    End Sub
    Public Function GetConfig(ByVal Parameter As String) As String
        ' Reads back the value that SetConfig stored, filtered by USER_NAME().
        Return Me.GetDataScalar("SELECT VALEUR FROM POLYCONFIG3 WHERE UTILISATEUR = USER_NAME() AND PARAMETRE = '" & Parameter.Replace("'", "''") & "'")
    End Function
    Property User As String
    ''' <summary>
    ''' Holds the decrypted password and is visible only within the assembly.
    ''' </summary>
    Friend Property Pwd As String
    Property ConnectionString As String
    Property Server As String
    Property DataBase As String
End Class
