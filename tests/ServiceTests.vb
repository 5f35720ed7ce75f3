''' <summary>
''' The service jobs, driven by rows written into the database, as MiriNix.exe
''' handles them (DatabaseConnect, Actions).
''' </summary>
<Collection("Hosts")>
Public Class ServiceTests
    ''' <summary>
    ''' Shared fixture handed in by the test framework; every helper and test reaches the database,
    ''' the mail capture and the service objects through it.
    ''' </summary>
    Private ReadOnly H As Hosts

    Public Sub New(H As Hosts)
        Me.H = H
    End Sub

    ''' <summary>
    ''' An action list element as POLYMENU3 holds it: its ID in actionparams, its rows in actionlist.
    ''' </summary>
    Private Shared Function ActionsXml(Id As String, ParamArray Rows()() As String) As String
        ' The root carries the list ID under params/DocumentElement/actionparams, the same nesting
        ' a serialized DataTable named actionparams would produce.
        Dim X As New XElement("actions", New XElement("params", New XElement("DocumentElement", New XElement("actionparams", New XElement("ID", Id)))))
        Dim L As New XElement("DocumentElement")
        ' Each row is read by position as ACTION, CONDITION, INACTIF, PARAMETERS, so every row
        ' must have at least four cells or R(i) throws; an empty cell yields Nothing, which
        ' XElement silently drops.
        For Each R In Rows
            ' Empty cells are left out, as DataTable.WriteXml leaves out nulls.
            L.Add(New XElement("actionlist", {"ACTION", "CONDITION", "INACTIF", "PARAMETERS"}.Select(Function(c, i) If(R(i) = "", Nothing, New XElement(c, R(i))))))
        Next
        ' The rows sit in a DocumentElement nested inside a second actionlist element, mirroring
        ' the params branch.
        X.Add(New XElement("actionlist", L))
        Return X.ToString
    End Function

    ''' <summary>
    ''' Actions.Action takes an XmlElement, so the LINQ-built text is reparsed into a DOM and its
    ''' root returned.
    ''' </summary>
    Private Shared Function Element(Xml As String) As XmlElement
        Dim D As New XmlDocument
        D.LoadXml(Xml)
        Return D.DocumentElement
    End Function

    ''' <summary>
    ''' The PARAMETERS of a query action: one row of GetQueryParams, its columns by position.
    ''' </summary>
    Private Shared Function QueryParams(ParamArray Values() As String) As String
        ' Column names in the order GetQueryParams defines them; that order fixes each cell's
        ' position in the serialized row.
        Dim Cols = TablesDefinition.GetQueryParams().Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList
        ' Unset cells stay Nothing, which String.Join writes as empty text.
        Dim Cells(Cols.Count - 1) As String
        ' Values are name/value pairs; an odd count makes Values(I + 1) throw, and an unknown name
        ' gives IndexOf -1 and throws on the array.
        For I As Integer = 0 To Values.Length - 1 Step 2
            Cells(Cols.IndexOf(Values(I))) = Values(I + 1)
        Next
        ' Cells are joined by ¶ and the row closed by ¦; with columns TYPE, SQL, FILENAME, the
        ' pairs TYPE=Exécuter and SQL=X give "Exécuter¶X¶¦".
        Return String.Join("¶", Cells) & "¦"
    End Function

    Private Function Count(Texte As String) As Integer
        ' The text is pasted inside a SQL literal, so it must hold no single quote.
        Return H.Scalar("SELECT COUNT(*) FROM TRADUCTION WHERE TEXTE = '" & Texte & "'")
    End Function

    Private Function Insert(Texte As String) As String
        ' An Exécuter action whose SQL adds one TRADUCTION row with LANGUE 'x', so running it
        ' raises Count(Texte) by one.
        Return QueryParams("TYPE", "Exécuter", "SQL", "INSERT TRADUCTION(TEXTE, LANGUE) SELECT '" & Texte & "', 'x'")
    End Function

    <Fact>
    Public Sub StartPollsTheQueue()
        ' The service executable must sit beside the assembly that defines Hosts.
        Dim Exe As String = Path.Combine(Path.GetDirectoryName(GetType(Hosts).Assembly.Location), "MiriNix.exe")
        ' Run under mono with the server, then MiriNix and sa as further arguments.
        Dim P = Process.Start(New ProcessStartInfo("mono", Exe & " " & H.Server & " MiriNix sa") With {.UseShellExecute = False})
        Try
            H.Message("QUERY:INSERT TRADUCTION(TEXTE, LANGUE) SELECT 'Demarre', 'x'")
            ' Passes only once the started process has run the query and emptied MESSAGE; And
            ' evaluates both queries on each poll.
            Assert.True(Hosts.WaitFor(Function() Count("Demarre") = 1 And H.Scalar("SELECT COUNT(*) FROM MESSAGE") = 0, 30))
        Finally
            ' Killed in Finally so the process never outlives the test, even when the assertion
            ' fails.
            P.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub MessagesAreHandledThenDeleted()
        H.Message("QUERY:INSERT TRADUCTION(TEXTE, LANGUE) SELECT 'Requete', 'x'")
        ' Fields are split on Ð as to, cc, blind copy, subject, body, with a trailing separator.
        H.Message("MAIL:to@example.orgÐcc@example.orgÐcci@example.orgÐObjet du messageÐLigne 1" & vbLf & "Ligne 2Ð")
        H.Message("REPORT:inexistant.rpt")
        ' An unknown kind must still be removed, as the MESSAGE count checked below shows.
        H.Message("INCONNU")
        H.Exec("INSERT POLYMENU3(ID, XML) VALUES ('Menu', @P0)", "<polymenus>" & ActionsXml("A42", {"requête", "", "false", Insert("Action")}) & "</polymenus>")
        ' The ID is written in lower case while the menu holds A42, so the lookup has to ignore
        ' case for the Action row to appear.
        H.Message("ACTION:a42")
        ' One call handles every queued message; the query row is counted at once, while the
        ' action's row is awaited, since its insert may land later.
        H.Db.ScrutMessage()
        Assert.Equal(0, H.Scalar("SELECT COUNT(*) FROM MESSAGE"))
        Assert.Equal(1, Count("Requete"))
        Assert.True(Hosts.WaitFor(Function() Count("Action") = 1))
        ' Assumes the mail sent by this test is the most recent one captured.
        Dim Mail = H.Mails().Last
        Assert.Contains("Subject: Objet du message", Mail)
        ' A line feed in the body becomes a br tag.
        Assert.Contains("Ligne 1<br>Ligne 2", Mail)
        Assert.Contains("Cc: cc@example.org", Mail)
        ' The blind copy is sent but named in no header.
        Assert.Matches("X-RcptTo: .*cci@example.org", Mail)
        Assert.DoesNotMatch("Cc: .*cci@", Mail)
    End Sub

    <Fact>
    Public Sub ScheduleRunsWhenDue()
        ' P7 is dated in the past and repeats every 5 minutes, so it is due now.
        Dim Prog As New XElement("progaction", New XElement("DocumentElement", New XElement("progaction",
            New XElement("ID", "P7"), New XElement("DATE_APPLICATION", "2020-01-01T00:00:00"), New XElement("TYPE_FREQUENCE", "Minute"), New XElement("FREQUENCE", 5))))
        ' P8 starts in 2099, so the same scan must leave it alone.
        Dim Late As New XElement("progaction", New XElement("DocumentElement", New XElement("progaction",
            New XElement("ID", "P8"), New XElement("DATE_APPLICATION", "2099-01-01T00:00:00"), New XElement("TYPE_FREQUENCE", "Jour"))))
        Dim Xml = XElement.Parse(ActionsXml("", {"requête", "", "", Insert("Planifie")}))
        Xml.Add(Prog)
        Dim Xml2 = XElement.Parse(ActionsXml("", {"requête", "", "", Insert("Trop tot")}))
        Xml2.Add(Late)
        H.Exec("INSERT POLYMENU3(ID, XML) VALUES ('Programmation', @P0)", New XElement("polymenus", Xml, Xml2).ToString)
        Dim Changed As Boolean
        ' The handler proves the PolyMenuChanged message raises the event on Db.
        AddHandler H.Db.PolyMenuChanged, Sub() Changed = True
        H.Message("PolyMenuChanged")
        H.Db.ScrutMessage()
        Assert.True(Changed)
        H.Db.ScrutActions()
        Assert.True(Hosts.WaitFor(Function() Count("Planifie") = 1))
        Dim NextRun As Date = H.Pold.GetConfig("ProgAction_P7")
        ' The next run is stored under ProgAction_P7 and lands on the next 5-minute mark: at 10:07
        ' it would be 10:10, inside 0 to 5 minutes ahead.
        Assert.InRange((NextRun - Now).TotalMinutes, 0, 5)
        Assert.Equal(0, NextRun.Minute Mod 5)
        ' A second scan must not rerun P7 because its stored next run is still ahead; the pause
        ' gives a late insert time to show.
        H.Db.ScrutActions()
        Threading.Thread.Sleep(1000)
        Assert.Equal(1, Count("Planifie"))
        Assert.Equal(0, Count("Trop tot"))
        ' A list that fails to load is logged, and loaded again at the next call.
        Dim Since As Date = Now.AddSeconds(-1)
        ' Two root elements make the text invalid XML, so the next load fails.
        H.Exec("UPDATE POLYMENU3 SET XML = '<polymenus/><polymenus/>' WHERE ID = 'Programmation'")
        H.Message("PolyMenuChanged")
        H.Db.ScrutMessage()
        H.Db.ScrutActions()
        Assert.Contains(New EventLog("Application").Entries.Cast(Of EventLogEntry), Function(e) e.Source = "MiriNix" And e.Message.StartsWith("ScrutActions-") And e.TimeWritten >= Since)
        Dim Again = XElement.Parse(ActionsXml("", {"requête", "", "", Insert("Repris")}))
        Again.Add(New XElement("progaction", New XElement("DocumentElement", New XElement("progaction",
            New XElement("ID", "P9"), New XElement("DATE_APPLICATION", "2020-01-01T00:00:00"), New XElement("TYPE_FREQUENCE", "Jour")))))
        ' No PolyMenuChanged message follows, so the run of Repris shows the failed list is loaded
        ' again on the next scan by itself.
        H.Exec("UPDATE POLYMENU3 SET XML = @P0 WHERE ID = 'Programmation'", New XElement("polymenus", Again).ToString)
        H.Db.ScrutActions()
        Assert.True(Hosts.WaitFor(Function() Count("Repris") = 1))
    End Sub

    <Fact>
    Public Sub HttpApiAnswersTheProcedure()
        ' API_REPONSE maps a request path to its stored reply.
        H.Exec("INSERT API_REPONSE(CHEMIN, REPONSE) VALUES ('stock/42', 'Quantite: 5')")
        ' Curl retries until the API accepts connections.
        Dim Get_ = Function(Url As String) Hosts.Run("curl", "-s --retry 5 --retry-connrefused " & H.ApiPrefix & Url)
        Assert.Equal("Quantite: 5", Get_("stock/42"))
        Assert.Equal("Non trouvé", Get_("stock/43"))
        Assert.Equal("Demande non valide", Get_(""))
    End Sub

    <Fact>
    Public Sub ActionListRunsInOrderUntilQuit()
        Dim A As New Actions(H.Pold)
        ' L2 is inactive and L3 has a false condition; L5's condition is true only because L1
        ' already ran, showing order; L6's condition yields sortie, which quits before L7.
        A.Action(Element(ActionsXml("", {"requête", "", "", Insert("L1")}, {"requête", "", "true", Insert("L2")}, {"requête", "faux", "", Insert("L3")},
                                    {"requête", "", "", Insert("L4")}, {"requête", "(SELECT COUNT(*) FROM TRADUCTION WHERE TEXTE = 'L1') = 1", "", Insert("L5")},
                                    {"requête", "SELECT 'sortie'", "", Insert("L6")}, {"requête", "", "", Insert("L7")})))
        Assert.True(Hosts.WaitFor(Function() Count("L5") = 1))
        ' The pause lets any row that wrongly ran after L5 appear before counting.
        Threading.Thread.Sleep(1000)
        Assert.Equal({1, 0, 0, 1, 1, 0, 0}, {"L1", "L2", "L3", "L4", "L5", "L6", "L7"}.Select(Function(t) Count(t)).ToArray)
    End Sub

    <Fact>
    Public Sub ExecuteActionRules()
        Dim A As New Actions(H.Pold)
        ' Words and SQL results that mean run; the lists below give skip and quit, including SQL
        ' results outside every list.
        For Each Word In {"true", "1", "VRAI", "SELECT 'vrai'", "2 > 1"}
            Assert.Equal(Actions.ExecuteAction.Execute, A.GetExecuteAction(Word))
        Next
        For Each Word In {"false", "", "0", "faux", "SELECT NULL", "SELECT 'peut-etre'", "2 < 1"}
            Assert.Equal(Actions.ExecuteAction.NotExecute, A.GetExecuteAction(Word))
        Next
        For Each Word In {"-1", "quit", "EXIT", "sortie", "SELECT 'quit'"}
            Assert.Equal(Actions.ExecuteAction.QuitAction, A.GetExecuteAction(Word))
        Next
    End Sub

    <Fact>
    Public Sub QueryActionsWriteFilesAndMail()
        Dim A As New Actions(H.Pold)
        ' Two rows whose A, CC, CCI, S and B columns double as dispatch fields.
        Dim Sql As String = "SELECT 'Bonjour' AS TEXTE, 'to@example.org' AS A, '' AS CC, '' AS CCI, 'Dispatch 1' AS S, 'Corps' AS B UNION ALL SELECT 'Salut', 'to2@example.org', '', '', 'Dispatch 2', 'Corps'"
        Dim Csv As String = H.ReportDir & "\export\liste.csv"
        Dim Xml As String = H.ReportDir & "\export\liste.xml"
        ' Mails captured before this test are skipped when checking what it sent.
        Dim Before As Integer = H.Mails().Count
        ' In order: a tab-separated CSV mailed to one address, a file with no name, an XML export
        ' with schema, a query-addressed mail with attachment, a per-row dispatch, and a
        ' single-column dispatch.
        A.Action(Element(ActionsXml("",
            {"requête", "", "", QueryParams("TYPE", "Fichier texte", "SQL", Sql, "FILENAME", Csv, "FILE_HEADER", "true", "FILE_SEPARATOR", "vbtab", "FILE_ENCODING", "utf8", "MAIL_AD", "to@example.org", "MAIL_SUBJECT", "Fichier CSV")},
            {"requête", "", "", QueryParams("TYPE", "Fichier texte", "SQL", "SELECT 'sans nom' AS X")},
            {"requête", "", "", QueryParams("TYPE", "Fichier xml", "SQL", Sql, "FILENAME", Xml, "FILE_ROOTXML", "clients", "FILE_CHILDXML", "client", "FILE_WITHSCHEMA", "true")},
            {"requête", "", "", QueryParams("TYPE", "Envoyer par mail", "SQL", Sql, "FILENAME", H.ReportDir & "\export\joint.csv", "MAIL_AD", "SELECT 'to3@example.org'", "MAIL_SUBJECT", "Fichier joint")},
            {"requête", "", "", QueryParams("TYPE", "Envoyer par mail", "SQL", "SELECT A, CC, CCI, S, B FROM (" & Sql & ") Q", "MAIL_DISPATCH", "true")},
            {"requête", "", "", QueryParams("TYPE", "Envoyer par mail", "SQL", "SELECT 1 AS A", "MAIL_DISPATCH", "true")})))
        ' The "5 Colonnes" journal text comes from the last, single-column dispatch, so it marks
        ' that the earlier rows have run.
        Assert.True(Hosts.WaitFor(Function() H.Journal().Contains("5 Colonnes")))
        ' Header then first data row; the empty CC and CCI cells leave three adjacent tabs.
        Assert.Equal("TEXTE" & vbTab & "A" & vbTab & "CC" & vbTab & "CCI" & vbTab & "S" & vbTab & "B" & vbCrLf & "Bonjour" & vbTab & "to@example.org" & vbTab & vbTab & vbTab & "Dispatch 1" & vbTab & "Corps",
                     File.ReadAllLines(Csv.Replace("\", "/"))(0) & vbCrLf & File.ReadAllLines(Csv.Replace("\", "/"))(1))
        ' With no FILENAME the text file goes to ReportDir under a default name.
        Assert.Equal("sans nom", File.ReadAllText(Path.Combine(H.ReportDir, "Requête Séquoia.csv")).Trim)
        Dim Doc = XDocument.Load(Xml.Replace("\", "/"))
        ' With FILE_WITHSCHEMA the file is a DataSet diffgram, and its rows are the client
        ' elements inside.
        Assert.Equal("diffgram", Doc.Root.Name.LocalName)
        Assert.Equal({"Bonjour", "Salut"}, Doc.Descendants("client").Select(Function(c) c.Element("TEXTE").Value).ToArray)
        Dim Mails = H.Mails().Skip(Before).ToList
        Assert.Contains(Mails, Function(m) m.Contains("Subject: Fichier CSV") And m.Contains("liste.csv"))
        Assert.Contains(Mails, Function(m) m.Contains("Subject: Fichier joint") And m.Contains("To: to3@example.org") And m.Contains("joint.csv"))
        Assert.Contains(Mails, Function(m) m.Contains("Subject: Dispatch 1") And m.Contains("To: to@example.org"))
        Assert.Contains(Mails, Function(m) m.Contains("Subject: Dispatch 2") And m.Contains("To: to2@example.org"))
    End Sub

    <Fact>
    Public Sub ImagesAreExportedWithoutOverwriting()
        Dim Png As New MemoryStream
        ' A 4×3 image, so its height of 3 identifies the exported copy.
        Dim Bmp As New Bitmap(4, 3)
        Bmp.Save(Png, Imaging.ImageFormat.Png)
        Dim Name As String = H.ReportDir & "\images\photo.png"
        H.Exec("INSERT IMAGE(IMAGE, NOM_FICHIER) VALUES (@P0, @P1)", Png.ToArray, Name)
        ' The same file name twice: the second export is numbered instead of overwriting the
        ' first.
        H.Exec("INSERT IMAGE(IMAGE, NOM_FICHIER) VALUES (@P0, @P1)", Png.ToArray, Name)
        H.Message("IMAGE:")
        H.Db.ScrutMessage()
        Assert.Equal(3, Image.FromFile(Path.Combine(H.ReportDir, "images", "photo (1).png")).Height)
        Assert.True(File.Exists(Path.Combine(H.ReportDir, "images", "photo.png")))
        ' The working table is emptied once the images are handled.
        Assert.Equal(0, H.Scalar("SELECT COUNT(*) FROM Image_Traitement_Table_Image"))
        Assert.Equal(2, H.Scalar("SELECT COUNT(*) FROM IMAGE WHERE DOCUMENT_LIE LIKE '%photo%.png'"))
    End Sub

    <Fact>
    Public Sub ErrorsGoToJournalAndEventLog()
        ' One call must reach both the journal and the Application event log under source MiriNix.
        WriteErrorInEventLog(H.Pold, "Erreur d'essai")
        Assert.Contains("Erreur d'essai", H.Journal())
        Assert.Contains(New EventLog("Application").Entries.Cast(Of EventLogEntry), Function(e) e.Source = "MiriNix" And e.Message = "Erreur d'essai")
    End Sub
End Class
