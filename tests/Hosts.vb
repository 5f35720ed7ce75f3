Imports System.Data.SqlClient
Imports System.Net.Sockets

''' <summary>
''' What every test runs against, started once for the run: the SQL Server stand-in loaded with
''' src/Schema.sql, the SMTP server (aiosmtpd, Mailbox handler), the FTP server (pyftpdlib) and
''' the QR-code API stand-in, all on 127.0.0.1; SYS_PARAMETRE points the program at them, then
''' the program is joined as MiriNix.exe joins it (New DatabaseConnect).
''' </summary>
Public Class Hosts
    Implements IDisposable

    ''' <summary>
    ''' Computed once per process, before any fixture exists.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' Each fixture gets a new temporary folder, so the database file, mails, FTP files and reports
    ''' start empty.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "mirinix-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Server As String
    Public ReadOnly MailDir As String = Path.Combine(Folder, "mail")
    Public ReadOnly FtpDir As String = Path.Combine(Folder, "ftp")
    Public ReadOnly ReportDir As String = Path.Combine(Folder, "etats")
    Public ReadOnly Db As DatabaseConnect
    Private ReadOnly Servers As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(FtpDir)
        Directory.CreateDirectory(ReportDir)
        Dim Port As Integer = FreePort()
        ' "host,port" is the SQL Server data-source form for a TCP port; Exec and DatabaseConnect
        ' both use it.
        Server = "127.0.0.1," & Port
        Dim Bin As String = Path.GetDirectoryName(GetType(Hosts).Assembly.Location)
        StartServer("mono", Path.Combine(Bin, "SqlServer.exe") & " " & Port & " " & Path.Combine(Folder, "mirinix.db") & " " & Path.Combine(Root, "src", "Schema.sql"), Port)
        Dim SmtpPort As Integer = FreePort(), FtpPort As Integer = FreePort(), QrPort As Integer = FreePort()
        ' aiosmtpd's Mailbox handler keeps each mail as a file under MailDir, which Mails reads.
        StartServer("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & SmtpPort & " -c aiosmtpd.handlers.Mailbox " & MailDir, SmtpPort)
        StartServer("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & FtpPort & " -w -d " & FtpDir & " -u miri -P nix", FtpPort)
        StartServer("mono", Path.Combine(Bin, "QrCodeApi.exe") & " " & QrPort, QrPort)
        ' No server is started on this port; it is only handed to the program through
        ' API:HttpListen.
        ApiPrefix = "http://127.0.0.1:" & FreePort() & "/"
        FtpUrl = "ftp://127.0.0.1:" & FtpPort & "/"
        ' Each pair becomes a SYS_PARAMETRE row pointing the program at these servers. The QR link
        ' keeps its {text}, {width} and {height} placeholders.
        For Each P In {({"Serveur SMTP", "127.0.0.1"}), ({"Serveur SMTP:Port", SmtpPort.ToString}), ({"Serveur SMTP:From", "mirinix@example.org"}),
                       ({"Répertoire Etats", ReportDir}), ({"API:HttpListen", ApiPrefix}),
                       ({"QRCodeLink", "http://127.0.0.1:" & QrPort & "/?text={text}&width={width}&height={height}"})}
            ' Exec opens its own connection because Db does not exist yet.
            Exec("INSERT INTO SYS_PARAMETRE (SYS_PARAMETRE, VALEUR) VALUES (@P0, @P1)", P(0), P(1))
        Next
        ' Joined last, so the program reads parameters that are already in place.
        Db = New DatabaseConnect(Server, "MiriNix", "sa", "", False)
    End Sub

    Public ReadOnly ApiPrefix As String
    Public ReadOnly FtpUrl As String

    Public ReadOnly Property Pold As PolyData
        Get
            Return Db.Pold
        End Get
    End Property

    ''' <summary>
    ''' Runs a parameterised command (@P0, @P1...) and gives its row count.
    ''' </summary>
    Public Function Exec(Sql As String, ParamArray Values() As Object) As Integer
        Using Cn As New SqlConnection("data source=" & Server & ";initial catalog=MiriNix;user id=sa")
            Dim Cmd As New SqlCommand(Sql, Cn)
            For I As Integer = 0 To Values.Length - 1
                ' Nothing becomes DBNull.Value, since AddWithValue would otherwise leave the
                ' parameter without a value.
                Cmd.Parameters.AddWithValue("@P" & I, If(Values(I), DBNull.Value))
            Next
            Cn.Open()
            ' A new connection per call; the result is ExecuteNonQuery's row count.
            Return Cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(Sql As String) As Object
        Return Pold.GetDataScalar(Sql)
    End Function

    Public Sub Message(Text As String)
        ' The row is only queued; a test calls Db.ScrutMessage to have it handled.
        Exec("INSERT INTO MESSAGE (UTILISATEUR, MESSAGE) VALUES ('MiriNix', @P0)", Text)
    End Sub

    ''' <summary>
    ''' The mails the SMTP server kept, raw, the oldest first.
    ''' </summary>
    Public Function Mails() As List(Of String)
        Dim L As New List(Of String)
        ' Until the first mail arrives the "new" folder may be missing, which gives an empty list.
        If Not Directory.Exists(Path.Combine(MailDir, "new")) Then Return L
        For Each F In New DirectoryInfo(Path.Combine(MailDir, "new")).GetFiles().OrderBy(Function(x) x.LastWriteTimeUtc)
            L.Add(File.ReadAllText(F.FullName))
        Next
        Return L
    End Function

    Public Function Journal() As String
        Dim Dt = Pold.GetDataQuery("SELECT ANCIENNE_VALEUR FROM SYS_JOURNAL_EVT")
        ' Every journal row of the shared database is joined, so tests check with Contains.
        Return String.Join(vbLf, Dt.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Function

    ''' <summary>
    ''' Waits up to Seconds for Condition (action lists run on a task of their own).
    ''' </summary>
    Public Shared Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 20) As Boolean
        Dim Limit As Date = Now.AddSeconds(Seconds)
        ' The condition is polled every 100 ms. An exception it throws is not caught and ends the
        ' wait.
        Do Until Condition()
            If Now > Limit Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Shared Function Run(Program As String, Arguments As String) As String
        Using P = Process.Start(New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reads standard output to the end, which waits for the program to close it.
            Return P.StandardOutput.ReadToEnd
        End Using
    End Function

    ''' <summary>
    ''' The PDF that CUPS (cups-pdf) printed holding Text, waited for.
    ''' Marks are digits: the host's printed text reads "ff" back as a ligature.
    ''' </summary>
    Public Shared Function PrintedPdf(Text As String) As String
        Dim Found As String = Nothing
        WaitFor(Function()
                    ' Plain pdftotext with no queue lookup. WaitFor's result is ignored, so a
                    ' timeout returns Nothing.
                    Found = Directory.GetFiles(Environment.GetEnvironmentVariable("CUPS_PDF_OUT"), "*.pdf").FirstOrDefault(Function(f) Run("pdftotext", """" & f & """ -").Contains(Text))
                    Return Found IsNot Nothing
                End Function)
        Return Found
    End Function

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free loopback port, which is read back before the
        ' listener stops.
        Dim L As New TcpListener(Net.IPAddress.Loopback, 0)
        L.Start()
        FreePort = CType(L.LocalEndpoint, Net.IPEndPoint).Port
        L.Stop()
    End Function

    Private Sub StartServer(Program As String, Arguments As String, Port As Integer)
        ' Each process is kept in Servers so that Dispose can stop it.
        Servers.Add(Process.Start(New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}))
        ' Waits until the port accepts a TCP connection. The result is ignored, so a server that
        ' never starts shows up only when later calls fail.
        WaitFor(Function()
                    Try
                        Using C As New TcpClient("127.0.0.1", Port)
                            Return True
                        End Using
                    Catch
                        Return False
                    End Try
                End Function)
    End Sub

    Private Shared Function FindRoot() As String
        Dim D As String = Path.GetDirectoryName(GetType(Hosts).Assembly.Location)
        Do Until File.Exists(Path.Combine(D, "src", "Schema.sql"))
            ' Climbs one folder per pass; the trailing "/" is trimmed so GetDirectoryName goes up
            ' rather than stripping the slash.
            D = Path.GetDirectoryName(D.TrimEnd("/"c))
        Loop
        Return D
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each P In Servers
            Try
                ' A server that already exited makes Kill throw, which is ignored.
                P.Kill()
            Catch
            End Try
        Next
    End Sub
End Class

''' <summary>
''' xUnit creates a single Hosts for every class marked Collection("Hosts"), disposes it after them,
''' and does not run those classes in parallel.
''' </summary>
<CollectionDefinition("Hosts")>
Public Class HostsCollection
    Implements ICollectionFixture(Of Hosts)
End Class
