Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO

''' <summary>
''' Loads report files, fills their parameters from a table of name/value rows, logs every table on
''' to the database server, and exports the result to a file that can then be printed or mailed.
''' ExecReport drives the order GetReport, SetConnection, FillReport, export, then PrintRp or
''' SendMail, so the report is logged on and filled before any export or print. Reports are loaded
''' once into Rps and callers always work on a clone, which they close and dispose while the cached
''' original stays open. GetQuery and UpdateField use the same cache to list the database views a
''' report reads and to re-verify a report against the database.
''' </summary>
Public Class PolyPrint
    ''' <summary>
    ''' Cache with one loaded report per file path; entries are added but never removed, and only
    ''' clones are handed out.
    ''' </summary>
    Private Rps As New List(Of ReportDocument)
    Friend Pold As PolyData

    ''' <summary>
    ''' DrP describes the output (PDFNAME, TYPE, EMAIL, IMP and so on); DtLink holds a parameter
    ''' name in column 0 and its value in VALUE. Every exception is logged and swallowed, so the
    ''' caller gets no failure signal.
    ''' </summary>
    Public Sub ExecReport(ByVal Filename As String, ByVal DrP As DataRow, ByVal DtLink As DataTable)
        Dim Rp As ReportDocument = Nothing
        Try
            ' =========================Charge le rapport =========================
            Rp = GetReport(Filename)
            '========================= Nom du document à éditer =================
            Dim sFilename As String
            sFilename = GlobalFunctions.IsNull(DrP!PDFNAME, "")
            If sFilename = "" Then
                ' Default output path, e.g. C:\Etats\Facture.rpt gives
                ' C:\Etats\Temp\MiriNix\Facture.pdf; the last three characters are replaced with
                ' "pdf", which assumes a three-letter extension.
                sFilename = Filename.Substring(0, Filename.LastIndexOf("\") + 1) + "Temp\MiriNix\"
                sFilename &= Filename.Substring(Filename.LastIndexOf("\") + 1)
                sFilename = sFilename.Substring(0, sFilename.Length - 3) + "pdf"
            Else
                ' A given PDFNAME goes through GetResultTestSQL first; a result without any
                ' backslash is taken as a bare file name and placed in the report's Temp\MiriNix
                ' folder.
                sFilename = Pold.GetResultTestSQL(sFilename)
                If sFilename.LastIndexOf("\") < 0 Then sFilename = Filename.Substring(0, Filename.LastIndexOf("\") + 1) + "Temp\MiriNix\" + sFilename
            End If
            ' Both branches above leave a backslash in the path, so the folder part can be cut at
            ' the last one.
            If Not System.IO.Directory.Exists(sFilename.Substring(0, sFilename.LastIndexOf("\"))) Then
                System.IO.Directory.CreateDirectory(sFilename.Substring(0, sFilename.LastIndexOf("\")))
            End If
            ' A file left by an earlier run is removed so the export writes a fresh one.
            If System.IO.File.Exists(sFilename) Then
                GC.Collect()
                Kill(sFilename)
            End If
            '===============================Connection =========================
            SetConnection(Rp, Pold.User, Pold.Pwd)
            '================================Remplissage du rapport ============
            FillReport(Rp, DtLink)
            ' The format follows the last three characters of the output name: "xls" gives Excel,
            ' "doc" gives Word, anything else gives PDF, so "result.xlsx" ends in "lsx" and is
            ' exported as PDF.
            Select Case sFilename.Substring(sFilename.Length - 3).ToLower
                Case "xls"
                    Rp.ExportToDisk(ExportFormatType.Excel, sFilename)
                Case "doc"
                    Rp.ExportToDisk(ExportFormatType.WordForWindows, sFilename)
                Case Else
                    Rp.ExportToDisk(ExportFormatType.PortableDocFormat, sFilename)
            End Select
            '=================================Travail en fonction du type ====================
            Select Case DrP!TYPE.ToString.ToLower
                ' TYPE is compared in lower case; any other value only leaves the exported file on
                ' disk.
                Case "imprimer"
                    PrintRp(Rp, DrP)
                Case "envoi par mail"
                    ' With no address nothing is sent and only an event is logged; the exported
                    ' file stays in place.
                    If GlobalFunctions.IsNull(DrP!EMAIL, "") <> "" Then
                        GlobalFunctions.SendMail(Pold, DrP!EMAIL, GlobalFunctions.IsNull(DrP!SUBJECT, ""), GlobalFunctions.IsNull(DrP!BODY, ""), New String() {sFilename}, GlobalFunctions.IsNull(DrP!CC, ""), GlobalFunctions.IsNull(DrP!CCI, ""), False)
                    Else
                        GlobalFunctions.WriteErrorInEventLog(Pold, "Envoi du document " & sFilename & " par mail impossible car Mail non renseigné")
                    End If
            End Select
            ' Only the clone is released here; the original in Rps stays loaded for later calls.
            Rp.Close()
            Rp.Dispose()
            Rp = Nothing
        Catch ex As Exception
            GlobalFunctions.WriteErrorInEventLog(Pold, ex.Message)
            ' Rp is still Nothing when GetReport found no file, since the first use of it then
            ' throws straight into this handler.
            If Not Rp Is Nothing Then
                Rp.Close()
                Rp.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Selects the printer, applies stored printer settings when the row has them, and prints,
    ''' falling back to a plain copy-count print and finally to the default printer.
    ''' </summary>
    Private Sub PrintRp(ByVal Rp As ReportDocument, ByVal Drp As DataRow)
        ' IMP must equal an installed printer name exactly; otherwise the system default printer
        ' is used.
        If PrinterIsExists(GlobalFunctions.IsNull(Drp!IMP, "")) Then
            Rp.PrintOptions.PrinterName = Drp!IMP
        Else 'Imprimante par default
            Rp.PrintOptions.PrinterName = GetDefaultPrinter()
        End If
        Dim PSettings As System.Drawing.Printing.PrinterSettings = Nothing
        ' Stored settings are used only when the row has both a PRINTER_SETTINGS value and a
        ' printer name; the same row test picks the print path below.
        If Not IsDBNull(Drp!PRINTER_SETTINGS) And GlobalFunctions.IsNull(Drp!IMP, "") <> "" Then
            Try
                Dim Blb() As Byte = CType(Drp!PRINTER_SETTINGS, Byte())
                Dim MS As New System.IO.MemoryStream(Blb)
                ' The byte value is read back with a BinaryFormatter bound through
                ' PolyPrinterSettingBinder and must yield a PolyPrinterSetting.
                Dim BF As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter() With {.Binder = New PolyPrinterSettingBinder}
                Dim PS As PolyPrinterSetting = CType(BF.Deserialize(MS), PolyPrinterSetting)
                PSettings = PS.GetPrinterSettings
                ' The report's margins are kept before CopyFrom and reapplied after it, so copying
                ' the printer's page settings does not replace them.
                Dim Pm As PageMargins = Rp.PrintOptions.PageMargins
                Rp.PrintOptions.CopyFrom(PSettings, New System.Drawing.Printing.PageSettings(PSettings))
                Rp.PrintOptions.ApplyPageMargins(Pm)
            Catch ex As Exception
                ' A failure here is only logged; the print below still takes the stored-settings
                ' branch, because that choice depends on the row, not on whether loading worked.
                GlobalFunctions.WriteErrorInEventLog(Pold, "Erreur dans le chargement des paramètres de l'imprimante.")
            End Try
        End If
        Try
            If IsDBNull(Drp!PRINTER_SETTINGS) Or GlobalFunctions.IsNull(Drp!IMP, "") = "" Then
                ' An empty COPY means one copy and ASSCOPY defaults to False; page numbers 0 and 0
                ' ask Crystal Reports to print all pages.
                Rp.PrintToPrinter(If(GlobalFunctions.IsNull(Drp!COPY, "") = "", 1, GlobalFunctions.IsNull(Drp!COPY, "")), GlobalFunctions.IsNull(Drp!ASSCOPY, False), 0, 0)
            Else
                ' If printing with the stored settings throws, the copy-count print is tried once
                ' on the same printer.
                Try
                    Rp.PrintToPrinter(PSettings, New System.Drawing.Printing.PageSettings(PSettings), False)
                Catch ex As Exception
                    Rp.PrintToPrinter(If(GlobalFunctions.IsNull(Drp!COPY, "") = "", 1, GlobalFunctions.IsNull(Drp!COPY, "")), GlobalFunctions.IsNull(Drp!ASSCOPY, False), 0, 0)
                End Try
            End If
            ' The TRACE SQL runs only after a print call returned; if that query throws, the
            ' handler below logs it and prints again on the default printer.
            Trace(GlobalFunctions.IsNull(Drp!TRACE, ""))
        Catch ex As Exception
            ' Last attempt: log, switch to the default printer and print with the copy count; a
            ' second failure is only logged.
            GlobalFunctions.WriteErrorInEventLog(Pold, "Erreur d'impression vers " & Rp.PrintOptions.PrinterName)
            Try
                Rp.PrintOptions.PrinterName = GetDefaultPrinter()
                Rp.PrintToPrinter(If(GlobalFunctions.IsNull(Drp!COPY, "") = "", 1, GlobalFunctions.IsNull(Drp!COPY, "")), GlobalFunctions.IsNull(Drp!ASSCOPY, False), 0, 0)
            Catch ex2 As Exception
                GlobalFunctions.WriteErrorInEventLog(Pold, "Erreur d'impression vers " & Rp.PrintOptions.PrinterName)
            End Try
        End Try
    End Sub

    Private Sub Trace(ByVal SQL As String)
        ' Runs the given SQL text unchanged through Pold.
        Pold.ExecuteQuery(SQL)
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive match against the names of installed printers.
    ''' </summary>
    Public Function PrinterIsExists(ByVal PrinterName As String) As Boolean
        For Each printer As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            If PrinterName = printer Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetDefaultPrinter() As String
        ' A new PrinterSettings object starts on the system default printer, so its name is that
        ' printer's name.
        Dim Pd As New System.Drawing.Printing.PrinterSettings
        Return Pd.PrinterName
    End Function

    ''' <summary>
    ''' Adds Value to the parameter's current values without clearing them and applies them; any
    ''' error is ignored without logging.
    ''' </summary>
    Private Sub ApplyValue(ByVal Rp As ReportDocument, ByVal ParameterName As String, ByVal Value As Object)
        Try
            Dim dpvCurrent As New ParameterDiscreteValue
            Dim fdCurrent As ParameterFieldDefinition
            dpvCurrent.Value = Value
            fdCurrent = Rp.DataDefinition.ParameterFields(ParameterName)
            fdCurrent.CurrentValues.Add(dpvCurrent)
            fdCurrent.ApplyCurrentValues(fdCurrent.CurrentValues)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' First pass sets each parameter named in DtLink; second pass gives every main-report
    ''' parameter still without a value its defaults or a type-based placeholder.
    ''' </summary>
    Private Sub FillReport(ByVal Rp As ReportDocument, ByVal DtLink As DataTable)
        'Remplissage de tous les paramêtres

        Dim i As Short = 0
        Dim Ftv As Object
        Dim PF As ParameterFieldDefinition = Nothing
        Dim dpv1 As ParameterDiscreteValue

        For Each DrLink As DataRow In DtLink.Rows
            ' Reset per row so a name not found in the report does not reuse the previous row's
            ' parameter.
            PF = Nothing
            i = 0
            ' The lookup is retried up to 15 times on COMException; the 15th failure, or any other
            ' exception, leaves the whole method, skipping the remaining rows and the second pass.
            Do
                i += 1
                Try
                    If ParameterExists(Rp, DrLink(0)) Then
                        PF = Rp.DataDefinition.ParameterFields.Item(DrLink(0))
                    End If
                    Exit Do
                Catch ex As System.Runtime.InteropServices.COMException
                    If i = 15 Then
                        Exit Sub
                    End If
                Catch
                    Exit Sub
                End Try
            Loop

            ' Null VALUE becomes ""; "USER_NAME()" in any case becomes Pold.User, and any value
            ' starting with "GETDATE()" becomes Pold.GetDate.
            Ftv = GlobalFunctions.IsNull(DrLink!VALUE, "")
            If GlobalFunctions.IsNull(Ftv, "") <> "" Then
                If Ftv.ToString.ToUpper = "USER_NAME()" Then Ftv = Pold.User
                If Ftv.ToString.ToUpper.StartsWith("GETDATE()") Then Ftv = Pold.GetDate
            End If
            If Not PF Is Nothing Then
                Try
                    PF.CurrentValues.Clear()
                    Dim Pvs As ParameterValues = PF.CurrentValues
                    ' Only discrete parameters receive values; other kinds are left with the
                    ' values cleared above and are handled by the second pass.
                    Select Case PF.DiscreteOrRangeKind
                        Case DiscreteOrRangeKind.DiscreteValue
                            Dim ar() As String
                            ' A pipe-separated value becomes several discrete values with single
                            ' quotes removed, e.g. "'A'|'B'" gives A and B.
                            If Ftv.ToString.Contains("|") Then
                                ar = Ftv.ToString.Split("|"c)
                                For Each sv As String In ar
                                    sv = sv.Replace("'", "")
                                    dpv1 = New ParameterDiscreteValue
                                    ' Text shaped like a GUID is wrapped in braces, e.g.
                                    ' 12345678-1234-1234-1234-123456789abc becomes
                                    ' {12345678-1234-1234-1234-123456789abc}.
                                    If IsGuid(sv) Then sv = "{" & sv & "}"
                                    Try
                                        dpv1.Value = sv
                                    Catch
                                        dpv1.Value = GlobalFunctions.IsNull(sv, "")
                                    End Try
                                    Pvs.Add(dpv1)
                                Next
                            Else
                                dpv1 = New ParameterDiscreteValue
                                If IsGuid(Ftv.ToString) Then
                                    Try
                                        dpv1.Value = "{" & Ftv.ToString & "}"
                                    Catch
                                        dpv1.Value = Ftv.ToString
                                    End Try
                                Else
                                    ' An empty value becomes "01/01/1900" for date parameters and
                                    ' False for booleans; other types keep "".
                                    If GlobalFunctions.IsNull(Ftv, "").ToString = "" Then
                                        If PF.ValueType.ToString = "DateField" Then Ftv = "01/01/1900"
                                        If PF.ValueType.ToString = "BooleanField" Then Ftv = False
                                    Else
                                        ' A non-empty boolean value is converted through
                                        ' Pold.GetSQLCondition before it is assigned.
                                        If PF.ValueType.ToString = "BooleanField" Then Ftv = Pold.GetSQLCondition(Ftv)
                                    End If
                                    Try
                                        dpv1.Value = GlobalFunctions.IsNull(Ftv, "")
                                    Catch
                                        dpv1.Value = GlobalFunctions.IsNull(Ftv, "")
                                    End Try
                                End If
                                Pvs.Add(dpv1)
                            End If
                    End Select
                    PF.ApplyCurrentValues(Pvs)
                Catch ex As Exception
                    GlobalFunctions.WriteErrorInEventLog(Pold, ex.Message)
                End Try
            End If
        Next

        Try
            For j As Integer = 0 To Rp.DataDefinition.ParameterFields.Count - 1
                PF = Rp.DataDefinition.ParameterFields(j)
                ' An empty ReportName marks a main-report parameter; subreport parameters are
                ' skipped here. Any error ends this pass silently.
                If PF.ReportName = "" Then
                    If PF.CurrentValues.Count = 0 Then
                        ' Defaults defined in the report win over the placeholder values.
                        If PF.DefaultValues.Count > 0 Then
                            PF.ApplyCurrentValues(PF.DefaultValues)
                        Else
                            dpv1 = New ParameterDiscreteValue
                            Ftv = ""
                            If PF.ValueType.ToString = "DateField" Then Ftv = "01/01/1900"
                            If PF.ValueType.ToString = "BooleanField" Then Ftv = False
                            Try
                                dpv1.Value = GlobalFunctions.IsNull(Ftv, "")
                            Catch
                                dpv1.Value = GlobalFunctions.IsNull(Ftv, "")
                            End Try
                            PF.CurrentValues.Add(dpv1)
                            PF.ApplyCurrentValues(PF.CurrentValues)
                        End If
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

    Private Function ParameterExists(ByVal Rp As ReportDocument, ByVal Name As String) As Boolean
        For Each Pf As ParameterFieldDefinition In Rp.DataDefinition.ParameterFields
            ' Case-sensitive comparison with each parameter name of the main report.
            If Pf.Name = Name Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Checks only length 36 and hyphen positions in an 8-4-4-4-12 layout; the other characters are
    ''' not checked, so "abcdefgh-ijkl-mnop-qrst-uvwxyzabcdef" also passes.
    ''' </summary>
    Private Function IsGuid(ByVal Id As String) As Boolean
        If Id.Length <> 36 Then Return False
        If Id.IndexOf("-") <> 8 Then Return False
        Id = Id.Substring(Id.IndexOf("-") + 1)
        If Id.IndexOf("-") <> 4 Then Return False
        Id = Id.Substring(Id.IndexOf("-") + 1)
        If Id.IndexOf("-") <> 4 Then Return False
        Id = Id.Substring(Id.IndexOf("-") + 1)
        If Id.IndexOf("-") <> 4 Then Return False
        Id = Id.Substring(Id.IndexOf("-") + 1)
        If Len(Id) <> 12 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Points every table of the report, and recursively of each subreport, at Pold's server and
    ''' database with the given credentials.
    ''' </summary>
    Private Sub SetConnection(ByVal Rp As ReportDocument, ByVal UserID As String, ByVal Password As String)
        Dim MyTableLogOnInfo As New TableLogOnInfo

        Dim MyConnectionInfo As New ConnectionInfo()
        With MyConnectionInfo
            .ServerName = Pold.Server
            .DatabaseName = Pold.DataBase
            ' A user named "dbo" in any case is replaced by "sa"; any other user is passed
            ' unchanged.
            .UserID = IIf(UserID.ToLower = "dbo", "sa", UserID)
            .Password = Password
        End With
        For Each Dbtable As Table In Rp.Database.Tables
            MyTableLogOnInfo = Dbtable.LogOnInfo
            MyTableLogOnInfo.ConnectionInfo = MyConnectionInfo
            Dbtable.ApplyLogOnInfo(MyTableLogOnInfo)
        Next
        For Each Sr As ReportDocument In Rp.Subreports
            SetConnection(Sr, UserID, Password)
        Next

    End Sub

    Private Function GetReport(ByVal Filename As String) As ReportDocument
        For Each Rp As ReportDocument In Rps
            If Rp.FileName.ToLower = "rassdk://" & Filename.ToLower Then
                Return Rp.Clone
            End If
        Next
        If System.IO.File.Exists(Filename) Then
            Dim Rp As New ReportDocument
            ' Loaded through a temporary copy and kept in the cache; the caller gets a clone. A
            ' missing file returns Nothing.
            Rp.Load(Filename, OpenReportMethod.OpenReportByTempCopy)
            Rps.Add(Rp)
            Return Rp.Clone
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns "Ok:" followed by one line per table that is a database view, "Name;0" for the main
    ''' report and "Name;1" for a subreport, or "Er:" plus a message.
    ''' </summary>
    Public Function GetQuery(ByVal Filename As String) As String
        Dim Rp As ReportDocument
        Rp = GetReport(Filename)
        If Rp Is Nothing Then Return "Er:Erreur sur Etat"
        Try
            Dim SQL As String = ""

            For Each TheTable As CrystalDecisions.CrystalReports.Engine.Table In Rp.Database.Tables
                If Not TheTable Is Nothing Then
                    ' A table counts as a view when sysobjects holds a view (XTYPE 'V') of that
                    ' name; quotes in the name are doubled and the comparison is in lower case.
                    If Pold.GetDataScalar("SELECT LOWER(NAME) FROM dbo.sysobjects WHERE XTYPE = 'V' AND NAME = '" & TheTable.Name.Replace("'", "''") & "'") = TheTable.Name.ToLower Then SQL &= TheTable.Name & ";0" & vbLf
                End If
            Next
            'Pour les sous rapport
            For Each SR As ReportDocument In Rp.Subreports
                For Each TheTable As CrystalDecisions.CrystalReports.Engine.Table In SR.Database.Tables
                    If Not TheTable Is Nothing Then
                        If Pold.GetDataScalar("SELECT LOWER(NAME) FROM dbo.sysobjects WHERE XTYPE = 'V' AND NAME = '" & TheTable.Name.Replace("'", "''") & "'") = TheTable.Name.ToLower Then SQL &= TheTable.Name & ";1" & vbLf
                    End If
                Next
            Next
            Rp.Close()
            Rp.Dispose()
            Rp = Nothing
            Return "Ok:" & SQL
        Catch ex As Exception
            Rp.Close()
            Rp.Dispose()
            Return "Er:" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Copies the .rpt file to .old, logs on, verifies the report against the database and saves it
    ''' back; returns "Ok:", "Er:" plus a message, or "Erreur sur Etat" without a prefix when the
    ''' file is missing.
    ''' </summary>
    Public Function UpdateField(ByVal Filename As String) As String
        Dim Rp As ReportDocument
        Rp = GetReport(Filename)
        If Rp Is Nothing Then Return "Erreur sur Etat"
        Try
            ' The path is the FileName without its prefix and in lower case, e.g.
            ' c:\etats\facture.rpt is backed up to c:\etats\facture.old, overwriting an older
            ' backup.
            System.IO.File.Copy(Rp.FileName.ToLower.Replace("rassdk://", ""), Rp.FileName.ToLower.Replace("rassdk://", "").Replace(".rpt", ".old"), True)
            SetConnection(Rp, Pold.User, Pold.Pwd)
            Rp.VerifyDatabase()
            ' The cached original in Rps is not reloaded, so later GetReport calls keep cloning
            ' the version loaded before this save.
            Rp.SaveAs(Rp.FileName)
            Rp.Close()
            Rp.Dispose()
            Return "Ok:"
        Catch ex As Exception
            Rp.Close()
            Rp.Dispose()
            Return "Er:" & ex.Message
        End Try
    End Function

End Class
