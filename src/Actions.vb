' Runs a configured list of actions read from XML, where each action row can carry a condition,
' and sends each row to a query, report or PolyReport handler. It also builds report runs from one
' delimited configuration string, and it exports stored images to disk. _Pold is shared by every
' method; it is used for queries, parameters and error logging. PPr is created on the first report
' run and reused after that. Action processes rows in table order. A condition that evaluates to
' the quit result stops all rows after it.
Imports System.IO
Imports System.Xml
Imports System.Drawing

Public Class Actions

    ''' <summary>
    ''' Result of evaluating an action's CONDITION; GetExecuteAction produces it and Action reads
    ''' it.
    ''' </summary>
    Public Enum ExecuteAction
        Execute = 0
        NotExecute = 1
        QuitAction = 2
    End Enum
    ''' <summary>
    ''' Output mode for PolyReport runs. ActionPolyReport chooses it from the TYPE text, and
    ''' LoadPolyReport branches on it.
    ''' </summary>
    Public Enum PolyReportMode
        Preview = 0
        Print = 1
        SendMail = 2
        ExportPDF = 3
    End Enum
    Dim _Pold As PolyData
    ''' <summary>
    ''' Created by the first ActionReport(Filename, ...) call and reused by later report runs of
    ''' this instance.
    ''' </summary>
    Dim PPr As PolyPrint
    ''' <summary>
    ''' Reset to False at the start of every ActionPolyReport call.
    ''' </summary>
    Dim NoData As Boolean
    ' recupération des informations d"action
    Public Sub New(ByVal Pold As PolyData)
        _Pold = Pold
    End Sub
    ''' <summary>
    ''' Returns at once, because the work runs on a thread-pool task. Callers therefore cannot wait
    ''' for it or see its errors. Any exception stops the remaining rows and is only written to the
    ''' event log.
    ''' </summary>
    Public Sub Action(Elt As XmlElement)
        Task.Run(
            Sub()
                Try
                    Dim Dt As DataTable = GetActionListDatatable()
                    Call FillDataTableWithXml(Elt.SelectSingleNode("actionlist"), Dt)
                    For Each Dr As DataRow In Dt.Rows
                        If Not IsDBNull(Dr("ACTION")) Then
                            ' A row whose INACTIF flag is set is skipped entirely, so its
                            ' condition is never evaluated either.
                            If Not IsNull(Dr("INACTIF"), False) Then
                                Dim Act As Actions.ExecuteAction = Actions.ExecuteAction.Execute
                                ' With no CONDITION the row always executes. Otherwise the
                                ' condition text decides: it is either a literal or SQL.
                                If Not IsDBNull(Dr("CONDITION")) Then Act = GetExecuteAction(Dr("CONDITION"))
                                If Act = Actions.ExecuteAction.Execute Then
                                    ' Action names are compared in lower case, so the accented
                                    ' spellings must match exactly. An unrecognised name runs
                                    ' nothing, but the quit check below still applies to it.
                                    Select Case Dr("ACTION").ToLower
                                        Case "requête"
                                            ActionQuery(Dr)
                                        Case "etat"
                                            ActionReport(Dr)
                                        Case "polyreport"
                                            ActionPolyReport(Dr)
                                    End Select
                                End If
                                ' A quit result also skips the current row's action, because Act
                                ' is not Execute. No later row is processed.
                                If Act = Actions.ExecuteAction.QuitAction Then Exit For
                            End If
                        End If
                    Next
                    Dt.Dispose()
                    Dt = Nothing
                Catch ex As Exception
                    WriteErrorInEventLog(_Pold, "Action-" + ex.Message)
                End Try
            End Sub)
    End Sub
    ''' <summary>
    ''' Checks the text against literal keywords first, so no database round trip is needed for
    ''' them. Anything else is treated as SQL. For example, "Qte &gt; 0" becomes SELECT CONVERT(Bit,
    ''' CASE WHEN Qte &gt; 0 THEN 1 ELSE 0 END), and a scalar of "1" or "True" gives Execute.
    ''' </summary>
    Public Function GetExecuteAction(SQL As String) As Actions.ExecuteAction
        If SQL.ToLower = "true" Or SQL = "1" Or SQL.ToLower = "vrai" Then
            Return Actions.ExecuteAction.Execute
        ElseIf SQL.ToLower = "false" Or SQL = "" Or SQL = "0" Or SQL.ToLower = "faux" Then
            Return Actions.ExecuteAction.NotExecute
        ElseIf SQL.ToLower = "-1" Or SQL.ToLower = "quit" Or SQL.ToLower = "exit" Or SQL.ToLower = "sortie" Then
            Return Actions.ExecuteAction.QuitAction
        End If
        ' Text that already starts with "SELECT " (with the space, in any case) runs unchanged. A
        ' full query can therefore return "quit" or "-1" to stop the list.
        If Not SQL.ToUpper.StartsWith("SELECT ") Then
            SQL = "SELECT CONVERT(Bit, CASE WHEN " & SQL & " THEN 1 ELSE 0 END)"
        End If
        ' A null scalar becomes an empty string, which maps to NotExecute.
        SQL = IsNull(_Pold.GetDataScalar(SQL), "")
        If SQL.ToLower = "true" Or SQL = "1" Or SQL.ToLower = "vrai" Then
            Return Actions.ExecuteAction.Execute
        ElseIf SQL.ToLower = "false" Or SQL = "" Or SQL = "0" Or SQL.ToLower = "faux" Then
            Return Actions.ExecuteAction.NotExecute
        ElseIf SQL.ToLower = "-1" Or SQL.ToLower = "quit" Or SQL.ToLower = "exit" Or SQL.ToLower = "sortie" Then
            Return Actions.ExecuteAction.QuitAction
        Else
            ' Any scalar outside the known keywords is treated as "do not execute" rather than
            ' raising an error.
            Return Actions.ExecuteAction.NotExecute
        End If
    End Function
    ''' <summary>
    ''' PARAMETERS is parsed into the query parameter table using the ¦ and ¶ separators. Nothing
    ''' happens unless exactly one row results. TYPE then picks what to do with the SQL, and errors
    ''' are logged under the ActionQuery prefix.
    ''' </summary>
    Private Sub ActionQuery(Dr As DataRow)
        Try
            If IsNull(Dr("PARAMETERS"), "") <> "" Then
                Dim Dt As DataTable = GetQueryParams()
                LoadDatatableWithStringValue(Dt, Dr("PARAMETERS"), "¦", "¶")
                If Dt.Rows.Count = 1 Then
                    Dim DrEtat As DataRow = Dt.Rows(0)
                    Dim SQL As String = IsNull(DrEtat("SQL"), "")
                    ' FILENAME may itself be a SELECT whose scalar result gives the path.
                    Dim Filename As String = TestIsSql(IsNull(DrEtat("FILENAME"), ""))
                    ' With no file name, the output goes to a fixed CSV name inside the configured
                    ' report directory.
                    If Filename = "" Then Filename = _Pold.GetParameter("Répertoire Etats") + "\Requête Séquoia.csv"
                    Select Case IsNull(DrEtat("TYPE"), "Exécuter").ToString.ToLower
                        ' These four TYPE values, including preview and an empty TYPE, only
                        ' execute the SQL and produce no file or mail.
                        Case "exécuter", "exécuter en parallèle", "", "prévisualiser"
                            _Pold.ExecuteQuery(SQL)
                        Case "envoyer par mail"
                            ' Without per-row dispatch, the query result is first saved to
                            ' Filename, with tab as the default separator. That file is then
                            ' attached to the single mail sent below.
                            If SQL <> "" And Not IsNull(DrEtat("MAIL_DISPATCH"), False) Then
                                SaveDataTableToFile(_Pold, SQL, Filename, IsNull(DrEtat("FILE_APPEND"), False), IsNull(DrEtat("FILE_HEADER"), False), IsNull(DrEtat("FILE_SEPARATOR"), vbTab), IsNull(DrEtat("FILE_OPEN"), False), GetEncodingFromString(IsNull(DrEtat("FILE_ENCODING"), "")))
                            End If
                            ' With dispatch, every row returned by the query becomes one mail, and
                            ' no attachment is sent. The first five columns are used by position,
                            ' whatever their names in the query.
                            If IsNull(DrEtat("MAIL_DISPATCH"), False) Then
                                Dim DtMail As DataTable = _Pold.GetDataQuery(SQL, False, False, Nothing)
                                If DtMail IsNot Nothing Then
                                    ' Logs the error and leaves the method when the query has
                                    ' fewer than five columns, so no mail is sent.
                                    If DtMail.Columns.Count < 5 Then WriteErrorInEventLog(_Pold, "Le paramétrage de votre requête doit comporter au moins 5 Colonnes") : Return
                                    DtMail.Columns(0).ColumnName = "MAIL_AD"
                                    DtMail.Columns(1).ColumnName = "MAIL_CC"
                                    DtMail.Columns(2).ColumnName = "MAIL_CCI"
                                    DtMail.Columns(3).ColumnName = "MAIL_SUBJECT"
                                    DtMail.Columns(4).ColumnName = "MAIL_BODY"
                                    ' Each mail row gets the action's MAIL_DIRECTSEND value copied
                                    ' into this added column.
                                    DtMail.Columns.Add("MAIL_DIRECTSEND", GetType(Boolean))
                                Else
                                    Exit Sub
                                End If
                                For Each drm As DataRow In DtMail.Rows
                                    drm("MAIL_DIRECTSEND") = DrEtat("MAIL_DIRECTSEND")
                                    QuerySendMail(drm, Nothing)
                                Next
                            Else
                                QuerySendMail(DrEtat, {Filename})
                            End If

                        ' Writes the file with an empty default separator. It mails the file only
                        ' if at least one of MAIL_AD, MAIL_CC or MAIL_CCI is filled.
                        Case "fichier texte"
                            SaveDataTableToFile(_Pold, SQL, Filename, IsNull(DrEtat("FILE_APPEND"), False), IsNull(DrEtat("FILE_HEADER"), False), IsNull(DrEtat("FILE_SEPARATOR"), ""), IsNull(DrEtat("FILE_OPEN"), False), GetEncodingFromString(IsNull(DrEtat("FILE_ENCODING"), "")))
                            If IsNull(DrEtat("MAIL_AD"), "") <> "" Or IsNull(DrEtat("MAIL_CC"), "") <> "" Or IsNull(DrEtat("MAIL_CCI"), "") <> "" Then
                                QuerySendMail(DrEtat, {Filename})
                            End If
                        Case "fichier xml"
                            ' XML export only. No mail is sent for this type, even when recipients
                            ' are set.
                            SaveDataTableToXml(_Pold, SQL, Filename, IsNull(DrEtat("FILE_WITHSCHEMA"), False), IsNull(DrEtat("FILE_OPEN"), False), IsNull(DrEtat("FILE_ROOTXML"), ""), IsNull(DrEtat("FILE_CHILDXML"), ""), GetEncodingFromString(IsNull(DrEtat("FILE_ENCODING"), "")))
                    End Select
                End If
            End If
        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "ActionQuery-" + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Each address, subject and body field can be a SELECT, which is evaluated to its scalar value
    ''' before sending. TEXTBRUT is read inside a Try, because rows built from a dispatch query
    ''' usually lack that column. Reading a missing column throws, so Textbrut stays False.
    ''' </summary>
    Private Sub QuerySendMail(drq As DataRow, Attachments() As String)
        Dim MAIL_AD = TestIsSql(IsNull(drq("MAIL_AD"), ""))
        Dim MAIL_CC = TestIsSql(IsNull(drq("MAIL_CC"), ""))
        Dim MAIL_CCI = TestIsSql(IsNull(drq("MAIL_CCI"), ""))
        Dim MAIL_SUBJECT = TestIsSql(IsNull(drq("MAIL_SUBJECT"), ""))
        Dim MAIL_BODY = TestIsSql(IsNull(drq("MAIL_BODY"), ""))
        Dim Textbrut As Boolean
        Try
            Textbrut = IsNull(drq("TEXTBRUT"), False)
        Catch

        End Try
        SendMail(_Pold, MAIL_AD, MAIL_SUBJECT, MAIL_BODY, Attachments, MAIL_CC, MAIL_CCI, Textbrut)
    End Sub
    ''' <summary>
    ''' Text starting with "SELECT " (in any case) is replaced by the query's scalar result. Any
    ''' other text is returned unchanged.
    ''' </summary>
    Private Function TestIsSql(InputString As String) As String
        If InputString.ToUpper.StartsWith("SELECT ") Then
            Return _Pold.GetDataScalar(InputString)
        End If
        Return InputString
    End Function

    Private Sub ActionReport(Dr As DataRow)
        If Dr Is Nothing Then Exit Sub
        If IsNull(Dr("PARAMETERS"), "") = "" Then Exit Sub
        Try
            Dim DtL As DataTable = GetReportLinks()
            Dim DtP As DataTable = GetReportParams()
            ' PARAMETERS holds three parts separated by SepLine: report file name, links,
            ' parameters. Fewer than three parts throws, and the error is logged.
            Dim Param() As String = Dr("PARAMETERS").ToString.Split(SepLine)
            ' The report file is looked up in the configured report directory.
            Dim Filename As String = _Pold.GetParameter("Répertoire Etats") + "\" + Param(0)
            ' Links and parameters are loaded with the same ¦ and ¶ separators used by
            ' ActionQuery.
            LoadDatatableWithStringValue(DtL, Param(1), "¦", "¶")
            LoadDatatableWithStringValue(DtP, Param(2), "¦", "¶")
            ActionReport(Filename, DtP, DtL)
        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "ActionReport:" + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the report with the first parameter row. It runs once per dispatch row when exactly one
    ''' link is flagged DISPATCH = 1, and otherwise runs a single time. A missing file is logged and
    ''' nothing runs.
    ''' </summary>
    Private Sub ActionReport(Filename As String, DtParam As DataTable, DtLink As DataTable)
        If PPr Is Nothing Then PPr = New PolyPrint With {.Pold = _Pold}
        If Not File.Exists(Filename) Then
            WriteErrorInEventLog(_Pold, "ActionReport:Fichier " & Filename & "inexistant")
            Exit Sub
        End If
        Try
            ' Dispatch mode applies only when exactly one link is flagged. With zero flagged
            ' links, or with several, the report runs once with the links as given.
            Dim DrCA() As DataRow = DtLink.Select("DISPATCH = 1")
            Dim DrPa As DataRow = DtParam.Rows(0)
            If DrCA.Length = 1 Then
                Dim DrCData As DataRow = DrCA(0)
                DrCA = DtLink.Select("ISNULL(DISPATCH,0) = 0 AND VALUE IS NOT NULL")
                ' The flagged link's VALUE is a query. Each row of its result drives one report
                ' run, so a query returning 3 rows produces 3 ExecReport calls.
                Dim Requete As String = DrCData("VALUE")
                Dim Dt As DataTable = _Pold.GetDataQuery(Requete, False, False, Nothing)
                If Dt Is Nothing Then WriteErrorInEventLog(_Pold, "Dispatch etat non valide") : Exit Sub
                For Each DrDispatch As DataRow In Dt.Rows
                    ' Writing into DrCData changes that row inside DtLink itself, so ExecReport
                    ' sees the current dispatch value. Column 0 feeds the link value and column 1
                    ' feeds the recipient.
                    DrCData("VALUE") = DrDispatch(0)
                    DrPa("EMAIL") = DrDispatch(1)
                    ' Optional columns are mapped by position and only when present. Because
                    ' column 8 is written after column 4, a result with nine or more columns takes
                    ' PDFNAME from column 8.
                    If DrDispatch.Table.Columns.Count > 2 Then DrPa("SUBJECT") = DrDispatch(2)
                    If DrDispatch.Table.Columns.Count > 3 Then DrPa("BODY") = DrDispatch(3)
                    If DrDispatch.Table.Columns.Count > 4 Then DrPa("PDFNAME") = DrDispatch(4)
                    If DrDispatch.Table.Columns.Count > 5 Then DrPa("CC") = DrDispatch(5)
                    If DrDispatch.Table.Columns.Count > 6 Then DrPa("CCI") = DrDispatch(6)
                    If DrDispatch.Table.Columns.Count > 7 Then DrPa("MAILFROM") = DrDispatch(7)
                    If DrDispatch.Table.Columns.Count > 8 Then DrPa("PDFNAME") = DrDispatch(8)
                    PPr.ExecReport(Filename, DrPa, DtLink)
                Next

            Else
                PPr.ExecReport(Filename, DrPa, DtLink)
            End If
        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "ActionReport:" + ex.Message)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Config is split on 'Ð' into at least 16 fields: the report path, 14 print and mail settings
    ''' in fixed order, and a final block of link lines. Too few fields throws, and the error is
    ''' logged. The path is used as given, without the report directory. ASSCOPY and DISPATCH are
    ''' True only for the text "1".
    ''' </summary>
    Friend Sub DirectReport(Config As String)
        Try
            Dim DtP As DataTable = GetReportParams()
            Dim DtL As DataTable = GetReportLinks()
            Dim Dr As DataRow = DtP.NewRow
            Dim Rep() As String = Config.Split("Ð"c)
            Dim Etat As String = Rep(0)
            Dr("IMP") = Rep(1)
            Dr("TYPE") = Rep(2)
            Dr("COPY") = Rep(3)
            Dr("ASSCOPY") = Rep(4) = "1"
            Dr("TRACE") = Rep(5)
            Dr("IMG") = Rep(6)
            Dr("DOC") = Rep(7)
            Dr("EMAIL") = Rep(8)
            Dr("CC") = Rep(9)
            Dr("CCI") = Rep(10)
            Dr("PDFNAME") = Rep(11)
            Dr("SUBJECT") = Rep(12)
            Dr("BODY") = Rep(13)
            Dr("COPY_PDF") = Rep(14)
            DtP.Rows.Add(Dr)
            ' Each link line has the form PARAMETER,VALUE,DISPATCH, separated by carriage returns.
            ' A line with fewer than three comma parts throws, and the whole report is abandoned.
            ' Extra comma parts are ignored.
            Dim RepL() As String = Rep(15).Split(ControlChars.Cr)
            For Each RL As String In RepL
                Dr = DtL.NewRow
                RL = RL.Replace(vbCr, "").Replace(vbLf, "").Replace(vbCrLf, "")
                Rep = RL.Split(","c)
                Dr("PARAMETER") = Rep(0)
                Dr("VALUE") = Rep(1)
                Dr("DISPATCH") = Rep(2) = "1"
                DtL.Rows.Add(Dr)
            Next
            ActionReport(Etat, DtP, DtL)
        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "DirectReport:" + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Parses Config exactly as DirectReport does, runs the same ActionReport overload, and logs
    ''' under the DirectReport prefix.
    ''' </summary>
    Friend Sub DirectPoyReport(Config As String)
        Try
            Dim DtP As DataTable = GetReportParams()
            Dim DtL As DataTable = GetReportLinks()
            Dim Dr As DataRow = DtP.NewRow
            Dim Rep() As String = Config.Split("Ð"c)
            Dim Etat As String = Rep(0)
            Dr("IMP") = Rep(1)
            Dr("TYPE") = Rep(2)
            Dr("COPY") = Rep(3)
            Dr("ASSCOPY") = Rep(4) = "1"
            Dr("TRACE") = Rep(5)
            Dr("IMG") = Rep(6)
            Dr("DOC") = Rep(7)
            Dr("EMAIL") = Rep(8)
            Dr("CC") = Rep(9)
            Dr("CCI") = Rep(10)
            Dr("PDFNAME") = Rep(11)
            Dr("SUBJECT") = Rep(12)
            Dr("BODY") = Rep(13)
            Dr("COPY_PDF") = Rep(14)
            DtP.Rows.Add(Dr)
            Dim RepL() As String = Rep(15).Split(ControlChars.Cr)
            For Each RL As String In RepL
                Dr = DtL.NewRow
                RL = RL.Replace(vbCr, "").Replace(vbLf, "").Replace(vbCrLf, "")
                Rep = RL.Split(","c)
                Dr("PARAMETER") = Rep(0)
                Dr("VALUE") = Rep(1)
                Dr("DISPATCH") = Rep(2) = "1"
                DtL.Rows.Add(Dr)
            Next
            ActionReport(Etat, DtP, DtL)
        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "DirectReport:" + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The first SepLine part of PARAMETERS holds the PolyReport parameter row. The optional second
    ''' part is passed on as print user parameters. FILTER and DISPATCH are read by position as
    ''' drp(1) and drp(2), which follows the column order of GetPolyReportParams.
    ''' </summary>
    Public Sub ActionPolyReport(dr As DataRow)
        Dim Prm As PolyReportMode
        Try
            NoData = False
            If dr Is Nothing Then Exit Sub
            If IsNull(dr("PARAMETERS"), "") = "" Then Exit Sub
            Dim DtPoly As DataTable = GetPolyReportParams()
            Dim Param() As String = dr("PARAMETERS").ToString.Split(SepLine)
            LoadDatatableWithStringValue(DtPoly, Param(0), "¦", "¶")
            Dim drp As DataRow = DtPoly.Rows(0)
            Dim Filter As String = IsNull(drp(1), "")
            ' An unrecognised TYPE leaves Prm at its default value, Preview. LoadPolyReport has no
            ' print or mail branch for Preview.
            Select Case IsNull(drp("TYPE"), "").ToString.ToLower
                Case ""
                    Prm = PolyReportMode.Preview
                Case "imprimer"
                    Prm = PolyReportMode.Print
                Case "envoi par mail"
                    Prm = PolyReportMode.SendMail
                Case "export pdf"
                    Prm = PolyReportMode.ExportPDF
            End Select
            ' When DISPATCH holds a query, each result row gives one report run. Column 1 is the
            ' PDF name in export mode and the recipient in the other modes.
            If IsNull(drp(2), "") <> "" Then
                Dim SQL As String = drp(2)
                Dim dre As DataRow
                Dim DtExec As DataTable = _Pold.GetDataQuery(SQL, False, False, Nothing)
                If DtExec Is Nothing Then Exit Sub
                For i As Integer = 0 To DtExec.Rows.Count - 1
                    dre = DtExec.Rows(i)
                    If Prm = PolyReportMode.ExportPDF Then
                        drp("PDFNAME") = dre(1)
                    Else
                        drp("EMAIL") = dre(1)
                    End If
                    If dre.Table.Columns.Count > 2 Then drp("SUBJECT") = dre(2)
                    If dre.Table.Columns.Count > 3 Then drp("BODY") = dre(3)
                    ' An empty or null column 4 keeps the current PDFNAME.
                    If dre.Table.Columns.Count > 4 Then drp("PDFNAME") = If(IsNull(dre(4), "") = "", drp("PDFNAME"), dre(4))
                    If dre.Table.Columns.Count > 5 Then drp("CC") = dre(5)
                    If dre.Table.Columns.Count > 6 Then drp("CCI") = dre(6)
                    If dre.Table.Columns.Count > 7 Then drp("MAILFROM") = dre(7)
                    If dre.Table.Columns.Count > 8 Then drp("COPY_PDF") = dre(8)
                    If dre.Table.Columns.Count > 9 Then drp("DOC") = dre(9)
                    ' The whole filter is lower-cased, then "{dispatch}" is replaced by column 0
                    ' with its quotes doubled. For example, "CLIENT = '{dispatch}'" with O'Neil
                    ' gives "client = 'O''Neil'".
                    drp("FILTER") = Filter.ToLower.Replace("{dispatch}", dre(0).ToString.Replace("'", "''"))
                    ' Dispatched runs never use the second panel. A single run takes it from
                    ' SECONDPANEL.
                    LoadPolyReport(drp, False, False, Prm, False, If(Param.Length >= 2, Param(1), ""))
                Next
            Else
                LoadPolyReport(drp, False, False, Prm, IsNull(drp("SECONDPANEL"), False), If(Param.Length >= 2, Param(1), ""))
            End If
        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "ActionPolyReport:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the report from ID and FILTER, then prints, or exports to PDF with an optional mail
    ''' afterwards.
    ''' </summary>
    Public Sub LoadPolyReport(Drp As DataRow, NewTab As Boolean, Create As Boolean, Ppm As PolyReportMode, SecondPanel As Boolean, PrintUserParams As String)
        Dim PoR As PolyReportBuild
        PoR = New PolyReportBuild(Drp("ID"), IsNull(Drp("FILTER"), ""), _Pold, Drp, Nothing, Nothing, 0)
        Select Case Ppm
            Case PolyReportMode.Print
                ' COPY defaults to 1 when it is empty or not a valid Short. ASSCOPY is read only
                ' when COPY is filled.
                Dim Copy As Short = 1
                Dim AssCopy As Boolean = False
                If IsNull(Drp("COPY"), "") <> "" Then
                    Try
                        Copy = CShort(Drp("COPY"))
                    Catch
                    End Try
                    AssCopy = IsNull(Drp("ASSCOPY"), False)
                End If
                PoR.Print(Drp, PrintUserParams, Copy, AssCopy)
            Case PolyReportMode.SendMail, PolyReportMode.ExportPDF
                ' Without PDFNAME, the file is named after the ID. A name starting with "SELECT "
                ' is computed by CompileFunction.
                Dim ExportPDF As String = IsNull(Drp("PDFNAME"), Drp("ID") + ".PDF")
                If ExportPDF.ToUpper.StartsWith("SELECT ") Then
                    ExportPDF = CompileFunction(_Pold, ExportPDF)
                End If
                If ExportPDF.IndexOf("\") = -1 And Not ExportPDF.ToLower.StartsWith("ftp://") Then
                    ExportPDF = My.Computer.FileSystem.SpecialDirectories.Temp + "\" + ExportPDF
                End If
                PoR.Print(ExportPDF, False, True)
                If Ppm = PolyReportMode.SendMail Then
                    Dim AxOF() As String = {ExportPDF}
                    ' The attachments are the exported PDF followed by the associated documents.
                    ' TRACE_ENVOI takes precedence over TRACE.
                    AxOF = GetFilesAssociatesDocs(_Pold, AxOF, Drp)
                    PoR.SendMail(AxOF, IsNull(Drp("EMAIL"), ""), IsNull(Drp("SUBJECT"), ""), IsNull(Drp("BODY"), ""), IsNull(Drp("MAILFROM"), ""), False, IsNull(Drp("CC"), ""), IsNull(Drp("CCI"), ""), False, IsNull(Drp("TRACE_ENVOI"), IsNull(Drp("TRACE"), "")), IsNull(Drp("ACCUSE_RECEPTION_MAIL"), False), IsNull(Drp("ACCUSE_LECTURE_MAIL"), False), IsNull(Drp("IMPORTANCE_MAIL"), ""))
                End If
        End Select
        PoR = Nothing
    End Sub
    ''' <summary>
    ''' Column order matters here, because ActionPolyReport reads FILTER and DISPATCH by index 1 and
    ''' 2.
    ''' </summary>
    Public Function GetPolyReportParams() As DataTable
        Dim DtPoly As DataTable
        DtPoly = New DataTable("polyreportparams")
        DtPoly.Columns.Add("ID")
        DtPoly.Columns.Add("FILTER")
        DtPoly.Columns.Add("DISPATCH")
        DtPoly.Columns.Add("IMP")
        DtPoly.Columns.Add("TYPE")
        DtPoly.Columns.Add("COPY")
        DtPoly.Columns.Add("ASSCOPY", GetType(Boolean))
        DtPoly.Columns.Add("TRACE")
        DtPoly.Columns.Add("IMG")
        DtPoly.Columns.Add("DOC")
        DtPoly.Columns.Add("EMAIL")
        DtPoly.Columns.Add("CC")
        DtPoly.Columns.Add("CCI")
        DtPoly.Columns.Add("PDFNAME")
        DtPoly.Columns.Add("SUBJECT")
        DtPoly.Columns.Add("BODY")
        DtPoly.Columns.Add("DIRECTSEND", GetType(Boolean))
        DtPoly.Columns.Add("MAILFROM")
        DtPoly.Columns.Add("SECONDPANEL", GetType(Boolean))
        DtPoly.Columns.Add("TRACE_ENVOI")
        DtPoly.Columns.Add("COPY_PDF")
        DtPoly.Columns.Add("PRINTER_SETTINGS", GetType(Byte()))
        DtPoly.Columns.Add("ACCUSE_RECEPTION_MAIL", GetType(Boolean))
        DtPoly.Columns.Add("ACCUSE_LECTURE_MAIL", GetType(Boolean))
        DtPoly.Columns.Add("IMPORTANCE_MAIL")
        Return DtPoly
    End Function
    ''' <summary>
    ''' Writes every image in the staging query to disk. It then clears the stored blob and records
    ''' the file path in IMAGE, but only after the file exists. A failure on one image is logged,
    ''' and the loop moves on to the next image.
    ''' </summary>
    Public Sub Image()
        Dim DtImage As DataTable = _Pold.GetDataQuery("SELECT * FROM Image_Traitement_Table_Image", False, True, Nothing)
        If DtImage Is Nothing Then Exit Sub
        For Each DrImage As DataRow In DtImage.Rows
            Dim Imger As System.Drawing.Image = Nothing
            Dim txt As String
            Dim Textdossier As String
            Dim Textext As String
            If Not (IsDBNull(DrImage("IMAGE"))) And Not (IsDBNull(DrImage("NOM_FICHIER"))) Then
                txt = DrImage("NOM_FICHIER")
                If txt <> "" Then
                    Try
                        ' The folder part is kept as given. A name without any backslash makes
                        ' this Substring throw, so that image is only logged.
                        Textdossier = txt.Substring(0, txt.LastIndexOf("\"))
                        ' Characters that are invalid in file names are replaced by spaces in the
                        ' file part.
                        txt = txt.Substring(txt.LastIndexOf("\") + 1).Replace("\", " ").Replace("/", " ").Replace(":", " ").Replace("?", " ").Replace("*", " ").Replace("<", " ").Replace(">", " ").Replace("|", " ")
                        ' The extension is lower-cased. A name without a dot is saved as .jpg.
                        If txt.Contains(".") Then
                            Textext = txt.Substring(txt.LastIndexOf(".")).ToLower
                            txt = txt.Substring(0, txt.LastIndexOf("."))
                        Else
                            Textext = ".jpg"
                        End If
                        txt = Textdossier & "\" & txt
                        Imger = GetImageFromBytes(DrImage("IMAGE"))
                        If Not Directory.Exists(Textdossier) Then Directory.CreateDirectory(Textdossier)
                        Dim nx As Short = 1
                        Dim Ntxt As String = txt
                        ' The file is never overwritten. If photo.png exists, the image is saved
                        ' as "photo (1).png", then "(2)", and so on.
                        Do While File.Exists(Ntxt & Textext)
                            Ntxt = txt & " (" & nx.ToString & ")"
                            nx += 1
                        Loop
                        ' The format follows the extension. Any other extension is still kept in
                        ' the name, but the data is saved as JPEG.
                        Dim Imgf As Imaging.ImageFormat = Imaging.ImageFormat.Jpeg
                        Select Case Textext
                            Case ".jpg"
                                Imgf = Imaging.ImageFormat.Jpeg
                            Case ".bmp"
                                Imgf = Imaging.ImageFormat.Bmp
                            Case ".png"
                                Imgf = Imaging.ImageFormat.Png
                            Case ".tif"
                                Imgf = Imaging.ImageFormat.Tiff
                        End Select
                        ' The path is converted to the platform separator before saving. The
                        ' existence check below uses the original path.
                        Imger.Save((Ntxt & Textext).Replace("\", IO.Path.DirectorySeparatorChar), Imgf)
                        If File.Exists(Ntxt & Textext) Then
                            ' Single quotes are doubled in both values before they are placed into
                            ' the UPDATE text.
                            _Pold.ExecuteQuery("UPDATE IMAGE SET IMAGE = NULL, DOCUMENT_LIE = '" & (Ntxt & Textext).Replace("'", "''") & "' WHERE ID = '" & DrImage("ID").ToString.Replace("'", "''") & "'")
                        End If

                    Catch ex As Exception
                        WriteErrorInEventLog(_Pold, "Copie Image : " & ex.Message)
                    Finally
                        ' The image is disposed whether the save succeeds or fails.
                        If Imger IsNot Nothing Then Imger.Dispose()
                    End Try
                End If
            End If
        Next
    End Sub
End Class
