Imports System.Text.RegularExpressions

''' <summary>
''' Crystal reports through the engine stand-in, whose report files are text
''' definitions and whose exports and prints are those lines with the values applied.
''' </summary>
<Collection("Hosts")>
Public Class CrystalTests
    ''' <summary>
    ''' The Hosts instance is shared by every class in the "Hosts" collection. Database, mail folder
    ''' and report folder are therefore common to all tests, and assertions look for this test's own
    ''' mark rather than counting results.
    ''' </summary>
    Private ReadOnly H As Hosts
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own tick mark to find its
    ''' mail, print or row among those that other tests left behind.
    ''' </summary>
    Private ReadOnly Id As String = Now.Ticks.ToString 'digits only: cairo draws "ff" as one glyph

    Public Sub New(H As Hosts)
        Me.H = H
    End Sub

    <Fact>
    Public Sub EtatActionMailsTheExport()
        ' The TABLE line carries a logon of its own. The expected export below shows it replaced
        ' by the fixture's server, the MiriNix database and user sa.
        Report("mailer.rpt", "PARAMETER|Client|StringField", "TABLE|V_CLIENT|ancien|base|dbo")
        ' The action parameters are the report name, then ChrW(165)-separated blocks: the "Client"
        ' report parameter with the mark as its value, then the "¶"-joined parameter row that asks
        ' for a mail.
        Etat("mailer.rpt" & ChrW(165) & "Client¶" & Id & "¶" & ChrW(165) & Params("TYPE", "envoi par mail", "EMAIL", "paul@example.org", "SUBJECT", "Etat " & Id))
        ' Action lists run on a task of their own, so the mail is polled for up to 20 seconds.
        Assert.True(Hosts.WaitFor(Function() Mail(Id) IsNot Nothing))
        Assert.Contains("To: paul@example.org", Mail(Id))
        Dim Lines = {"EXPORT|PortableDocFormat", "PARAMETER|Client|StringField||" & Id, "TABLE|V_CLIENT|" & H.Server & "|MiriNix|sa"}
        Assert.Equal(Lines, Attached(Mail(Id)))
        ' The attachment is also left as mailer.pdf under Temp\MiriNix in the report folder, the
        ' default output place that Exec reads as well.
        Assert.Equal(Lines, File.ReadAllLines(Path.Combine(H.ReportDir, "Temp", "MiriNix", "mailer.pdf")))
    End Sub

    <Fact>
    Public Sub ReportMessagePrints()
        Report("printed.rpt", "PARAMETER|Client|StringField", "TABLE|V_CLIENT")
        ' The "Ð"-joined REPORT message carries the report path, printer, action, a copy count of
        ' 2, an INSERT statement to run, then the parameter as "Client,<mark>,0".
        H.Message("REPORT:" & String.Join("Ð", H.ReportDir & "\printed.rpt", "Microsoft Print to PDF", "imprimer", "2", "1",
                  "INSERT SYS_PARAMETRE (SYS_PARAMETRE, VALEUR) SELECT 'Trace " & Id & "', 'Imprimé'", "", "", "", "", "", "", "", "", "", "Client," & Id & ",0"))
        ' ScrutMessage handles the queued MESSAGE row on this thread, so the checks below need no
        ' waiting except for the print job.
        H.Db.ScrutMessage()
        Dim P = Printed(Id)
        Assert.Equal("Microsoft Print to PDF", P(0))
        ' Each printed copy repeats the parameter line, so two matches mean two copies.
        Assert.Equal(2, Regex.Matches(P(1), "Client\|StringField\|\|" & Id).Count) '2 copies
        ' The message's SQL field was executed: its INSERT is what makes the Trace parameter
        ' readable.
        Assert.Equal("Imprimé", H.Pold.GetParameter("Trace " & Id))
        ' A handled message must leave no row in MESSAGE.
        Assert.Equal(0, CInt(H.Scalar("SELECT COUNT(*) FROM MESSAGE WHERE MESSAGE LIKE '%" & Id & "%'")))
    End Sub

    <Fact>
    Public Sub DispatchMailsEachRow()
        Report("dispatch.rpt", "PARAMETER|Client|StringField", "PARAMETER|Titre|StringField", "TABLE|V_CLIENT")
        ' The Client parameter is a query of two rows. Per row, the assertions expect one mail
        ' built from it: To from M, Cc from CC, subject from S, attachment name from P, and
        ' parameter value from C.
        Dim Sql = "SELECT 'C1' AS C, 'a@example.org' AS M, 'A" & Id & "' AS S, 'Corps' AS B, 'facture-C1.pdf' AS P, 'c@example.org' AS CC " &
                  "UNION ALL SELECT 'C2', 'b@example.org', 'B" & Id & "', 'Corps', 'facture-C2.pdf', 'd@example.org'"
        ' With the cell after the query set to True, the query's rows are sent one mail each,
        ' while Titre is a plain value applied to every mail.
        Etat("dispatch.rpt" & ChrW(165) & "Client¶" & Sql & "¶True¦Titre¶T" & Id & "¶" & ChrW(165) & Params("TYPE", "envoi par mail", "EMAIL", "paul@example.org", "SUBJECT", Id))
        ' The test waits for the second row's mail, and the loop then reads both.
        Assert.True(Hosts.WaitFor(Function() Mail("B" & Id) IsNot Nothing))
        ' Each array holds the subject prefix, the To local part, the Cc local part and the client
        ' code of one query row.
        For Each R In {({"A", "a", "c", "C1"}), ({"B", "b", "d", "C2"})}
            Dim M = Mail(R(0) & Id)
            Assert.Contains("To: " & R(1) & "@example.org", M)
            Assert.Contains("Cc: " & R(2) & "@example.org", M)
            Assert.Contains("filename=facture-" & R(3) & ".pdf", M)
            Assert.Equal({"EXPORT|PortableDocFormat", "PARAMETER|Client|StringField||" & R(3), "PARAMETER|Titre|StringField||T" & Id, "TABLE|V_CLIENT|" & H.Server & "|MiriNix|sa"}, Attached(M))
        Next
        ' No mail uses the action's own subject (the bare mark), so the per-row subjects replaced
        ' it and no combined mail was sent.
        Assert.Null(Mail("Subject: " & Id))
    End Sub

    <Fact>
    Public Sub LinksFillTheParameters()
        Dim G = Guid.NewGuid.ToString
        ' Ten main-report parameters, where Pays has "FR;BE" in its fourth field, then a subreport
        ' with a parameter of its own. Every TABLE line starts with a dummy logon.
        Report("regles.rpt", "PARAMETER|Qui|StringField", "PARAMETER|Le|DateTimeField", "PARAMETER|Liste|StringField", "PARAMETER|Id|StringField",
               "PARAMETER|Actif|BooleanField", "PARAMETER|Vide|BooleanField", "PARAMETER|Du|DateField", "PARAMETER|Pays|StringField|FR;BE",
               "PARAMETER|Au|DateField", "PARAMETER|Clos|BooleanField", "TABLE|V_A|s|b|u", "SUBREPORT|Sous", "PARAMETER|Lien|DateField", "TABLE|V_B|s|b|u")
        Dim DtL = GetReportLinks()
        ' Each link row is name, value and False. SQL-like values are evaluated (user_name() gives
        ' "dbo", "2 > 1" gives True), a "|" list becomes ";"-joined with quotes dropped, and a
        ' GUID gets braces. Nothing gives False or 01/01/1900, and "Inconnu" matches no parameter
        ' and yields no line.
        For Each L In {({"Qui", "user_name()"}), ({"Le", "GETDATE()"}), ({"Liste", "'a'|b|" & G}), ({"Id", G}), ({"Actif", "2 > 1"}), ({"Vide", Nothing}), ({"Du", Nothing}), ({"Inconnu", "x"})}
            DtL.Rows.Add(L(0), L(1), False)
        Next
        Dim Out = Exec("regles.rpt", DtL)
        Assert.Equal({"EXPORT|PortableDocFormat", "PARAMETER|Qui|StringField||dbo"}, Out.Take(2))
        ' Only the date part of GETDATE() is compared, in invariant MM/dd/yyyy form.
        Assert.StartsWith("PARAMETER|Le|DateTimeField||" & Now.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture), Out(2))
        ' Unlinked parameters get the same defaults as Nothing, Pays keeps its default as value,
        ' the subreport's Lien stays unset, and subreport tables get the logon too.
        Assert.Equal({"PARAMETER|Liste|StringField||a;b;{" & G & "}", "PARAMETER|Id|StringField||{" & G & "}", "PARAMETER|Actif|BooleanField||True",
                      "PARAMETER|Vide|BooleanField||False", "PARAMETER|Du|DateField||01/01/1900", "PARAMETER|Pays|StringField|FR;BE|FR;BE",
                      "PARAMETER|Au|DateField||01/01/1900", "PARAMETER|Clos|BooleanField||False", "TABLE|V_A|" & H.Server & "|MiriNix|sa",
                      "SUBREPORT|Sous", "PARAMETER|Lien|DateField", "TABLE|V_B|" & H.Server & "|MiriNix|sa"}, Out.Skip(3))
    End Sub

    <Fact>
    Public Sub ExportGoesWhereNamed()
        Report("sortie.rpt", "TABLE|V_A")
        Dim Temp = Path.Combine(H.ReportDir, "Temp", "MiriNix")
        Directory.CreateDirectory(Temp)
        ' A stale file with the target name must be overwritten, not kept.
        File.WriteAllText(Path.Combine(Temp, "sortie.xls"), "ancien")
        ' PDFNAME given as a query returning a bare name lands in the default Temp\MiriNix folder,
        ' and the .xls extension selects the Excel export.
        Exec("sortie.rpt", GetReportLinks(), "PDFNAME", "SELECT 'sortie.xls'")
        Assert.Equal("EXPORT|Excel", File.ReadAllLines(Path.Combine(Temp, "sortie.xls"))(0))
        ' A full path is used as given: the sorties folder did not exist before. The .doc
        ' extension selects WordForWindows, and mail without an address is only journaled.
        Exec("sortie.rpt", GetReportLinks(), "PDFNAME", H.Folder & "\sorties\" & Id & ".doc", "TYPE", "envoi par mail")
        Assert.Equal("EXPORT|WordForWindows", File.ReadAllLines(Path.Combine(H.Folder, "sorties", Id & ".doc"))(0))
        Assert.Contains("Envoi du document " & H.Folder & "\sorties\" & Id & ".doc par mail impossible car Mail non renseigné", H.Journal())
    End Sub

    <Fact>
    Public Sub PrinterFallbacks()
        Report("imprimantes.rpt", "PARAMETER|Client|StringField")
        Dim DtL = GetReportLinks()
        DtL.Rows.Add("Client", "N" & Id, False)
        ' A printer name the host lacks falls back to the "PDF" queue.
        Exec("imprimantes.rpt", DtL, "TYPE", "imprimer", "IMP", "Nulle part", "COPY", "2")
        Assert.Equal("PDF", Printed("N" & Id)(0))
        'Settings that do not load are journaled, and the copies are printed on IMP (cups-pdf shows collated ones)
        DtL.Rows(0)("VALUE") = "S" & Id
        ' The three bytes are not serialized settings, so the load error is journaled and IMP with
        ' COPY 3 apply.
        Exec("imprimantes.rpt", DtL, "TYPE", "imprimer", "IMP", "Microsoft Print to PDF", "COPY", "3", "ASSCOPY", True, "PRINTER_SETTINGS", New Byte() {1, 2, 3})
        Dim P = Printed("S" & Id)
        Assert.Equal("Microsoft Print to PDF", P(0))
        Assert.Equal(3, Regex.Matches(P(1), "S" & Id).Count)
        Assert.Contains("Erreur dans le chargement des paramètres de l'imprimante.", H.Journal())
        'Saved settings give the printer and the copies
        DtL.Rows(0)("VALUE") = "P" & Id
        Dim Ms As New MemoryStream
        Dim Ps As New Drawing.Printing.PrinterSettings With {.PrinterName = "Microsoft Print to PDF", .Copies = 2, .Collate = True}
        ' Settings serialized with BinaryFormatter in a PolyPrinterSetting. Their printer and two
        ' copies override IMP "PDF", and no COPY is given.
        Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(Ms, New PolyPrinterSetting(Ps))
        Exec("imprimantes.rpt", DtL, "TYPE", "imprimer", "IMP", "PDF", "PRINTER_SETTINGS", Ms.ToArray)
        P = Printed("P" & Id)
        Assert.Equal("Microsoft Print to PDF", P(0))
        Assert.Equal(2, Regex.Matches(P(1), "P" & Id).Count)
    End Sub

    <Fact>
    Public Sub MissingReportIsOnlyJournaled()
        ' A REPORT message for a report file that does not exist, asking for a mail.
        H.Message("REPORT:" & String.Join("Ð", H.ReportDir & "\absent.rpt", "", "envoi par mail", "", "", "", "", "", "paul@example.org", "", "", "", "Absent " & Id, "", "", "Client,1,0"))
        H.Db.ScrutMessage()
        Assert.Contains("ActionReport:Fichier " & H.ReportDir & "\absent.rptinexistant", H.Journal())
        ' Nothing is exported and no mail is sent; the failure is only journaled.
        Assert.False(File.Exists(Path.Combine(H.ReportDir, "Temp", "MiriNix", "absent.pdf")))
        Assert.Null(Mail(Id))
        Dim Pp As New PolyPrint With {.Pold = H.Pold}
        ' On a missing file GetQuery returns "Er:" plus the text that UpdateField returns alone.
        Assert.Equal("Er:Erreur sur Etat", Pp.GetQuery(H.ReportDir & "\absent.rpt"))
        Assert.Equal("Erreur sur Etat", Pp.UpdateField(H.ReportDir & "\absent.rpt"))
    End Sub

    <Fact>
    Public Sub GetQueryAndUpdateField()
        ' The same table appears twice, with different case, once before SUBREPORT and once after,
        ' plus a MESSAGE table line.
        Dim Lines = {"PARAMETER|Client|StringField|A", "TABLE|Image_Traitement_Table_Image|s|b|u", "TABLE|MESSAGE|s|b|u", "SUBREPORT|Sous", "TABLE|image_traitement_table_image|s|b|u"}
        Dim F = Report("vues.rpt", Lines)
        Dim Pp As New PolyPrint With {.Pold = H.Pold}
        ' Only the two image-table lines are listed, after an "Ok:" prefix, each ending in vbLf.
        ' The number is 0 for the line before SUBREPORT and 1 for the one after it.
        Assert.Equal("Ok:Image_Traitement_Table_Image;0" & vbLf & "image_traitement_table_image;1" & vbLf, Pp.GetQuery(F))
        Assert.Equal("Ok:", Pp.UpdateField(F))
        ' UpdateField first copies the untouched definition to vues.old beside the report.
        Assert.Equal(Lines, File.ReadAllLines(Path.Combine(H.ReportDir, "vues.old")))
        Dim Logon = "|" & H.Server & "|MiriNix|sa"
        ' Each TABLE line then gets the connection's logon, while PARAMETER and SUBREPORT lines
        ' stay as they were.
        Assert.Equal({Lines(0), "TABLE|Image_Traitement_Table_Image" & Logon, "TABLE|MESSAGE" & Logon, Lines(3), "TABLE|image_traitement_table_image" & Logon}, File.ReadAllLines(F))
    End Sub

    ' Writes a report definition and gives its name as the program joins it
    Private Function Report(Name As String, ParamArray Lines() As String) As String
        File.WriteAllLines(Path.Combine(H.ReportDir, Name), Lines)
        Return H.ReportDir & "\" & Name
    End Function

    ' An action list of one "etat" row, as Actions.Action gets it from POLYMENU3
    Private Sub Etat(Parameters As String)
        Dim D As New XmlDocument
        ' A single ACTION "etat" row wrapped the way Actions.Action reads an action list.
        D.LoadXml("<actions><actionlist><DocumentElement><actionlist><ACTION>etat</ACTION><PARAMETERS/></actionlist></DocumentElement></actionlist></actions>")
        ' InnerText escapes the parameter string, so its separators reach Action unchanged.
        D.SelectSingleNode("//PARAMETERS").InnerText = Parameters
        Call New Actions(H.Pold).Action(D.DocumentElement)
    End Sub

    ' The parameter row of an "etat" action: "¶"-separated cells in GetReportParams' order
    Private Function Params(ParamArray NameValues() As String) As String
        Dim Cols = GetReportParams().Columns
        ' One cell for each column of GetReportParams. Unnamed cells stay Nothing, which
        ' String.Join writes as empty.
        Dim Cells(Cols.Count - 1) As String
        For I = 0 To NameValues.Length - 1 Step 2
            ' Names and values alternate. A name that is not a column gives Nothing from the
            ' collection, so .Ordinal throws.
            Cells(Cols(NameValues(I)).Ordinal) = NameValues(I + 1)
        Next
        Return String.Join("¶", Cells)
    End Function

    ' Runs PolyPrint.ExecReport with the given parameter cells and gives the lines exported by default
    Private Function Exec(Name As String, DtL As DataTable, ParamArray NameValues() As Object) As String()
        ' A fresh GetReportParams table gets one row with default values, and the given cells are
        ' then set by column name.
        Dim DrP = GetReportParams().Rows.Add()
        For I = 0 To NameValues.Length - 1 Step 2
            DrP(NameValues(I)) = NameValues(I + 1)
        Next
        ' ExecReport runs on this thread, so its output exists once it returns.
        Call New PolyPrint With {.Pold = H.Pold}.ExecReport(H.ReportDir & "\" & Name, DrP, DtL)
        Dim Out = Path.Combine(H.ReportDir, "Temp", "MiriNix", Path.ChangeExtension(Name, "pdf"))
        ' Nothing when ExecReport wrote no default export, for instance when it printed or PDFNAME
        ' named another place.
        Return If(File.Exists(Out), File.ReadAllLines(Out), Nothing)
    End Function

    Private Function Mail(Text As String) As String
        ' The oldest mail whose raw text, headers included, contains Text, or Nothing.
        Return H.Mails().FirstOrDefault(Function(M) M.Contains(Text))
    End Function

    Private Function Attached(Mail As String) As String()
        ' Takes the base64 body that follows the first "filename=" header and its blank line. The
        ' body's line breaks are matched as part of it, and FromBase64String ignores them.
        Dim B64 = Regex.Match(Mail, "filename=.*?\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)").Groups(1).Value
        ' The decoded attachment is compared line by line, with trailing whitespace trimmed before
        ' the split on LF.
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(B64)).TrimEnd.Split(ChrW(10))
    End Function

    ' The CUPS queue and the text of the printed PDF holding Text (cups-pdf names it ...job_<n>.pdf)
    Private Function Printed(Text As String) As String()
        Dim Found As String() = Nothing
        Assert.True(Hosts.WaitFor(Function()
                                      For Each F In Directory.GetFiles(Environment.GetEnvironmentVariable("CUPS_PDF_OUT"), "*.pdf")
                                          ' pdftotext writes each PDF's text to standard output;
                                          ' -layout keeps one definition line per printed line.
                                          Dim S = Hosts.Run("pdftotext", "-layout """ & F & """ -")
                                          If S.Contains(Text) Then
                                              ' cups-pdf names the file after its job number,
                                              ' which links it to a line of lpstat.
                                              Dim Job = Regex.Match(F, "job_(\d+)\.pdf$").Groups(1).Value
                                              ' Completed jobs are listed as "<queue>-<job> ...";
                                              ' the queue name is taken from the line of this job
                                              ' and URL-unescaped.
                                              Found = {Uri.UnescapeDataString(Regex.Match(Hosts.Run("lpstat", "-W completed -o"), "^(\S+)-" & Job & " ", RegexOptions.Multiline).Groups(1).Value), S}
                                              ' A PDF whose job is not yet listed gives an empty
                                              ' queue, so the poll goes on.
                                              Return Found(0) <> ""
                                          End If
                                      Next
                                      Return False
                                  End Function))
        Return Found
    End Function
End Class
