''' <summary>
''' PolyReportService, the service renderer of another version: a report of POLYREPORT laid
''' out on pages, printed to a file, to a printer, and mailed.
''' </summary>
<Collection("Hosts")>
Public Class PolyReportServiceTests
    Private ReadOnly H As Hosts

    Public Sub New(H As Hosts)
        Me.H = H
    End Sub

    ''' <summary>
    ''' A report by region, one page each: a chart on the group rows, a detail cell hidden by a SQL
    ''' condition, a sum, a chart with a SQL of its own, page numbers beside a chart on all rows.
    ''' Cells draw their text unclipped, so it reaches the printed page wherever the cell sits.
    ''' </summary>
    Private Function Report(Mark As String) As PolyReportService
        Dim Chart As String = "¶Column¶Ventes¶¶¶¶¶¶¶¶¶¶¦¥PRODUIT¶MONTANT¶true¶¶¦"
        Dim Own As String = "SELECT 'a' AS X, 3 AS Y¶Pie¶Part¶¶¶¶¶¶¶¶¶¶¦¥X¶Y¶true¶¶¦"
        H.Exec("INSERT INTO POLYREPORT (ID, XML) VALUES (@P0, @P1)", Mark, "<polyreport><params><sql>SELECT 'Nord' AS REGION, 'Pommes' AS PRODUIT, 10 AS MONTANT UNION ALL SELECT 'Nord', 'Poires', 5 UNION ALL SELECT 'Sud', 'Prunes', 7</sql>" &
            "<printersetting><marge left=""0"" top=""0"" right=""0"" bottom=""0""/></printersetting></params>" &
            "<pageheader height=""10""><cell left=""0"" top=""0"" width=""120"" height=""8"">Ventes " & Mark & "</cell></pageheader>" &
            "<group fieldname=""REGION"" linefeed=""after""><headers><header height=""45""><cell left=""0"" top=""0"" width=""80"" height=""6"">Region {REGION}</cell>" &
            "<chart left=""100"" top=""0"" width=""80"" height=""40"">" & Chart & "</chart></header></headers>" &
            "<details><detail height=""6""><cell left=""10"" top=""0"" width=""60"" height=""5"">{PRODUIT}</cell><cell left=""80"" top=""0"" width=""30"" height=""5"" hidden=""{MONTANT} &lt; 6"">{MONTANT}</cell></detail></details>" &
            "<footers><footer height=""45""><cell left=""80"" top=""0"" width=""30"" height=""5"">=sum({MONTANT})</cell><chart left=""100"" top=""0"" width=""80"" height=""40"">" & Own & "</chart></footer></footers></group>" &
            "<pagefooter height=""10""><cell left=""0"" top=""0"" width=""60"" height=""6"">Page {pagenumber}/{totalpagecount}</cell><chart left=""100"" top=""0"" width=""60"" height=""9"">" & Chart & "</chart></pagefooter></polyreport>")
        Dim Dr As DataRow = TablesDefinition.GetReportParams().NewRow
        Dr("EMAIL") = "service@example.org"
        Dr("SUBJECT") = "Rapport " & Mark
        Dr("PDFNAME") = H.ReportDir & "\service\" & Mark & "-mail.pdf"
        Dr("TRACE") = "INSERT TRADUCTION(TEXTE, LANGUE) SELECT 'Trace', '" & Mark & "'"
        Return New PolyReportService(H.Pold, Mark, "", Dr)
    End Function

    <Fact>
    Public Sub PrintedToPrinterFileAndMail()
        Dim Mark As String = Now.Ticks.ToString
        Dim S As PolyReportService = Report(Mark)
        S.Print(S._DrParam, Nothing, 1, False)
        Dim File_ As String = H.ReportDir & "\service\" & Mark & ".pdf"
        S.Print(File_, False, True)
        S.SendMail()
        Dim Exported As String = Hosts.Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=txtwrite -sOutputFile=- " & File_.Replace("\", "/"))
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(Exported, "Ventes " & Mark).Count)
        Assert.Contains("Region Nord", Exported)
        Assert.Contains("Region Nord", Hosts.Run("pdftotext", """" & Hosts.PrintedPdf("Ventes " & Mark) & """ -"))
        Dim Mail As String = H.Mails().Last
        Assert.Contains("Subject: Rapport " & Mark, Mail)
        Assert.Contains(Mark & "-mail.pdf", Mail)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("%!PS-Adob")), Mail)
        Assert.Equal(2, H.Scalar("SELECT COUNT(*) FROM TRADUCTION WHERE LANGUE = '" & Mark & "'"))
        ' Printer settings kept with IMP are read back; the bytes of another type are refused.
        Dim Saved = Function(O As Object)
                        Dim Ms As New MemoryStream
                        Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(Ms, O)
                        Return Ms.ToArray
                    End Function
        S._DrParam("IMP") = "PDF"
        S._DrParam("PRINTER_SETTINGS") = Saved(New PolyPrinterSetting(New Drawing.Printing.PrinterSettings With {.PrinterName = "PDF", .Copies = 3}))
        S.SetPrinterParams()
        Assert.Equal(("PDF", 3S), (S.PDoc.PrinterSettings.PrinterName, S.PDoc.PrinterSettings.Copies))
        S._DrParam("PRINTER_SETTINGS") = Saved(New List(Of String) From {Mark})
        S.SetPrinterParams()
        Assert.Contains("ErrPrintSet: PRINTER_SETTINGS: type refusé System.Collections.Generic.List", H.Journal())
    End Sub

    <Fact>
    Public Sub PagesCarryGroupsSumsChartsAndNumbers()
        Dim S As PolyReportService = Report(Guid.NewGuid.ToString("N").Substring(0, 8))
        Dim Rows = S.Dt.Rows.Cast(Of DataRow).Where(Function(r) CType(r("ELT"), XmlElement).Name = "cell").Select(Function(r) r("PAGE") & ":" & r("VALUE").ToString).ToList
        Assert.Equal({"1:Region Nord", "1:Pommes", "1:10", "1:Poires", "1:15", "1:Page 1/2", "2:Region Sud", "2:Prunes", "2:7", "2:7", "2:Page 2/2"}, Rows.Where(Function(r) Not r.Contains("Ventes")).ToArray)
        Dim Charts = S.Dt.Rows.Cast(Of DataRow).Where(Function(r) CType(r("ELT"), XmlElement).Name = "chart").ToList
        Assert.Equal(6, Charts.Count)
        Assert.All(Charts, Sub(r) Assert.IsType(Of Bitmap)(r("VALUE")))
        ' Under a culture with a decimal comma, pages 95 mm high below a 1 mm margin: groups on a
        ' decimal rate restart the page numbers and sum the rate, a detail keeps its product and
        ' note together and holds an empty subreport, a footer lists 30 lines over pages.
        Dim Id As String = Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim Union = Function(Sql As String, N As Integer) String.Join(" UNION ALL ", Enumerable.Range(1, N).Select(Function(i) String.Format(Sql, i)))
        H.Exec("INSERT INTO POLYREPORT (ID, XML) VALUES (@P0, @P1)", "L" & Id, "<polyreport><params><sql>" & Union("SELECT {0} AS X", 30) & "</sql></params>" &
            "<details><detail height=""5""><cell left=""0"" top=""0"" width=""40"" height=""4"">Ligne {X}</cell></detail></details></polyreport>")
        H.Exec("INSERT INTO POLYREPORT (ID, XML) VALUES (@P0, @P1)", "V" & Id, "<polyreport><params><sql>SELECT 'z' AS X</sql></params>" &
            "<details><detail height=""5""><cell left=""0"" top=""0"" width=""40"" height=""4"">{X}</cell></detail></details></polyreport>")
        H.Exec("CREATE TABLE R" & Id & " (REGION NVARCHAR(10), PRODUIT NVARCHAR(10), TAUX DECIMAL(5,2))")
        H.Exec("INSERT INTO R" & Id & " SELECT 'Nord', 'P0', 0.5 UNION ALL " & Union("SELECT 'Sud', 'P{0}', 1.5", 12))
        H.Exec("INSERT INTO POLYREPORT (ID, XML) VALUES (@P0, @P1)", Id, "<polyreport><params isnewdim=""true""><sql>SELECT * FROM R" & Id & "</sql>" &
            "<printersetting><marge left=""0"" top=""1"" right=""0"" bottom=""0""/><page width=""210"" height=""95""/></printersetting></params>" &
            "<group fieldname=""TAUX"" reinitpagenumber=""true"" linefeed=""after""><headers><header height=""10""><cell left=""0"" top=""0"" width=""80"" height=""6"">Region {REGION}</cell></header></headers>" &
            "<details><detail height=""10"" keepunit=""true"" deleteemptysection=""true""><cell left=""10"" top=""0"" width=""60"" height=""4"">{PRODUIT}</cell>" &
            "<cell left=""80"" top=""5"" width=""100"" height=""4"" font-size=""16"">Note {PRODUIT}</cell><subreport left=""120"" top=""0"" width=""50"" height=""5"" reportname=""V" & Id & """ linkparent=""PRODUIT"" linkchild=""X""/></detail></details>" &
            "<footers><footer height=""10""><subreport left=""0"" top=""0"" width=""100"" height=""5"" reportname=""L" & Id & """/></footer>" &
            "<footer height=""10""><cell left=""0"" top=""0"" width=""80"" height=""6"">Fin {REGION}</cell><cell left=""100"" top=""0"" width=""30"" height=""6"">=sum({TAUX})</cell></footer></footers></group></polyreport>")
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            S = New PolyReportService(H.Pold, Id, "", TablesDefinition.GetReportParams().NewRow)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        Dim At = Function(V As String) S.Dt.Select("VALUE = '" & V & "'").Last
        ' The empty subreport leaves the detail its height.
        Assert.Equal(CDec(At("P1")("Y")) + CInt(10 * S._Zoom), CDec(At("P2")("Y")), 2)
        ' P9 fits under P8, its note does not: both go to the next page.
        Assert.Equal({3, 4, 4}, {At("P8")("PAGE"), At("P9")("PAGE"), At("Note P9")("PAGE")})
        ' The second footer follows the last line of the subreport, two pages on.
        Assert.Equal({6, 6}, {At("Ligne 30")("PAGE"), At("Fin Sud")("PAGE")})
        Assert.Equal(CDec(At("Ligne 30")("Y")) + CInt(5 * S._Zoom), CDec(At("Fin Sud")("Y")), 2)
        Dim Sum = S.Dt.Select().Last(Function(r) CType(r("ELT"), XmlElement).InnerText = "=sum({TAUX})")
        Assert.Equal({"6", "18,00"}, {Sum("PAGE").ToString, Sum("VALUE").ToString})
    End Sub
End Class
