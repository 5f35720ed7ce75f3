Imports System.Text.RegularExpressions

''' <summary>
''' PolyReportBuild renders POLYREPORT layouts over the database (rows of Dt read
''' back), prints them and shows them; Actions drives its outputs.
''' </summary>
<Collection("Hosts")>
Public Class PolyReportTests
    Private ReadOnly H As Hosts
    Private Shared Made As Boolean

    Public Sub New(H As Hosts)
        Me.H = H
        ' xUnit builds a new instance of the class for each test, so this shared flag lets only
        ' the first constructor create and fill PR_LIGNE.
        If Made Then Return
        Made = True
        H.Exec("CREATE TABLE PR_LIGNE (CLIENT NVARCHAR(50), ARTICLE NVARCHAR(50), MONTANT DECIMAL(10,2), QTE INT)")
        For I = 1 To 30
            H.Exec("INSERT INTO PR_LIGNE (CLIENT, ARTICLE, MONTANT, QTE) VALUES (@P0, @P1, @P2, @P3)", If(I <= 20, "Alpha", "Beta"), "Art" & I, I * 1.5D, I)
        Next
    End Sub

    Private Sub Layout(Id As String, Body As String, Optional Sql As String = "SELECT * FROM PR_LIGNE", Optional Setting As String = "")
        ' Deleting first lets a test store a layout again under the same ID. The body goes inside
        ' params with isnewdim and a 10 mm margin on every side.
        H.Exec("DELETE FROM POLYREPORT WHERE ID = @P0", Id)
        H.Exec("INSERT INTO POLYREPORT (ID, XML) VALUES (@P0, @P1)", Id, "<polyreport><params isnewdim=""true""><sql>" & Sql & "</sql><printersetting>" &
               "<marge left=""10"" top=""10"" right=""10"" bottom=""10""/>" & Setting & "</printersetting></params>" & Body & "</polyreport>")
    End Sub

    Private Function Render(Id As String, Body As String, Filter As String, Optional Sql As String = "SELECT * FROM PR_LIGNE") As PolyReportBuild
        Layout(Id, Body, Sql)
        ' The filter is handed to the builder as a row condition on the layout's SQL, such as "QTE
        ' <= 3".
        Return New PolyReportBuild(Id, Filter, H.Pold)
    End Function

    Private Shared Function D(Height As Integer, Cells As String) As String
        Return "<details><detail height=""" & Height & """>" & Cells & "</detail></details>"
    End Function

    Private Shared ReadOnly PageHeader As String = "<pageheader height=""10"">" & C(0, 80, "Page {pagenumber}/{totalpagecount}") & "</pageheader>"

    ' A cell 8 mm high at the top of its section; left and width in mm.
    Private Shared Function C(Left As Integer, Width As Integer, Text As String, Optional Attributes As String = "") As String
        Return "<cell left=""" & Left & """ top=""0"" width=""" & Width & """ height=""8"" " & Attributes & ">" & Text & "</cell>"
    End Function

    ' The values placed on a page, top to bottom, left to right (frames left out).
    Private Shared Function Page(P As PolyReportBuild, N As Integer) As String
        ' Rows are sorted by Y then X, and empty values are dropped so frames and lines add
        ' nothing. A page with no values yields "", which is how a missing page is checked.
        Return String.Join("|", P.Dt.Select("PAGE = " & N, "Y, X").Select(Function(r) r("VALUE").ToString).Where(Function(v) v <> ""))
    End Function

    Private Shared Function Row(P As PolyReportBuild, Value As String) As DataRow
        ' The value is put between single quotes in the filter, so it must hold none itself. The
        ' row must exist, or indexing the empty result throws.
        Return P.Dt.Select("VALUE = '" & Value & "'")(0)
    End Function

    ' PARAMETERS of a polyreport action: one row of Actions.GetPolyReportParams, by position.
    Private Shared Function Params(ParamArray Values() As String) As String
        ' ¶ separates the fields of a row and ¦ ends it, the format that
        ' LoadDatatableWithStringValue reads by position.
        Return String.Join("¶", Values) & "¶¦"
    End Function

    ' The text of a printed file (PostScript or PDF), read back by Ghostscript.
    Private Shared Function Text(File As String) As String
        ' Every run of whitespace collapses to one space, so a line break in the output matches a
        ' space in the expected text; this is why a file with one line reads back as " Art1 Alpha
        ' ".
        Return Regex.Replace(Hosts.Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=txtwrite -sOutputFile=- """ & File & """"), "\s+", " ")
    End Function

    <Fact>
    Public Sub PolyReportMessageExportsPdf()
        ' linefeed="after" puts each CLIENT group on its own page. With the filter QTE IN (1, 2,
        ' 21), Alpha holds Art1 and Art2 on page 1 and Beta holds Art21 on page 2.
        Layout("EXPORT", PageHeader & "<group fieldname=""CLIENT"" linefeed=""after"">" &
               "<headers><header height=""10"">" & C(0, 50, "{CLIENT}") & "</header></headers>" & D(8, C(0, 50, "{ARTICLE}")) & "</group>")
        Dim F As String = Path.Combine(H.Folder, "export", "export.pdf")
        ' The report ID is the first field, the filter the second and the action the fifth. The
        ' eighth field is a SQL statement run as well, shown by the "trace" parameter. The
        ' fourteenth field is the output file, given with backslashes.
        H.Message("POLYREPORT:" & Params("EXPORT", "QTE IN (1, 2, 21)", "", "", "Export PDF", "", "", "INSERT INTO SYS_PARAMETRE VALUES ('EXPORT', 'trace')", "", "", "", "", "", F.Replace("/", "\")))
        H.Db.ScrutMessage()
        Assert.Contains("Page 1/2 Alpha Art1 Art2 Page 2/2 Beta Art21", Text(F))
        Assert.Equal("trace", H.Pold.GetParameter("EXPORT"))
    End Sub

    <Fact>
    Public Sub ControlPaintsCurrentPage()
        ' Each detail is 25 mm high: a yellow cell 50 mm wide, then a 20 × 20 mm QR code cell at
        ' 60 mm.
        Layout("SCREEN", D(25, C(0, 50, "{ARTICLE}", "backcolor=""Yellow""") & "<cell left=""60"" top=""0"" width=""20"" height=""20"" qrcode=""true"">{ARTICLE}</cell>"))
        ' PolyReportBuild is a control. It is hosted on a shown form and painted into a bitmap of
        ' its own size.
        Using F As New Windows.Forms.Form, P As New PolyReportBuild("SCREEN", "QTE <= 3", H.Pold)
            F.Controls.Add(P)
            F.Show()
            Using B As New Bitmap(P.Width, P.Height)
                P.DrawToBitmap(B, New Rectangle(0, 0, P.Width, P.Height))
                Assert.Equal(Color.Yellow.ToArgb, B.GetPixel(150, 45).ToArgb)
                ' The QR code of the first row, fetched from QRCodeLink, has dark and light modules.
                Dim Dark = Enumerable.Range(280, 70).Count(Function(x) B.GetPixel(x, 80).R < 100)
                ' Between 10 and 60 of the 70 pixels on that row must be dark, so the QR image is
                ' neither blank nor solid.
                Assert.InRange(Dark, 10, 60)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GroupsPagesAndAggregates()
        ' The filter leaves Alpha with 14 rows and Beta with 10, each detail 40 mm high.
        ' reinitpagenumber numbers each group's pages from 1, and repeatoneachpage shows the group
        ' header on each page.
        Dim P = Render("GRP", PageHeader &
            "<group fieldname=""CLIENT"" repeatoneachpage=""true"" reinitpagenumber=""true"" linefeed=""after""><headers><header height=""8"">" & C(0, 50, "{CLIENT}") & "</header></headers>" &
            D(40, C(0, 50, "{ARTICLE}")) & "<footers><footer height=""8"">" & C(0, 30, "=sum({MONTANT})") & C(40, 30, "=avg({MONTANT})") &
            C(80, 30, "=min({QTE})") & C(120, 30, "=max({QTE})") & C(160, 30, "=count({QTE})") & "</footer></footers></group>", "QTE <= 14 OR QTE >= 21")
        Dim Pages = Enumerable.Range(1, 5).Select(Function(n) Page(P, n)).ToList
        Assert.Equal({"Page 1/3|Alpha", "Page 2/3|Alpha", "Page 3/3|Alpha", "Page 1/2|Beta", "Page 2/2|Beta"}, Pages.Select(Function(x) String.Join("|", x.Split("|").Take(2))))
        ' Alpha's footer: sum 1.5 × (1+…+14) = 157.50, average 157.50 / 14 = 11.25, minimum 1,
        ' maximum 14, count 14.
        Assert.Equal("Page 3/3|Alpha|157.50|11.25|1|14|14", Pages(2))
        ' Beta's footer: sum 1.5 × (21+…+30) = 382.50, average 38.25, minimum 21, maximum 30,
        ' count 10.
        Assert.EndsWith("|382.50|38.25|21|30|10", Pages(4))
        Assert.Equal("", Page(P, 6))
        ' A group on decimals, under a culture that writes them with a comma.
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
            ' The group is on MONTANT, so QTE 1 (1.50) and QTE 3 (4.50) form two groups, each with
            ' a count footer written with a decimal comma.
            P = Render("GRP-DEC", "<group fieldname=""MONTANT""><headers/>" & D(8, C(0, 50, "{ARTICLE}")) & "<footers><footer height=""8"">" & C(0, 30, "=count({QTE})") & "</footer></footers></group>", "QTE IN (1, 3)")
        Finally
            ' The culture is restored even if rendering fails. The assertion reads Dt values that
            ' were already formatted under fr-FR.
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        Assert.Equal("Art1|1,00|Art3|1,00", Page(P, 1))
    End Sub

    <Fact>
    Public Sub PlaceholdersFormatsAndConditions()
        ' The LANGUE column of the query is 'Anglais' only for Beta rows, so only Beta's literal
        ' "Article" cell becomes "Item".
        H.Exec("INSERT INTO TRADUCTION (TEXTE, LANGUE, TRADUCTION) VALUES ('Article', 'Anglais', 'Item')")
        ' For QTE 2, 3 and 29, MONTANT is 3.00, 4.50 and 43.50. deleteifdouble shows Alpha once,
        ' zeronovisible hides ZERO, and the hidden condition drops Beta's ARTICLE cell. The __
        ' columns style the MONTANT cells, and __linefeed 'after' on QTE 2 breaks the page after
        ' that row.
        Dim P = Render("PLH", D(10, C(0, 30, "Article") & C(30, 30, "{MONTANT;0.000}") & C(60, 30, "{MONTANT}") & C(90, 20, "{CLIENT}", "deleteifdouble=""true""") &
            C(110, 20, "{ZERO}", "zeronovisible=""true""") & C(130, 40, "{ARTICLE} {user}", "hidden=""'{CLIENT}' = 'Beta'""")), "QTE IN (2, 3, 29)",
            "SELECT CLIENT, ARTICLE, MONTANT, QTE, QTE - QTE AS ZERO, 'Red' AS __BackColor__MONTANT, 'Blue' AS __ForeColor__MONTANT, 'Courier New;bold;9' AS __Font__MONTANT, " &
            "CASE WHEN QTE = 2 THEN 'after' END AS __linefeed, CASE CLIENT WHEN 'Beta' THEN 'Anglais' END AS LANGUE FROM PR_LIGNE ORDER BY QTE")
        ' {user} reads back as "dbo".
        Assert.Equal("Article|3.000|3.00|Alpha|Art2 dbo", Page(P, 1))
        Assert.Equal("Article|4.500|4.50|Art3 dbo|Item|43.500|43.50|Beta", Page(P, 2))
        ' "4.50" is the plain {MONTANT} cell of QTE 3, which carries the __BackColor__,
        ' __ForeColor__ and __Font__ values of its row.
        Dim M = Row(P, "4.50")
        Assert.Equal({Color.Red.ToArgb, Color.Blue.ToArgb}, {M("BACKCOLOR").ToArgb, M("FORECOLOR").ToArgb})
        Dim Ft As Font = M("FONT")
        ' The font text 'Courier New;bold;9' gives a 9-point bold font.
        Assert.Equal((9.0F, True), (Ft.Size, Ft.Bold))
    End Sub

    <Fact>
    Public Sub KeepUnitsAndCompletePages()
        ' QTE >= 15 leaves 6 Alpha rows and 10 Beta rows, each detail 40 mm high, and keepunit
        ' keeps a group together when it can.
        Dim P = Render("KEEP", "<group fieldname=""CLIENT"" keepunit=""true""><headers><header height=""8"">" & C(0, 80, "{CLIENT}") & "</header></headers>" &
            D(40, C(0, 50, "{ARTICLE}")) & "</group>", "QTE >= 15")
        ' Beta does not fit under Alpha: it moves whole to page 2, its rows 40 mm apart; past
        ' page 2 it runs on from the top of page 3.
        Assert.DoesNotContain("Beta", Page(P, 1))
        Assert.StartsWith("Beta|Art21|Art22|", Page(P, 2))
        ' ImpZoom turns millimetres into Dt coordinates, so two rows 40 mm apart differ by 40 ×
        ' ImpZoom.
        Assert.Equal(40 * P.ImpZoom, CDec(Row(P, "Art22")("Y") - Row(P, "Art21")("Y")), 3)
        ' The top of the page is the 10 mm margin, since this layout has no page header.
        Assert.Equal(10 * P.ImpZoom, CDec(Row(P, "Art28")("Y")), 3)
        Assert.Equal(3, Row(P, "Art28")("PAGE"))
        ' sectiononcompletepage gives each group header a page of its own. Alpha's header fills
        ' page 1 and its rows page 2, and Beta does the same on pages 3 and 4, with the page
        ' header and footer on all four.
        P = Render("FULL", "<pageheader height=""10"">" & C(0, 80, "Entete") & "</pageheader><group fieldname=""CLIENT""><headers><header height=""8"" sectiononcompletepage=""4"">" &
            C(0, 80, "Garde {CLIENT}") & "</header></headers>" & D(10, C(0, 50, "{ARTICLE}")) & "</group>" &
            "<pagefooter height=""10"">" & C(0, 80, "Pied {pagenumber}/{totalpagecount}") & "</pagefooter>", "QTE IN (1, 2, 25)")
        Assert.Equal({"Entete|Garde Alpha|Pied 1/4", "Entete|Art1|Art2|Pied 2/4", "Entete|Garde Beta|Pied 3/4", "Entete|Art25|Pied 4/4"}, Enumerable.Range(1, 4).Select(Function(n) Page(P, n)))
    End Sub

    <Fact>
    Public Sub ColumnsSubreportsAndPictures()
        ' columnwidth="60" lays the details across columns 60 mm apart. Art1 to Art3 share one
        ' line, Art1 and Art3 two columns (120 mm) apart, and Art4 comes after them.
        Dim P = Render("COL", "<details columnwidth=""60""><detail height=""10"">" & C(0, 50, "{ARTICLE}") & "</detail></details>", "QTE <= 4")
        Assert.Equal("Art1|Art2|Art3|Art4", Page(P, 1))
        Assert.Equal(Row(P, "Art1")("Y"), Row(P, "Art3")("Y"))
        Assert.Equal(120 * P.ImpZoom, CDec(Row(P, "Art3")("X") - Row(P, "Art1")("X")), 3)
        ' A chart outside any group shows all the rows.
        P = Render("CHART", D(50, "<chart left=""0"" top=""0"" width=""100"" height=""50"">¶Bar¶Ventes¥ARTICLE¶MONTANT¶true¦</chart>"), "QTE = 1")
        ' A chart's VALUE is a Bitmap, whose ToString is its type name.
        Assert.Equal("System.Drawing.Bitmap", Page(P, 1))
        Layout("SUBL", D(10, C(0, 50, "{ARTICLE}")))
        ' A blank 40 × 20 PNG is written for the image element of the footer.
        Dim Png As String = Path.Combine(H.Folder, "logo.png")
        Using B As New Bitmap(40, 20)
            B.Save(Png, Imaging.ImageFormat.Png)
        End Using
        ' The main query gives one row per client with its lowest QTE: Alpha 1 and Beta 21. The
        ' subreport filter then keeps QTE 2 and 3 for Alpha and 22 and 23 for Beta.
        P = Render("SUB", "<group fieldname=""CLIENT""><headers><header height=""8"">" & C(0, 80, "{CLIENT}") & "<subreport left=""10"" top=""10"" width=""100"" height=""10"" reportname=""SUBL"" " &
            "linkparent=""CLIENT"" linkchild=""CLIENT"" filter=""QTE &lt;&gt; {QTE} AND QTE &lt; {QTE} + 3""/></header></headers><footers><footer height=""60"" printbottompage=""true"">" &
            "<image left=""0"" top=""0"" width=""10"" height=""5"">" & Png & "</image><chart left=""20"" top=""0"" width=""100"" height=""50"">¶Bar¶Ventes¥ARTICLE¶MONTANT¶true¦</chart>" &
            "</footer></footers></group>", "", "SELECT CLIENT, MIN(QTE) AS QTE FROM PR_LIGNE GROUP BY CLIENT")
        ' Each of the two footers holds an image and a chart, and both are Bitmaps, hence four.
        ' They come last because printbottompage sends them to the page bottom.
        Assert.Equal("Alpha|Art2|Art3|Beta|Art22|Art23" & String.Concat(Enumerable.Repeat("|System.Drawing.Bitmap", 4)), Page(P, 1))
        ' The subreport sits at 10 mm within the 10 mm left margin, so its cells start at 20 mm.
        Assert.Equal(20 * P.ImpZoom, CDec(Row(P, "Art2")("X")), 3)
        ' The footers go to the bottom of the page, above its margin.
        Assert.Equal(P.Height - 10 * P.ImpZoom, P.Dt.Select("PAGE = 1").Max(Function(r) CDec(r("Y") + r("H"))), 3)
        ' A frame of a subreport that ends at a section of that subreport follows it to the page
        ' bottom.
        Layout("SUBE", "<group fieldname=""CLIENT""><headers><header height=""10""><line left=""0"" top=""0"" width=""0"" height=""0"" endsection=""d1"" border-left=""solid;1;Black""/>" &
               "</header></headers><details><detail id=""d1"" height=""10"" printbottompage=""true"">" & C(0, 50, "{ARTICLE}") & "</detail></details></group>")
        P = Render("SUBE-MAIN", D(20, "<subreport left=""0"" top=""0"" width=""100"" height=""10"" reportname=""SUBE"" filter=""QTE = 1""/>"), "QTE = 1")
        Dim Frame = P.Dt.Select().First(Function(r) CType(r("ELT"), XmlElement).Name = "line")
        ' The frame's bottom edge, Y + H, stops one unit above the top of Art1's cell in the
        ' detail it ends at.
        Assert.Equal(CDec(Row(P, "Art1")("Y")) - 1, CDec(Frame("Y") + Frame("H")), 3)
    End Sub

    <Fact>
    Public Sub PrintsOnItsPrinterWithCopies()
        Dim Mark As String = Now.Ticks.ToString, A As New Actions(H.Pold)
        ' Mark makes the printed line unique, so the output file can be found among others. The
        ' layout names its own printer.
        Layout("IMP", D(10, C(0, 100, "{ARTICLE} " & Mark)), , "<printername>Microsoft Print to PDF</printername>")
        ' IMP is kept only with its printer settings; else the layout's printer.
        Dim Printer = Function(Settings As Object)
                          ' The fourth field, "PDF", is IMP and the fifth is the action. The built
                          ' document's printer settings are returned for each PRINTER_SETTINGS
                          ' value.
                          Dim Dp = A.GetPolyReportParams()
                          LoadDatatableWithStringValue(Dp, Params("IMP", "", "", "PDF", "imprimer"))
                          Dp.Rows(0)("PRINTER_SETTINGS") = Settings
                          Return New PolyReportBuild("IMP", "QTE = 7", H.Pold, Dp.Rows(0)).PDoc.PrinterSettings
                      End Function
        ' With no saved settings, the layout's printer wins over IMP.
        Assert.Equal("Microsoft Print to PDF", Printer(DBNull.Value).PrinterName)
        Dim Saved = Function(Setting As PolyPrinterSetting)
                        Dim Ms As New MemoryStream
                        Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(Ms, Setting)
                        Return Ms.ToArray
                    End Function
        ' Settings serialized as a PolyPrinterSetting are read back, printer name and copies
        ' alike.
        Dim Ps = Printer(Saved(New PolyPrinterSetting(New Drawing.Printing.PrinterSettings With {.PrinterName = "PDF", .Copies = 3})))
        Assert.Equal(("PDF", 3S), (Ps.PrinterName, Ps.Copies))
        ' The bytes of another type, even one derived from PolyPrinterSetting, are not read: IMP
        ' stays, without their settings.
        Ps = Printer(Saved(New OtherSetting(New Drawing.Printing.PrinterSettings With {.PrinterName = "PDF", .Copies = 3})))
        Assert.Equal(("PDF", 1S), (Ps.PrinterName, Ps.Copies))
        ' A layout that names no printer prints on IMP.
        Layout("IMP", D(10, C(0, 100, "{ARTICLE} " & Mark)))
        ' Start is set a second back, so a file written within the same second as the call still
        ' counts.
        Dim Start As Date = Now.AddSeconds(-1), Out As String = Nothing
        ' The sixth field, "2", is the number of copies checked in the CUPS job below.
        A.ActionPolyReport(Action(Params("IMP", "QTE = 7", "", "PDF", "imprimer", "2")))
        Assert.True(Hosts.WaitFor(Function()
                                      Out = New DirectoryInfo(Environment.GetEnvironmentVariable("CUPS_PDF_OUT")).GetFiles().Where(Function(f) f.LastWriteTime > Start).
                                          Select(Function(f) f.FullName).FirstOrDefault(Function(f) Text(f).Contains("Art7 " & Mark))
                                      Return Out IsNot Nothing
                                  End Function))
        ' The CUPS job of that PDF: its queue and its copies.
        Dim Control As String = "/var/spool/cups/c" & Regex.Match(Out, "job_(\d+)").Groups(1).Value.PadLeft(5, "0"c)
        Assert.True(Hosts.WaitFor(Function() File.Exists(Control)))
        Dim Job = File.ReadAllBytes(Control), S As String = System.Text.Encoding.ASCII.GetString(Job)
        Assert.Contains("/printers/PDF", S)
        ' In the job's attribute bytes, the name "copies" (6 bytes) is followed by a 2-byte length
        ' and a 4-byte big-endian integer. The low byte of the value therefore sits 6 + 2 + 3 = 11
        ' bytes after the name's start.
        Assert.Equal(2, Job(S.IndexOf("copies") + 11))
    End Sub

    ''' <summary>
    ''' OtherSetting is serializable and derives from PolyPrinterSetting, so it shows that the type
    ''' check is exact rather than by inheritance.
    ''' </summary>
    <Serializable>
    Private Class OtherSetting
        Inherits PolyPrinterSetting

        Public Sub New(Settings As Drawing.Printing.PrinterSettings)
            MyBase.New(Settings)
        End Sub
    End Class

    ''' <summary>
    ''' ActionPolyReport reads its parameters from the PARAMETERS column of the row it is given.
    ''' </summary>
    Private Shared Function Action(Parameters As String) As DataRow
        Dim Dt As New DataTable
        Dt.Columns.Add("PARAMETERS")
        Return Dt.Rows.Add(Parameters)
    End Function

    <Fact>
    Public Sub MailFtpCopyAndDispatch()
        Layout("OUT", D(10, C(0, 80, "{ARTICLE} {CLIENT}")))
        Dim A As New Actions(H.Pold)
        ' Doc is attached through the tenth field's SELECT, and Copy receives the twenty-first
        ' field's copy of the mailed PDF.
        Dim Doc As String = Path.Combine(H.Folder, "joint.txt"), Copy As String = Path.Combine(H.Folder, "copies", "out.pdf")
        File.WriteAllText(Doc, "joint")
        Dim Win = Function(f As String) f.Replace("/", "\")
        ' The fourteenth field is the output: a file, an FTP target or the mail attachment name. A
        ' SQL in the third field dispatches one report per client, putting the client in
        ' {dispatch}. The last row names no action, so it produces nothing.
        For Each R In {Params("OUT", "QTE <= 2", "", "", "envoi par mail", "", "", "", "", "SELECT '" & Doc & "'", "paul@example.org", "", "", "out-mail", "Sujet OUT", "Corps", "", "", "",
                              "INSERT INTO SYS_PARAMETRE VALUES ('OUT', 'envoi')", Win(Copy)),
                       Params("OUT", "QTE <= 2", "", "", "export pdf", "", "", "", "", "", "", "", "", H.FtpUrl & "out.pdf;miri;nix"),
                       Params("OUT", "CLIENT = '{dispatch}' AND QTE IN (1, 21)", "SELECT CLIENT, '" & Win(H.Folder) & "\' || CLIENT || '.pdf', NULL, NULL, NULL FROM PR_LIGNE GROUP BY CLIENT", "", "export pdf"),
                       Params("OUT", "CLIENT = '{dispatch}' AND QTE IN (1, 21)", "SELECT CLIENT, LOWER(CLIENT) || '@example.org', 'Envoi ' || CLIENT FROM PR_LIGNE GROUP BY CLIENT", "", "envoi par mail"),
                       Params("OUT", "QTE <= 2", "", "", "", "", "", "", "", "", "rien@example.org", "", "", Win(Path.Combine(H.Folder, "rien.pdf")))}
            A.ActionPolyReport(Action(R))
        Next
        Dim Mail = Function(Subject As String) H.Mails().FirstOrDefault(Function(m) m.Contains("Subject: " & Subject))
        ' The Beta dispatch mail comes last, so waiting for it lets the other outputs be checked.
        Assert.True(Hosts.WaitFor(Function() Mail("Envoi Beta") IsNot Nothing))
        Assert.Matches("To: paul@example.org[\s\S]*filename=out-mail.PDF[\s\S]*filename=joint.txt", Mail("Sujet OUT"))
        Assert.Equal("envoi", H.Pold.GetParameter("OUT"))
        Assert.Contains("Art1 Alpha Art2 Alpha", Text(Copy))
        Assert.Contains("Art1 Alpha Art2 Alpha", Text(Path.Combine(H.FtpDir, "out.pdf")))
        ' With CLIENT = 'Alpha' in the filter, QTE IN (1, 21) leaves only Art1.
        Assert.Equal(" Art1 Alpha ", Text(Path.Combine(H.Folder, "Alpha.pdf")))
        Assert.Equal(" Art21 Beta ", Text(Path.Combine(H.Folder, "Beta.pdf")))
        Assert.Contains("To: alpha@example.org", Mail("Envoi Alpha"))
        Assert.False(File.Exists(Path.Combine(H.Folder, "rien.pdf")))
        Assert.DoesNotContain(H.Mails(), Function(m) m.Contains("rien@example.org"))
    End Sub
End Class
