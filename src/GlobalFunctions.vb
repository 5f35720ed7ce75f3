' Shared helpers for the rest of the program: converting database values and delimited or XML text
' into DataTables and back into files, computing the next run time of a scheduled task from a
' DataRow, sending mail, and turning stored strings into colours, fonts, images and SQL
' conditions. Database work goes through a PolyData instance that callers pass in, and errors are
' mostly caught and sent to WriteErrorInEventLog. The module also holds default colours as public
' mutable fields that any caller can read or change. SendMail, GetFilesAssociatesDocs,
' CompileFunction and GetSQLCondition build SQL text and hand it to PolyData for execution.
Imports System.Net.Mail
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Net.WebClient

Module GlobalFunctions
    ''' <summary>
    ''' Win32 global-memory API. A handle from GlobalAlloc must be pinned with GlobalLock to get a
    ''' pointer, released with GlobalUnlock, and finally freed with GlobalFree.
    ''' </summary>
    Public Declare Function GlobalAlloc Lib "kernel32.dll" (ByVal wFlags As Int32, ByVal dwBytes As Int32) As IntPtr

    Public Declare Function GlobalUnlock Lib "kernel32.dll" (ByVal hMem As IntPtr) As Boolean

    Public Declare Function GlobalFree Lib "kernel32.dll" (ByVal hMem As IntPtr) As IntPtr
    Public Declare Function GlobalLock Lib "kernel32.dll" (ByVal hMem As IntPtr) As IntPtr

    ''' <summary>
    ''' Row and column separators for delimited text, chosen from characters that rarely appear in
    ''' ordinary data.
    ''' </summary>
    Public Const SepLine As String = "¥"
    Public Const SepColumn As String = "Ð"

    ''' <summary>
    ''' The same two characters that LoadDatatableWithStringValue uses as its default row and column
    ''' separators.
    ''' </summary>
    Public Const SepPgLine As String = "¦"
    Public Const SepPgColumn As String = "¶"

    ''' <summary>
    ''' Every RTF document starts with this text, so a value that begins with it can be treated as
    ''' rich text.
    ''' </summary>
    Public Const RTFStart As String = "{\rtf1"

    ''' <summary>
    ''' Returns ReplaceBy when Source is DBNull or Nothing, and returns any other value unchanged,
    ''' including an empty string or zero.
    ''' </summary>
    Public Function IsNull(Source As Object, ReplaceBy As Object) As Object
        If Source Is DBNull.Value Then Return ReplaceBy
        If Source Is Nothing Then Return ReplaceBy
        Return Source
    End Function

    ''' <summary>
    ''' Doubles single quotes so the message can sit inside a SQL string literal. The database row
    ''' is written only when Pold is given, but the Windows event-log entry is always written.
    ''' </summary>
    Public Sub WriteErrorInEventLog(Pold As PolyData, Msg As String)
        If Pold IsNot Nothing Then
            Pold.ExecuteQuery("INSERT SYS_JOURNAL_EVT (NOM_CHAMP, ANCIENNE_VALEUR) 
                               SELECT 'MiriNix','" + Msg.Replace("'", "''") + "'")
        End If
        EventLog.WriteEntry("MiriNix", Msg, EventLogEntryType.Error)
    End Sub
    ''' <summary>
    ''' Loads rows from the element's full XML into Dt. A Nothing element is a no-op, and the
    ''' columns Dt ends up with depend on DataTable.ReadXml.
    ''' </summary>
    Public Sub FillDataTableWithXml(Xml As XmlElement, Dt As DataTable)
        If Xml Is Nothing Then Exit Sub
        Dim SRead As New IO.StringReader(Xml.OuterXml)
        Dt.ReadXml(SRead)
    End Sub

    ''' <summary>
    ''' Returns the next run time of the schedule described by Dr. "Aucune" uses the weekday
    ''' checkboxes and HEURE, and every other value uses FREQUENCE steps counted from
    ''' DATE_APPLICATION. Both branches compare against Now. Any error, an unknown TYPE_FREQUENCE,
    ''' or no checked weekday ends at D31.
    ''' </summary>
    Public Function NextProgExecution(Dr As DataRow) As Date
        Try
            Dim DtExec As Date = Now

            If Dr("TYPE_FREQUENCE") = "Aucune" Then
                'Cas Particulier : Prochaine exécution selon exécution sur les jours de la semaine cochés

                ' Si aucune programmation (Pas de date d'application ni de fréquence) : Heure => Prochain jour de la semaine, ...
                Dim DtHeure As Date = IsNull(Dr("HEURE"), "01/01/1900")
                ' The time of day is kept as "HH:mm" text and later split into hours (chars 0-1)
                ' and minutes (chars 3-4), which are added to a midnight date.
                Dim HHmm As String = DtHeure.ToString("HH:mm")

                'Recherche : Heure à Dimanche semaine en cours
                Dim Js As Short = DtExec.DayOfWeek
                ' Scans from today up to Saturday (DayOfWeek: Sunday=0 … Saturday=6) for the first
                ' checked day whose run time has not yet passed.
                For IJs As Short = Js To 6
                    If DayIsChecked(Dr, IJs) Then
                        DtHeure = DateAdd(DateInterval.Day, IJs - Js, DtExec)
                        ' Round-tripping through the short date string drops the time part,
                        ' leaving midnight of that day.
                        DtHeure = DtHeure.ToShortDateString
                        DtHeure = DtHeure.AddHours(HHmm.Substring(0, 2))
                        Dim NewHeure As Date = DtHeure.AddMinutes(HHmm.Substring(3, 2))
                        ' Using >= means a run time equal to the current instant still counts as
                        ' this run.
                        If NewHeure >= DtExec Then Return NewHeure
                    End If
                Next

                ' Wraps to next week. Example: now Wednesday (3) at 10:00, HEURE 08:30, only
                ' Wednesday checked. The first loop rejects today's 08:30, and here IJs=3 gives
                ' 7-3+3 = 7 days, so the result is next Wednesday at 08:30.
                For IJs As Short = 0 To Js
                    If DayIsChecked(Dr, IJs) Then
                        DtHeure = DateAdd(DateInterval.Day, 7 - Js + IJs, DtExec)
                        DtHeure = DtHeure.ToShortDateString
                        DtHeure = DtHeure.AddHours(HHmm.Substring(0, 2))
                        Return DtHeure.AddMinutes(HHmm.Substring(3, 2))
                    End If
                Next
            Else
                ' A missing FREQUENCE counts as 1 and a missing DATE_APPLICATION as the start of
                ' 2019.
                Dim Frequence As Long = IsNull(Dr("FREQUENCE"), 1)
                Dim DateApplication As Date = IsNull(Dr("DATE_APPLICATION"), CDate("01/01/2019"))

                ' Steps to the first multiple of Frequence after the elapsed unit count. Example
                ' "Heure", Frequence 3, DateDiff 10 hours: Floor(1 + 10/3) = 4, and 4*3 = 12 hours
                ' after DateApplication. At exactly 9 hours the result is also 12, not 9. DateDiff
                ' counts unit boundaries crossed, not full elapsed units.
                Select Case Dr("TYPE_FREQUENCE")
                    Case "Minute" : Return DateAdd(DateInterval.Minute, Math.Floor(1 + (DateDiff(DateInterval.Minute, DateApplication, DtExec) / Frequence)) * Frequence, DateApplication)
                    Case "Heure" : Return DateAdd(DateInterval.Hour, Math.Floor(1 + (DateDiff(DateInterval.Hour, DateApplication, DtExec) / Frequence)) * Frequence, DateApplication)
                    Case "Jour" : Return DateAdd(DateInterval.Day, Math.Floor(1 + (DateDiff(DateInterval.Day, DateApplication, DtExec) / Frequence)) * Frequence, DateApplication)
                    Case "Semaine" : Return DateAdd(DateInterval.WeekOfYear, Math.Floor(1 + (DateDiff(DateInterval.WeekOfYear, DateApplication, DtExec) / Frequence)) * Frequence, DateApplication)
                    Case "Mois" : Return DateAdd(DateInterval.Month, Math.Floor(1 + (DateDiff(DateInterval.Month, DateApplication, DtExec) / Frequence)) * Frequence, DateApplication)
                    Case "Année" : Return DateAdd(DateInterval.Year, Math.Floor(1 + (DateDiff(DateInterval.Year, DateApplication, DtExec) / Frequence)) * Frequence, DateApplication)
                End Select
            End If

        Catch ex As Exception
            ' Logged with no PolyData, so the failure reaches only the Windows event log, and
            ' control falls through to the D31 result.
            WriteErrorInEventLog(Nothing, "NextProgExecution-" + ex.Message)
        End Try
        ' Reached when no branch returned a date.
        Return D31()
    End Function

    ''' <summary>
    ''' Far-future date returned by NextProgExecution when no next run can be computed.
    ''' </summary>
    Public Function D31() As Date
        Return New Date(2100, 12, 31)
    End Function
    ''' <summary>
    ''' Maps a .NET DayOfWeek number (Sunday=0) to the matching French weekday column. A null column
    ''' or an out-of-range number counts as unchecked.
    ''' </summary>
    Private Function DayIsChecked(Dr As DataRow, DayOfWeek As Short) As Boolean
        Select Case DayOfWeek
            Case 0 : Return IsNull(Dr("DIMANCHE"), False)
            Case 1 : Return IsNull(Dr("LUNDI"), False)
            Case 2 : Return IsNull(Dr("MARDI"), False)
            Case 3 : Return IsNull(Dr("MERCREDI"), False)
            Case 4 : Return IsNull(Dr("JEUDI"), False)
            Case 5 : Return IsNull(Dr("VENDREDI"), False)
            Case 6 : Return IsNull(Dr("SAMEDI"), False)
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Appends one row to Dt per non-empty line of Datas, filling columns by position. The
    ''' parameters shadow the module constants of the same name, and the defaults equal SepPgLine
    ''' and SepPgColumn.
    ''' </summary>
    Public Sub LoadDatatableWithStringValue(Dt As DataTable, Datas As String, Optional SepLine As String = "¦", Optional SepColumn As String = "¶")
        If Datas = Nothing Then Exit Sub
        Dim Lines() As String = Datas.Split(SepLine)
        Dim newRow As DataRow
        Dim cols() As String
        For Each Line As String In Lines
            ' A line without a column separator is skipped entirely, so a single-column row needs
            ' a trailing separator to be loaded.
            If Line.Contains(SepColumn) Then
                newRow = Dt.NewRow
                cols = Line.Split(SepColumn)
                For Col As Integer = 0 To cols.Length - 1
                    ' Empty cells keep the column default, and cells beyond the table's column
                    ' count are ignored.
                    If cols(Col) <> "" And newRow.Table.Columns.Count - 1 >= Col Then
                        Try
                            ' Byte-array columns expect space-separated decimal values, e.g. "1 2
                            ' 255" becomes {1, 2, 255}.
                            If newRow.Table.Columns(Col).DataType Is GetType(Byte()) Then
                                If Not IsDBNull(cols(Col)) Then newRow(Col) = GetStringToByte(cols(Col))
                            Else
                                newRow(Col) = cols(Col)
                            End If
                        Catch ex As Exception
                            ' A value that cannot be converted for its column leaves that cell
                            ' unset. The row is still added.
                            Debug.Print(ex.Message)
                        End Try
                    End If
                Next
                Dt.Rows.Add(newRow)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs SQL through Pold and writes the resulting table with the overload below.
    ''' </summary>
    Public Function SaveDataTableToFile(Pold As PolyData, SQL As String, FileName As String, Optional Append As Boolean = False, Optional WithHeader As Boolean = False, Optional Separator As String = ";", Optional OpenFile As Boolean = False, Optional Encoding As System.Text.Encoding = Nothing) As Boolean
        Return SaveDataTableToFile(Pold.GetDataQuery(SQL, False, False, Nothing), FileName, Append, WithHeader, Separator, OpenFile, Encoding)
    End Function
    ''' <summary>
    ''' Writes Dt as delimited text, with one line per row, no quoting or escaping of values, and
    ''' columns listed in HiddenColumn left out. It returns True on success, and also when Dt is
    ''' Nothing because there is nothing to write. It returns False when the file or its folder
    ''' cannot be written.
    ''' </summary>
    Public Function SaveDataTableToFile(Dt As DataTable, FileName As String, Optional Append As Boolean = False, Optional WithHeader As Boolean = False, Optional Separator As String = ";", Optional OpenFile As Boolean = False, Optional Encoding As System.Text.Encoding = Nothing, Optional HiddenColumn As List(Of String) = Nothing) As Boolean
        If Dt Is Nothing Then Return True
        If FileName = "" Then Return False
        If Encoding Is Nothing Then Encoding = System.Text.Encoding.Default
        ' The text "vbtab" in any case selects a tab separator, so a tab can be passed as a
        ' readable setting.
        If Separator.ToLower = "vbtab" Then Separator = vbTab
        Dim StrToAdd As New Text.StringBuilder
        If FileName Is Nothing Then Return True
        If HiddenColumn Is Nothing Then HiddenColumn = New List(Of String)
        ' Creates the folder part of the path (everything before the last "\") when it is missing.
        If FileName.Contains("\") AndAlso Not IO.Directory.Exists(FileName.Substring(0, FileName.LastIndexOf("\"))) Then
            Try
                IO.Directory.CreateDirectory(FileName.Substring(0, FileName.LastIndexOf("\")))
            Catch ex As Exception
                Return False
            End Try
        End If
        If WithHeader Then
            For Each Col As DataColumn In Dt.Columns
                If Not HiddenColumn.Contains(Col.ColumnName) Then StrToAdd.Append(Col.ColumnName + Separator)
            Next
            ' Trims the separator left after the last column of the line.
            If StrToAdd.Length > 0 And Separator.Length > 0 Then StrToAdd.Remove(StrToAdd.Length - Separator.Length, 1)
            StrToAdd.Append(vbCrLf)
        End If
        For Each Row As DataRow In Dt.Rows
            For Each Col As DataColumn In Dt.Columns
                ' Null values are written as empty text.
                If Not HiddenColumn.Contains(Col.ColumnName) Then StrToAdd.Append(IsNull(Row(Col.ColumnName), "").ToString + Separator)
            Next
            If StrToAdd.Length > 0 And Separator.Length > 0 Then StrToAdd.Remove(StrToAdd.Length - Separator.Length, 1)
            StrToAdd.Append(vbCrLf)
        Next
        Try
            ' With Append the text is added to an existing file, otherwise the file is replaced.
            My.Computer.FileSystem.WriteAllText(FileName, StrToAdd.ToString, Append, Encoding)
            Return True
        Catch ex As Exception
            WriteErrorInEventLog(Nothing, "SaveDataTableToFile-" + ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs SQL through Pold and writes the resulting table with the overload below.
    ''' </summary>
    Public Function SaveDataTableToXml(Pold As PolyData, SQL As String, FileName As String, WithSchema As Boolean, OpenFile As Boolean, DataSetName As String, DataTableName As String, Optional Encoding As System.Text.Encoding = Nothing) As Boolean
        Return SaveDataTableToXml(Pold.GetDataQuery(SQL, False, False, Nothing), FileName, WithSchema, OpenFile, DataSetName, DataTableName, Encoding)
    End Function
    Public Function SaveDataTableToXml(Dt As DataTable, FileName As String, WithSchema As Boolean, OpenFile As Boolean, DataSetName As String, DataTableName As String, Optional Encoding As System.Text.Encoding = Nothing) As Boolean
        ' Empty names fall back to "root" for the document element and "data" for each row
        ' element.
        Dim Dts As DataSet = New DataSet(If(DataSetName = "", "root", DataSetName))
        Try
            Dt.TableName = If(DataTableName = "", "data", DataTableName)
            ' The caller's table is renamed and temporarily attached to this DataSet. A DataTable
            ' can belong to only one DataSet, so a table already in another one makes this line
            ' throw.
            Dts.Tables.Add(Dt)
            If FileName.Contains("\") AndAlso Not IO.Directory.Exists(FileName.Substring(0, FileName.LastIndexOf("\"))) Then IO.Directory.CreateDirectory(FileName.Substring(0, FileName.LastIndexOf("\")))
            ' DiffGram keeps row states and original values, while IgnoreSchema writes only the
            ' current data.
            Dts.WriteXml(FileName, IIf(WithSchema, XmlWriteMode.DiffGram, XmlWriteMode.IgnoreSchema))
            ' Detaching the table on both paths lets the caller keep using it or add it to another
            ' DataSet.
            Dts.Tables.Clear()
            Return True
        Catch ex As Exception
            WriteErrorInEventLog(Nothing, "SaveDataTableToXml-" + ex.Message)
            Dts.Tables.Clear()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Case-insensitive lookup of a .NET encoding by name. An unknown name returns Nothing, which
    ''' SaveDataTableToFile then treats as the system default encoding.
    ''' </summary>
    Public Function GetEncodingFromString(Encoding As String) As System.Text.Encoding
        Select Case Encoding.ToLower
            Case "default" : Return System.Text.Encoding.Default
            Case "ascii" : Return System.Text.Encoding.ASCII
            Case "utf7" : Return System.Text.Encoding.UTF7
            Case "utf8" : Return System.Text.Encoding.UTF8
            Case "utf32" : Return System.Text.Encoding.UTF32
            Case "unicode" : Return System.Text.Encoding.Unicode
            Case "bigendianunicode" : Return System.Text.Encoding.BigEndianUnicode
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses space-separated decimal byte values ("10 0 255" gives {10, 0, 255}). An entry outside
    ''' 0-255, or not a number, makes Convert.ToByte throw.
    ''' </summary>
    Public Function GetStringToByte(S As String) As Byte()
        If S = "" Then Return Nothing
        Dim BtReturn As Byte()
        Dim bt As String() = S.Split(" ")
        ReDim BtReturn(bt.Length - 1)
        For I As Integer = 0 To bt.Length - 1
            BtReturn(I) = Convert.ToByte(bt(I))
        Next
        Return BtReturn
    End Function
    ''' <summary>
    ''' Sends one mail and returns True only when the SMTP send succeeds. It makes at most two
    ''' attempts: the first with the server from Pold parameters, and the second with the built-in
    ''' defaults.
    ''' </summary>
    Public Function SendMail(Pold As PolyData, MailTo As String, Subject As String, Optional Body As String = Nothing, Optional Attachments() As String = Nothing, Optional CC As String = Nothing, Optional CCi As String = Nothing, Optional TextBrut As Boolean = False) As Boolean
        Dim ServeurSmtp As String = "ssl0.ovh.net"
        Dim Port As String = "25"
        Dim Login As String = "services@mailer.example"
        Dim MDP As String = "<SMTP_PASSWORD>"
        Dim UtiliseOVH As Boolean = False

        ' Every text argument is first passed through Pold.GetResultTestSQL before it is used.
        MailTo = Pold.GetResultTestSQL(MailTo)

        Subject = Pold.GetResultTestSQL(Subject).Replace(vbCrLf, " ")

        ' LF and CR are each turned into <br>, so "a" CRLF "b" becomes "a<br><br>b".
        Body = Pold.GetResultTestSQL(Body).Replace(vbLf, "<br>").Replace(vbCr, "<br>")

        CC = Pold.GetResultTestSQL(CC)
        CCi = Pold.GetResultTestSQL(CCi)

        If MailTo = Nothing Then Return False
        ' Only a minimal check: the address must contain at least one "@" and one "." somewhere.
        If MailTo.LastIndexOf("@") = -1 Or MailTo.LastIndexOf(".") = -1 Then Return False

        Dim Msg As New Mail.MailMessage
        Try
            Dim ServerSmtpFromIni As String = Pold.GetParameter("Serveur SMTP")
            Dim PortFromIni As String
            Dim UserFromIni As String
            Dim MdpFromIni As String

            ' With no "Serveur SMTP" parameter, all connection settings come from the built-in
            ' defaults. Otherwise port, user and password are read from the related parameters.
            If ServerSmtpFromIni = "" Then
                ServerSmtpFromIni = ServeurSmtp
                PortFromIni = Port
                UserFromIni = Login
                MdpFromIni = MDP
            Else
                PortFromIni = Pold.GetParameter("Serveur SMTP:Port")
                UserFromIni = Pold.GetParameter("Serveur SMTP:Authentification_User")
                MdpFromIni = Pold.GetParameter("Serveur SMTP:Authentification_Password")
            End If

            Dim SenderFromIni As String = Pold.GetParameter("Serveur SMTP:From")
            ' The sender address falls back to the login user when no From parameter is set.
            If SenderFromIni = "" Then SenderFromIni = UserFromIni

            Msg.To.Add(MailTo)
            AddCC(CC, Msg.CC)
            AddCC(CCi, Msg.Bcc)
            Msg.From = New Mail.MailAddress(SenderFromIni)
            Msg.Subject = Subject
            Msg.Body = Body
            Msg.IsBodyHtml = Not TextBrut

            Dim NewSmtp As SmtpClient
            If Attachments IsNot Nothing Then
                For Each Attach As String In Attachments
                    If Attach <> "" Then
                        If IO.File.Exists(Attach) Then
                            Msg.Attachments.Add(New Attachment(Attach))
                        End If
                    End If
                Next
            End If
            ' Loops until a send succeeds or the fallback attempt has also failed.
            Do
                NewSmtp = New SmtpClient(ServerSmtpFromIni)
                Try
                    If PortFromIni <> "" And IsNumeric(PortFromIni) Then NewSmtp.Port = CInt(PortFromIni)
                    ' Credentials and SSL are set only when a user is known. Without a user, the
                    ' client sends anonymously and without SSL.
                    If UserFromIni <> "" Then
                        Dim AuthenticationInfo As New Net.NetworkCredential(UserFromIni, MdpFromIni)
                        NewSmtp.UseDefaultCredentials = False
                        NewSmtp.EnableSsl = True
                        NewSmtp.Credentials = AuthenticationInfo
                    End If

                    ' Replaces the process-wide validation callback on each attempt. It accepts a
                    ' server certificate only when .NET reports no policy errors, and it also
                    ' affects other HTTPS/SSL connections in the process.
                    System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(s, certificate, chain, sslPolicyErrors) sslPolicyErrors = System.Net.Security.SslPolicyErrors.None)

                    NewSmtp.Send(Msg)
                    Msg.Dispose()
                    Return True
                Catch ex As Exception
                    ' Second failure: log through Pold and give up. When the first attempt already
                    ' used the defaults, this second attempt repeats the same settings.
                    If UtiliseOVH = True Then
                        WriteErrorInEventLog(Pold, "SMTPSend-" + ex.Message)
                        Exit Do
                    Else
                        ' First failure: switch to the built-in server, port and credentials and
                        ' try again.
                        UtiliseOVH = True
                        ServerSmtpFromIni = ServeurSmtp
                        PortFromIni = Port
                        UserFromIni = Login
                        MdpFromIni = MDP
                    End If
                End Try
            Loop
        Catch ex As Exception
            WriteErrorInEventLog(Pold, "SendMail-" + ex.Message)
        End Try
        Msg.Dispose()
        Return False
    End Function

    ''' <summary>
    ''' Adds a semicolon-separated list to CC or Bcc. An address that MailMessage rejects, including
    ''' the empty piece after a trailing ";", is skipped silently.
    ''' </summary>
    Private Sub AddCC(EMails As String, Mail As MailAddressCollection)
        If EMails = "" Then Exit Sub
        Dim List As String() = EMails.Split(";")
        For Each EMail As String In List
            Try
                Mail.Add(EMail)
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Reads an XML attribute as text, or as a Decimal when ResultIsNumeric is set. A missing
    ''' element or attribute gives "" or 0, and numeric text that does not parse also gives 0.
    ''' </summary>
    Public Function GetAttribute(Elt As XmlElement, Attribute As String, Optional ResultIsNumeric As Boolean = False) As Object
        If Elt Is Nothing Then Return If(ResultIsNumeric, 0, "")
        Dim S = Elt.GetAttribute(Attribute)
        If ResultIsNumeric Then
            ' Lets "1.5" parse under a culture whose decimal separator is a comma by turning it
            ' into "1,5".
            If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then S = S.Replace(".", ",")
            If S = "" Or Not IsNumeric(S) Then Return 0
            Return CDec(S)
        Else
            Return S
        End If
    End Function
    ''' <summary>
    ''' True only for the six listed integer and floating types. Byte and unsigned types count as
    ''' non-numeric.
    ''' </summary>
    Public Function ColumnIsNumeric(Dc As DataColumn) As Boolean
        If Dc Is Nothing Then Return False
        If {"System.Int32", "System.Int16", "System.Int64", "System.Decimal", "System.Double", "System.Single"}.Contains(Dc.DataType.ToString) Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Default UI colours, kept as public fields that other code reads and can overwrite for the
    ''' whole program.
    ''' </summary>
    Public DefaultBackColorAction As Color = Color.SteelBlue
    Public DefaultForeColorAction As Color = Color.White


    Public DefaultBackColorTitleColumn As Color = Color.DarkGray
    Public DefaultBackColorFixedCell As Color = Color.LightGray

    Public DefaultBackColorFilterBar As Color = Color.Tan

    Public HeaderColor1 As Color = Color.DarkGray
    Public HeaderColor2 As Color = Color.White
    Public HeaderSelector As Color = Color.White

    Public CellDefaultBackColor As Color = Color.White
    Public GroupBackColor As Color = Color.DarkBlue
    Public GroupForeColor As Color = Color.White
    Public CellReadOnlyBackColor As Color = Color.LightGray

    Public CellSelectedBackColor As Color = Color.FromKnownColor(KnownColor.MenuHighlight)
    Public CellSelectedHeaderBackColor As Color = Color.FromKnownColor(KnownColor.GrayText)

    Public DefaultColorArboView As Color = Color.DarkBlue
    Public DefaultColorArboViewExpand As Color = Color.DarkGray

    Public TpDefaultBackColor As Color = Color.LemonChiffon

    Public DefaultBackColorMenu As Color = Color.FromKnownColor(KnownColor.WindowFrame)
    Public DefaultBackColorPolymoprhe As Color = Color.White
    Public DefaultBorderLineColorTitle As Color = Color.White

    Public DefaultBorderLineColorCell As Color = Color.DarkGray

    ''' <summary>
    ''' Turns a stored colour value into a Color, returning DefaultColor for DBNull, Nothing, empty
    ''' text or anything that fails to parse.
    ''' </summary>
    Public Function GetColor(Colorname As Object, DefaultColor As Color) As Color
        Try
            If Colorname Is DBNull.Value Then Return DefaultColor
            ' A numeric value is taken as a packed 32-bit ARGB integer.
            If IsNumeric(Colorname) Then Return Color.FromArgb(CInt(Colorname))
            If Colorname = "" Then Return DefaultColor
            ' ";" and "," become ".", so "200,100,50" is read as RGB(200, 100, 50). "Grey" is
            ' respelled so .NET colour names such as "LightGrey" resolve.
            Colorname = Colorname.ToString.Replace(";", ".").Replace(",", ".").Replace("Grey", "Gray")
            If Colorname.ToString.Contains(".") Then
                Dim RGB As String() = Colorname.ToString.Split(".")
                Return Color.FromArgb(CInt(RGB(0)), CInt(RGB(1)), CInt(RGB(2)))
            Else
                ' An unknown name gives a colour whose ARGB value is 0. Rebuilding from ToArgb
                ' returns a plain ARGB colour rather than a named one.
                Return Color.FromArgb(Color.FromName(Colorname).ToArgb)
            End If
        Catch ex As Exception
            Return DefaultColor
        End Try
    End Function
    ''' <summary>
    ''' Parses "name,size,style", e.g. "Arial,12,bold". Only one style out of bold, italic or
    ''' underline is applied. Text without a size part, or any font error, returns Nothing.
    ''' </summary>
    Public Function GetFontFromString(S As String) As Font
        If S = "" Then Return Nothing
        Try
            Dim FontStyle As New FontStyle
            Dim S0 As String() = S.ToLower.Split(",")
            If S0.Length >= 3 Then
                Select Case S0(2)
                    Case "bold" : FontStyle = FontStyle.Bold
                    Case "italic" : FontStyle = FontStyle.Italic
                    Case "underline" : FontStyle = FontStyle.Underline
                End Select
            End If
            ' A non-numeric size falls back to 10 points.
            Return New Font(S0(0), If(IsNumeric(S0(1)), CSng(S0(1)), 10), FontStyle)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetFilesAssociatesDocs(Pold As PolyData, ByRef I() As String, Dr As DataRow) As String()
        If Not Dr.Table.Columns.Contains("DOC") Then Return I
        If IsNull(Dr("DOC"), "") = "" Then Return I
        Try
            Dim StrSql As String = Dr("DOC")
            Dim Dt As DataTable = Pold.GetDataQuery(StrSql, False, False, Nothing)
            If Dt IsNot Nothing Then
                For IDoc As Integer = 0 To Dt.Rows.Count - 1
                    ' A value containing "*" is a wildcard: the part before the last "\" is the
                    ' folder, and the rest is the file pattern passed to Directory.GetFiles.
                    If Dt.Rows(IDoc)(0).ToString.Contains("*") Then
                        Dim Dir As String = Dt.Rows(IDoc)(0).ToString.Substring(0, Dt.Rows(IDoc)(0).ToString.LastIndexOf("\"))
                        If IO.Directory.Exists(Dir) Then
                            For Each Fic As String In IO.Directory.GetFiles(Dir, Dt.Rows(IDoc)(0).ToString.Substring(Dt.Rows(IDoc)(0).ToString.LastIndexOf("\") + 1))
                                ' Grows the array by one slot for each file found.
                                ReDim Preserve I(I.Length)
                                I(I.Length - 1) = Fic
                            Next
                        End If
                    Else
                        ' Paths without a wildcard are added without checking that the file
                        ' exists.
                        ReDim Preserve I(I.Length)
                        I(I.Length - 1) = Dt.Rows(IDoc)(0).ToString
                    End If
                Next
            End If
        Catch ex As Exception
            WriteErrorInEventLog(Pold, "GetFilesAssociatesDocs-" + ex.Message)
        End Try
        Return I
    End Function
    ''' <summary>
    ''' Exact printer-name match, ignoring case.
    ''' </summary>
    Public Function PrinterIsExists(PrinterName As String) As Boolean
        For Each SPt As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            If PrinterName.ToLower = SPt.ToLower Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Parses space-separated decimal byte values, the same way GetStringToByte does.
    ''' </summary>
    Public Function GetBytesFromBytesString(S As String) As Byte()
        If S = "" Then Return Nothing
        Dim BtReturn As Byte()
        Dim bt As String() = S.Split(" ")
        ReDim BtReturn(bt.Length - 1)
        For I As Integer = 0 To bt.Length - 1
            BtReturn(I) = Convert.ToByte(bt(I))
        Next
        Return BtReturn
    End Function
    ''' <summary>
    ''' A new PrinterSettings starts on the system default printer, so its name is the default
    ''' printer name.
    ''' </summary>
    Public Function GetDefaultPrinter() As String
        Dim PS As New Drawing.Printing.PrinterSettings
        Return PS.PrinterName
    End Function

    ''' <summary>
    ''' Builds a .NET "N" format string whose decimal count matches the stored data. It returns ""
    ''' for a missing table or column, a non-integer-or-Decimal column, or no non-zero value.
    ''' </summary>
    Public Function GetStandardFormatDecimal(Dt As DataTable, FieldName As String) As String
        If Dt Is Nothing Then Return ""
        If Not Dt.Columns.Contains(FieldName) Then Return ""

        Dim ColType As String = Dt.Columns(FieldName).DataType.ToString
        Select Case ColType
            Case "System.Decimal", "System.Int", "System.Int16", "System.Int32", "System.Int64"
                Try
                    ' Uses the first row whose value is non-zero. It is converted with the
                    ' invariant culture so the decimal separator is always ".".
                    Dim S As String = Convert.ToString(Dt.Select("[" + FieldName + "] <> 0")(0)(FieldName), Globalization.CultureInfo.InvariantCulture)
                    Dim S0 As String() = S.Split(".")
                    ' Example: 12.50 in a Decimal column gives "12.50", which splits into two
                    ' parts, so the result is "N2". An integer gives "N0".
                    Return "N" + If(S0.Length = 1, "0", S0(1).Length.ToString)
                Catch ex As Exception
                    Return ""
                End Try
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The stream is left open because an image created by Image.FromStream needs its stream for as
    ''' long as the image is used.
    ''' </summary>
    Public Function GetImageFromBytes(B() As Byte) As System.Drawing.Image
        If B Is Nothing Then Return Nothing
        Try
            Dim MyStream As New System.IO.MemoryStream(B, 0, B.Length)
            Return Drawing.Image.FromStream(MyStream)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shrinks the font in 0.2-point steps until Text, wrapped at Sz.Width, fits in Sz.Height. It
    ''' returns F itself when no shrinking happens, otherwise a new Font that the caller then owns.
    ''' </summary>
    Public Function GetMagicSizeFont(g As Graphics, Text As String, F As Font, Sz As SizeF, MinimumSizeFont As Single) As Font
        If Sz.Width = 0 Then Return F
        If Text = "" Then Return F
        ' A very tall layout box lets the measurement wrap at the target width and report the full
        ' height the text needs.
        Dim SzBase As New SizeF(Sz.Width, 5000)
        Dim RealSize As SizeF = g.MeasureString(Text, F, SzBase)
        Dim FontIn As Font = F
        While RealSize.Height > Sz.Height
            ' The loop stops once the size is below MinimumSizeFont + 0.8. With a minimum of 6 and
            ' a start of 10, the last font is about 6.6 points.
            If F.Size - 0.8 < MinimumSizeFont Then Exit While
            Dim Shrunk As New Font(F.FontFamily, CSng(F.Size - 0.2), F.Style)
            ' Only the fonts made here are disposed, the caller's own font is kept.
            If F IsNot FontIn Then F.Dispose()
            F = Shrunk
            RealSize = g.MeasureString(Text, F, SzBase)
        End While
        Return F
    End Function

    ''' <summary>
    ''' Returns the installed printer whose name matches the built-in Windows PDF printer, ignoring
    ''' case, or "" when it is not installed.
    ''' </summary>
    Public Function GetPrinterPDF() As String
        For Each SPt As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            If SPt.ToLower = "microsoft print to pdf" Then Return SPt
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Evaluates an expression or query on the database and returns its scalar result. If nothing
    ''' comes back, it tries the text as a plain SELECT, then as a boolean condition. When every
    ''' attempt fails, it returns the text unchanged.
    ''' </summary>
    Public Function CompileFunction(Pold As PolyData, FunctionString As String) As Object
        If FunctionString = "" Then Return ""
        Dim SQLQuery As String = FunctionString
        Try
            ' Text without SELECT, EXEC or UPDATE anywhere is treated as arithmetic. Each operand
            ' is multiplied by 1.0 so SQL does decimal division: "5/2" becomes "SELECT 1.0*5/2",
            ' giving 2.5 instead of 2.
            If SQLQuery.ToUpper.IndexOf("SELECT") = -1 And SQLQuery.ToUpper.IndexOf("EXEC") = -1 And SQLQuery.ToUpper.IndexOf("UPDATE") = -1 Then SQLQuery = "SELECT 1.0*" + SQLQuery.Replace("(", "(1.0*")
            Dim Ss As String = Pold.GetDataScalar(SQLQuery)
            ' An empty or missing result moves on to the next form of the query.
            If Ss = Nothing Then
                Ss = Pold.GetDataScalar("SELECT " + FunctionString)
                If Ss = Nothing Then
                    Ss = Pold.GetDataScalar(GetSQLStringCondition(FunctionString, True))
                    If Ss = Nothing Then Return FunctionString
                End If
            End If
            Return Ss
        Catch ex As Exception
            ' The same fallback chain applies when a query throws instead of returning nothing.
            Try
                Return Pold.GetDataScalar("SELECT " + FunctionString)
            Catch ex2 As Exception
                Try
                    Return Pold.GetDataScalar(GetSQLStringCondition(FunctionString, True))
                Catch exe As Exception
                    Return FunctionString
                End Try
            End Try
        End Try
        Return FunctionString
    End Function
    ''' <summary>
    ''' Turns a condition into a SQL query that yields a bit. Known literals return the Boolean
    ''' converted to the text "True" or "False", and IIF or CASE expressions are prefixed with
    ''' SELECT.
    ''' </summary>
    Public Function GetSQLStringCondition(SQL As String, Ask As Boolean) As String
        ' Empty text falls into the False case on the next line.
        If SQL.ToLower = "true" Or SQL = "1" Or SQL.ToLower = "vrai" Or SQL.ToLower = "yes" Then Return True
        If SQL.ToLower = "false" Or SQL = "" Or SQL = "0" Or SQL.ToLower = "faux" Or SQL.ToLower = "no" Then Return False
        If SQL.ToUpper.Trim.StartsWith("IIF") = True Or SQL.ToUpper.Trim.StartsWith("CASE WHEN ") Or SQL.ToUpper.Trim.StartsWith("CASE ") Then SQL = "SELECT " + SQL
        If SQL.ToUpper.StartsWith("SELECT ") = False Then
            ' Example: "A > 2" becomes "SELECT CONVERT(Bit, CASE WHEN A > 2 THEN 1 ELSE 0 END)".
            SQL = "SELECT CONVERT(Bit, CASE WHEN " + SQL + " THEN 1 ELSE 0 END)"
        End If
        Return SQL
    End Function
    ''' <summary>
    ''' Evaluates a condition to a Boolean. Literals such as "TRUE", "NOT 0" or "FAUX" are answered
    ''' without a query, and anything else is run on the database.
    ''' </summary>
    Public Function GetSQLCondition(Pold As PolyData, SQL As String) As Boolean
        ' The whole text is upper-cased before use, including any string literals inside the
        ' condition.
        SQL = SQL.ToUpper
        If {"TRUE", "NOT FALSE", "1", "NOT 0", "VRAI", "NOT FAUX", "YES", "NOT NO"}.Contains(SQL) Then Return True
        If {"FALSE", "NOT TRUE", "0", "NOT 1", "FAUX", "NOT VRAI", "NO", "NOT YES"}.Contains(SQL) Then Return False

        ' A bit result converts to "True" or "False" here. An empty or missing result means false.
        SQL = Pold.GetDataScalar(GetSQLStringCondition(SQL, False))
        If SQL = "" Then Return False
        Try
            If SQL.ToLower = "true" Or SQL = "1" Or SQL.ToLower = "vrai" Or SQL.ToLower = "yes" Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a new Regex on each call and returns its MatchCollection typed as Object.
    ''' </summary>
    Public Function GetRegexMatchCollection(Datas As String, Regex As String) As Object
        Dim Rgx As New Text.RegularExpressions.Regex(Regex)
        Return Rgx.Matches(Datas)
    End Function

    ''' <summary>
    ''' Returns the distinct texts found between top-level braces, in order of first appearance.
    ''' Nested braces stay part of the item. Example: "a{x}b{y{z}}{x}" gives "x" and "y{z}".
    ''' </summary>
    Public Function GetAccodance(value As String) As List(Of String)
        Dim LRet As New List(Of String)
        If value.IndexOf("{") = -1 Then Return LRet
        ' Text before the first "{" is dropped so the scan starts at an opening brace.
        value = value.Substring(value.IndexOf("{"))
        Dim Nb As Integer = 0
        Dim DeItem As Integer
        For I As Integer = 0 To value.Length - 1
            If value(I) = "{" Then
                Nb += 1
                If Nb = 1 Then DeItem = I + 1
            Else
                If value(I) = "}" Then
                    If Nb = 1 Then
                        If Not LRet.Contains(value.Substring(DeItem, I - DeItem)) Then LRet.Add(value.Substring(DeItem, I - DeItem))
                        Nb = 0
                    Else
                        Nb -= 1
                    End If
                End If
            End If
        Next
        Return LRet
    End Function
    ''' <summary>
    ''' Rotates the point (x, y) around the centre of r by angle degrees. A positive angle turns
    ''' clockwise on screen.
    ''' </summary>
    Public Function GetxyFromRotation(r As RectangleF, x As Decimal, y As Decimal, angle As Decimal) As PointF
        ' An empty rectangle means there is no centre, so the point is returned unrotated.
        If r = Nothing Then Return New PointF(x, y)
        Dim rcx As Decimal = r.Left + (r.Width / 2)
        Dim rcy As Decimal = r.Top + (r.Height / 2)
        ' The y values are negated to work in a y-up frame, and the rotation uses the negated
        ' angle.
        y = y * -1
        rcy = rcy * -1
        angle = angle * Math.PI / 180 * -1
        ' Abs maps the y-up result back to screen coordinates. Example: r = (0, 0, 2, 2), point
        ' (2, 1), 90° gives (1, 2), moving from right of centre to below it.
        Return New PointF(rcx + x * Math.Cos(angle) - rcx * Math.Cos(angle) - y * Math.Sin(angle) + rcy * Math.Sin(angle),
                          Math.Abs(rcy + y * Math.Cos(angle) - rcy * Math.Cos(angle) + x * Math.Sin(angle) - rcx * Math.Sin(angle)))
    End Function
    ''' <summary>
    ''' Retourne une image mis à l'échelle
    ''' </summary>
    ''' <param name="Bmp">Objet image à modifier</param>
    ''' <param name="Width">Largeur de l'image modifiée</param>
    ''' <param name="Height">Hauteur de l'image modifiée</param>
    ''' <param name="Resolution">Résolution de l'image résultante</param>
    ''' <returns>Image modifiée</returns>
    Public Function GetScalesImage(Bmp As Bitmap, Width As Decimal, Height As Decimal, Resolution As Integer) As Bitmap
        ' Draws Bmp stretched to Width × Height with bicubic interpolation and stamps the given
        ' DPI. Graphics.FromImage throws for indexed pixel formats, which lands in the Catch.
        Try
            Dim NewBmp As New Bitmap(CInt(Width), CInt(Height), Bmp.PixelFormat)
            Dim g As Graphics = Graphics.FromImage(NewBmp)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(Bmp, New RectangleF(0, 0, Width, Height))
            NewBmp.SetResolution(Resolution, Resolution)
            g.Dispose()
            Return NewBmp
        Catch ex As Exception
        End Try
        ' On any failure the original bitmap is returned, not a copy.
        Return Bmp
    End Function
    ''' <summary>
    ''' Measures text with GDI+. A width of -1 means no wrapping, and a non-empty SizeBase takes
    ''' priority over width.
    ''' </summary>
    Public Function GetSizeString(S As String, F As Font, Optional width As Single = -1, Optional Ft As StringFormat = Nothing, Optional SizeBase As SizeF = Nothing) As SizeF
        Try
            ' A temporary Panel supplies a Graphics for measuring, and both are disposed when the
            ' block ends.
            Using Pnl As New Panel, g As Graphics = Pnl.CreateGraphics
                If SizeBase = Nothing Then
                    If width = -1 Then
                        Return g.MeasureString(S, F)
                    Else
                        Return g.MeasureString(S, F, CInt(width), Ft)
                    End If
                Else
                    Return g.MeasureString(S, F, SizeBase, Ft)
                End If
            End Using
        Catch ex As Exception
            ' On failure it returns a guessed size, which keeps the width argument (-1 when none
            ' was given).
            Return New SizeF(width, 30)
        End Try
    End Function
    ''' <summary>
    ''' Retourne un objet image à partir d'une URL via une API REST
    ''' </summary>
    ''' <param name="URL">URL d'interrogation de l'API restreinte : "https://maps.googleapis.com/maps/api/staticmap?center=45.763420,4.834277&zoom=15&size=640x300&maptype=satellite"</param>
    ''' <returns>Objet image</returns>
    Public Function GetImageFromApi(URL As String) As Drawing.Image
        ' Downloads the raw bytes with WebClient and decodes them as an image. A network or
        ' decoding error returns Nothing.
        Try
            Dim Wc As New Net.WebClient()
            Dim B As Byte() = Wc.DownloadData(URL)
            Wc.Dispose()
            Dim Ms As System.IO.MemoryStream = New System.IO.MemoryStream(B)
            ' The memory stream stays open because the decoded image depends on it.
            Return Drawing.Image.FromStream(Ms)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Coupe une image par rapport à sa taille courante
    ''' </summary>
    ''' <param name="Bmp">Image à couper</param>
    ''' <param name="Width">Largeur en sortie</param>
    ''' <param name="Height">Hauteur en sortie</param>
    ''' <returns>Image résultante</returns>
    Public Function GetCutImage(Bmp As Bitmap, Width As Decimal, Height As Decimal) As Bitmap
        ' Copies the top-left Width × Height pixel region of Bmp, without scaling, into a new
        ' bitmap of the same pixel format.
        Dim NewBmp As New Bitmap(CInt(Width), CInt(Height), Bmp.PixelFormat)
        Dim g As Graphics = Graphics.FromImage(NewBmp)
        Dim Rect As New Rectangle(0, 0, Width, Height)
        ' The source rectangle is given in pixels, so the copy is taken one-to-one from the
        ' source.
        g.DrawImage(Bmp, Rect, 0, 0, Width, Height, GraphicsUnit.Pixel)
        g.Dispose()
        Return NewBmp
    End Function
End Module
