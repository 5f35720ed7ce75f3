Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Text.RegularExpressions


''' <summary>
''' Lays a report out in two phases. Construction runs Init, which turns the report's XML definition
''' and its data rows into rows of Dt; each row holds one drawable element with its page, position,
''' size, paint layer and value. Printing then only reads Dt. PDoc's PrintPage event repaints one
''' page of Dt rows per call.
''' </summary>
Public Class PolyReportService
    Public _Pold As PolyData
    Public Id As String
    ''' <summary>
    ''' Every size read from the XML is multiplied by this factor before it is used as a page
    ''' coordinate. For example, a width of 10 becomes 39.37 and the 210 × 297 default page becomes
    ''' about 826.8 × 1169.3.
    ''' </summary>
    Public _Zoom As Decimal = 3.93700787401575D
    ''' <summary>
    ''' Page size after scaling by _Zoom, set by AdjustMarge from the page element or from the 210 ×
    ''' 297 default.
    ''' </summary>
    Public Width, Height As Decimal
    ''' <summary>
    ''' Its QueryPageSettings and PrintPage handlers below produce the output; Print only configures
    ''' it and calls Print.
    ''' </summary>
    Friend WithEvents PDoc As New PrintDocument
    ''' <summary>
    ''' Never shown. It only supplies Graphics objects for measuring text, RTF and fonts during
    ''' layout, before any printer Graphics exists.
    ''' </summary>
    Dim Gr As New Form
    ''' <summary>
    ''' URL template for GetQrCode; the placeholders {width}, {height} and {text} are replaced
    ''' before the image is downloaded.
    ''' </summary>
    Public QRCodeString As String

    ''' <summary>
    ''' Used in GetCellRectPrint to turn multi-line plain text that overflows its box into aligned
    ''' RTF, so the RTF printer can split it across pages.
    ''' </summary>
    Friend WithEvents RTB As New PolyReportRTB

    ''' <summary>
    ''' Print-parameter row. SetPrinterParams writes IMP and PRINTER_SETTINGS into it. Print, Trace,
    ''' CopyPDF and SendMail read TRACE, COPY_PDF, PDFNAME, EMAIL, SUBJECT, BODY, CC and CCI.
    ''' SetPrinterParams, CopyPDF and SendMail do nothing when it is Nothing.
    ''' </summary>
    Public _DrParam As DataRow
    ''' <summary>
    ''' Per-user printer table serialized as a string. SetPrinterParams loads it with the same two
    ''' separators used for chart definitions.
    ''' </summary>
    Public _PrintUserParams As String
    Public _NBCopy As Integer
    Public _AssCopy As Boolean
    Friend _Filter As String
    ''' <summary>
    ''' Vertical layout cursor in page units. Every placed section advances it, NewPage resets it to
    ''' _mgtop, and most positioning is relative to it.
    ''' </summary>
    Friend _TopRecord As Integer = 0
    ''' <summary>
    ''' Top of the current multi-column detail row; each column restarts at this Y so the columns
    ''' sit side by side.
    ''' </summary>
    Dim _y As Decimal
    ''' <summary>
    ''' Layout output. LoadInDt adds one row per element with ELT, X, T, Y, W, H, PLAN, PAGE, VALUE,
    ''' FONT, colors, DR (the data row), PRINT_BOTTOM and VALUE_BASE. H = -1 marks a frame (line,
    ''' rectangle or subreport) whose bottom is not known yet.
    ''' </summary>
    Dim MultiColumSaveY As Decimal
    ''' <summary>
    ''' Elements that did not fit on the current page. GetCellRectPrint adds rows positionally.
    ''' DtWaitControl reads them back as ELT, VALUE, VALUE2, RVALUE, RVALUE2, VALUE_BASE and FIXE.
    ''' </summary>
    Friend Dt As DataTable = PolyReportTableDefinition.GetPolyReportBuild()
    ''' <summary>
    ''' Measures RTF (returning a separator-delimited info string) and draws it; used both during
    ''' layout and in PaintAllObjects.
    ''' </summary>
    Dim DtWait As DataTable = PolyReportTableDefinition.GetPolyReportWaitElement()
    Dim RTBP As New PolyRtbPrint
    Dim _mgleft, _mgtop, _mgright, _mgbottom As Decimal
    ''' <summary>
    ''' _HDispo is the vertical room the body may use. Overflow tests compare it with _y, and
    ''' AddPageFooter temporarily raises it.
    ''' </summary>
    Dim _HeightPageFooter, _HeightPageHeader, _WDispo, _HDispo, OWidth, OHeight As Decimal
    ''' <summary>
    ''' Index 0 is the main report. GetSr appends one entry per subreport element and reuses it on
    ''' later rows, and the Doc property reads entry 0.
    ''' </summary>
    Friend PolyReports As New List(Of PolyReport)
    Public PrMain As PolyReport
    ''' <summary>
    ''' _CurrentPage is the physical page stored in Dt.PAGE. _PageNumber and _TotalPageCount feed
    ''' {pagenumber} and {totalpagecount} and are reset by a group marked reinitpagenumber.
    ''' </summary>
    Dim _CurrentPage, _PageNumber, _TotalPageCount As Integer
    Dim _FtBase As Drawing.Font = New Font("Arial", 10)
    ''' <summary>
    ''' Default font for cells. SetPrinterParams may replace it from the report's defaultfont, and
    ''' GetFont falls back to its family and size.
    ''' </summary>
    Friend _Ft As Drawing.Font = New Font("Arial", 10)
    Dim _FtS As Drawing.Font = New Font("Arial", 7)
    Dim _BrBl As New SolidBrush(Color.Blue)
    ''' <summary>
    ''' _STFormatCell is shared by every text draw; SetCellAlignment mutates it just before each
    ''' DrawString.
    ''' </summary>
    Dim _STFormatSection, _STFormatCell As StringFormat
    'VAR Pour le lcalcul de la hauteur des groupes
    Dim Lrg As New List(Of RepeatGroup)
    Dim CloseGroup As PolyReportGroup
    ''' <summary>
    ''' True while a column other than the last of a multi-column detail row is loaded.
    ''' DtWaitControl then places overflow relative to the keep-unit start instead of the topmost
    ''' waiting element.
    ''' </summary>
    Dim SectionMultiColumn As Boolean = False
    'Var pour suivre les sections keepunit
    Dim KeepUnitElt As Xml.XmlElement
    Dim KeepUnitIndex As Integer
    ''' <summary>
    ''' Set while DtWaitControl runs. Sections it loads through NewPage (page headers, repeated
    ''' group headers) then add their own height instead of re-entering the wait handling.
    ''' </summary>
    Dim OnWaitControl As Boolean
    ''' <summary>
    ''' Set during LoadSection's dry run of a complete-page section. LoadInDt records nothing then,
    ''' and GetCellRectPrint and LoadSubReport return placeholder sizes.
    ''' </summary>
    Dim AnalyseOnCompletePage As Boolean
    Dim CompletePage As Boolean
    'Var pour la largeur fixe des barres d'un graphique par examlpe
    Dim BaseValueDouble
    'Var pour la répétition d'un rectangle ou d'un line sur les sauts de page
    Dim RepeatRectSR As DataRow
    Dim RepeatRectPR As PolyReport
    ''' <summary>
    ''' True while NewPage reprints repeated group headers, so LoadDataWithPR does not push or pop
    ''' Lrg for those passes.
    ''' </summary>
    Public OnRepeatGroup As Boolean
    'Var Privates
    Dim _StopTrace As Boolean
    ''' <summary>
    ''' Page-level rotation read in QueryPageSettings. Any positive value makes RotationGraphic set
    ''' a transform even for elements with no rotation of their own.
    ''' </summary>
    Dim BaseRotation As Short
    '************************
    Dim Hardx, Hardy As Decimal
    '************************

    Public Sub New(ByVal Pold As PolyData, ByVal Id As String, ByVal Filter As String, Optional ByVal DrParam As DataRow = Nothing, Optional ByVal PrintUserParams As String = Nothing)

        ' Without a data object no report is loaded and Init never runs, so Dt stays empty and
        ' PrintPage exits at once.
        If Pold Is Nothing Then Exit Sub

        _Pold = Pold
        ' The font named by a data parameter becomes the base font; an unreadable or missing value
        ' falls back to Arial 10.
        _FtBase = GlobalFunctions.GetFontFromString(Pold.GetParameter("Font PolyReprot par defaut"))
        If _FtBase Is Nothing Then _FtBase = New Font("Arial", 10)
        _Ft = _FtBase
        Me.Id = Id
        _Filter = Filter
        _DrParam = DrParam
        _PrintUserParams = PrintUserParams
        ' Section labels are drawn vertically centered, clipped to their line limit.
        _STFormatSection = New StringFormat(StringFormatFlags.LineLimit)
        _STFormatSection.LineAlignment = StringAlignment.Center
        _STFormatCell = New StringFormat(StringFormatFlags.LineLimit Or StringFormatFlags.NoClip) 'libgdiplus draws nothing of a text clipped to its rectangle on a printer page
        ' All layout happens here, so the instance is ready to print as soon as construction
        ' returns.
        Init()

    End Sub

    Public Sub Init()

        ' Clearing first lets GetSr create a fresh main report at index 0. Doc, AdjustPage and
        ' every page-header lookup depend on that index.
        PolyReports.Clear()
        'Load du report principal
        PrMain = GetSr(Id, Nothing)

        'Ajustement des pages
        AdjustPage()

        'Load des donnes de la SR
        LoadDataMainReport()

    End Sub

    Public Sub AdjustPage()

        ' Printer parameters are read first because they may replace _Ft. The margins, page size
        ' and header and footer heights then define _WDispo and _HDispo, which all later layout
        ' relies on.
        SetPrinterParams()

        'Ajustement de la marge
        AdjustMarge()

        'Ajustement de la hauteur des pageheader et footer
        _HeightPageHeader = 0
        _HeightPageFooter = 0

        ' Heights are summed over every pageheader and pagefooter at any depth. For example, 20
        ' and 15 become 78.74 and 59.06, and with a 297-high page and 10-unit margins _HDispo is
        ' about 1169.29 − 78.74 − 78.74 − 59.06 = 952.75.
        For Each Elt As Xml.XmlElement In Doc.SelectNodes("descendant::pageheader")
            _HeightPageHeader += GetAttribute(Elt, "height", True) * _Zoom
        Next Elt
        For Each Elt As Xml.XmlElement In Doc.SelectNodes("descendant::pagefooter")
            _HeightPageFooter += GetAttribute(Elt, "height", True) * _Zoom
        Next Elt

        'Ajustement de la hauteur libre
        _WDispo = Width - _mgleft - _mgright
        _HDispo = Height - _mgtop - _mgbottom - _HeightPageFooter - _HeightPageHeader

        ' Unscaled copies of the page size, used later by QueryPageSettings to build the paper
        ' size.
        OWidth = Width
        OHeight = Height

    End Sub

    Public Sub AdjustMarge()

        ' Margins and page size come from params/printersetting; each value is multiplied by
        ' _Zoom.
        Dim Pmarge As Xml.XmlElement = Doc.SelectSingleNode("polyreport/params/printersetting/marge")

        _mgleft = GetAttribute(Pmarge, "left", True) * _Zoom
        _mgtop = GetAttribute(Pmarge, "top", True) * _Zoom
        _mgright = GetAttribute(Pmarge, "right", True) * _Zoom
        _mgbottom = GetAttribute(Pmarge, "bottom", True) * _Zoom

        'Ajustement de la taille de la page
        Dim Ppage As Xml.XmlElement = Doc.SelectSingleNode("polyreport/params/printersetting/page")
        ' Without a page element the page defaults to 210 × 297 report units.
        If Not Ppage Is Nothing Then
            Width = GetAttribute(Ppage, "width", True) * _Zoom
            Height = GetAttribute(Ppage, "height", True) * _Zoom
        Else
            Width = 210 * _Zoom
            Height = 297 * _Zoom
        End If

    End Sub

    Public Sub SetPrinterParams()

        ' Without a parameter row neither the printer nor the report's default font is applied;
        ' _Ft stays at the base font.
        If _DrParam Is Nothing Then Exit Sub
        'Set de la police par defaut des sections
        If Not Doc.SelectSingleNode("polyreport/params/defaultfont") Is Nothing Then
            Dim F As Font = GetFontFromString(Doc.SelectSingleNode("polyreport/params/defaultfont").InnerXml)
            If Not F Is Nothing Then
                _Ft = F
            Else
                _Ft = _FtBase
            End If
        End If

        'Test si l'utilisateur a une imprimante par defaut si oui ce rend dans printersettings.

        If _PrintUserParams <> "" Then

            Dim dtPrintUser As DataTable = TablesDefinition.GetPrintsUser
            GlobalFunctions.LoadDatatableWithStringValue(dtPrintUser, _PrintUserParams, "¦", "¶")

            ' Apostrophes are doubled because the user name is embedded in a DataTable.Select
            ' filter string.
            Dim drp As DataRow() = dtPrintUser.Select("UTILISATEUR = '" & _Pold.User.Replace("'", "''") & "'")

            ' The user's printer is taken only when exactly one row matches and that printer is
            ' installed; any error in that test falls through to the next source.
            If drp.Length = 1 Then

                Try
                    If PrinterIsExists(drp(0)("IMP")) Then
                        _DrParam("IMP") = drp(0)("IMP")
                        _DrParam("PRINTER_SETTINGS") = drp(0)("PRINTER_SETTINGS")

                        ' Jumping to ListeImp skips the report's own stored printer, so a valid
                        ' user or station choice is never overwritten.
                        GoTo ListeImp
                    End If
                Catch
                End Try

            End If

        End If

        'Test si dans la poste de prod il y à une imprimante par defaut.
        If Not IsDBNull(_DrParam("PRINTER_SETTINGS")) And IsNull(_DrParam("IMP"), "") <> "" Then

            If PrinterIsExists(_DrParam("IMP")) Then
                GoTo ListeImp
            End If

        End If

        'Récupère dans le report
        Dim P As Xml.XmlElement = Doc.SelectSingleNode("polyreport/params/printersetting/printername")
        If Not P Is Nothing Then
            ' The report's printer name is applied only when that printer exists, but its
            ' printerconfig blob is applied regardless.
            If PrinterIsExists(P.InnerXml) And P.InnerXml <> "" Then
                _DrParam("IMP") = P.InnerXml
            End If
        End If

        P = Doc.SelectSingleNode("polyreport/params/printersetting/printerconfig")
        If Not P Is Nothing Then
            Try
                ' An unreadable settings string clears PRINTER_SETTINGS so no settings from
                ' another source remain attached.
                _DrParam("PRINTER_SETTINGS") = GetBytesFromBytesString(P.InnerXml)
            Catch
                _DrParam("PRINTER_SETTINGS") = DBNull.Value
            End Try
        End If
ListeImp:

        ' When the chosen name is not an installed printer, the default printer is used and the
        ' stored settings are discarded, since they were saved for another device.
        If Not PrinterIsExists(IsNull(_DrParam("IMP"), "")) Then
            _DrParam("IMP") = GetDefaultPrinter()
            _DrParam("PRINTER_SETTINGS") = DBNull.Value
        End If

        ' The name is assigned before deserializing, so a failed deserialization still leaves the
        ' right printer selected; the catch block reassigns it after logging.
        PDoc.PrinterSettings.PrinterName = _DrParam("IMP")
        If Not IsDBNull(_DrParam("PRINTER_SETTINGS")) Then
            Try
                Dim B As Byte() = _DrParam("PRINTER_SETTINGS")
                Dim MStr As New MemoryStream(B)
                ' The settings bytes are a BinaryFormatter stream of PolyPrinterSetting, resolved
                ' through the custom PolyPrinterSettingBinder and converted to PrinterSettings.
                Dim bf1 As New BinaryFormatter With {.Binder = New PolyPrinterSettingBinder}
                Dim pt As PolyPrinterSetting = bf1.Deserialize(MStr)
                PDoc.PrinterSettings = pt.getPrinterSettings()
            Catch ex As Exception
                WriteErrorInEventLog(_Pold, "ErrPrintSet: " & ex.Message)
                PDoc.PrinterSettings.PrinterName = _DrParam("IMP")
            End Try
        End If

    End Sub

    Private Sub LoadDataMainReport()

        ' When the main report or its data is missing, Dt is left as it is and no page is
        ' produced.
        If PrMain Is Nothing Then Exit Sub
        'Chargement des données du report principal.
        PrMain.LoadData(_Filter)
        If PrMain.Datas Is Nothing Then Exit Sub

        ' Counters start at 0 so that the first data row's NewPage creates page 1 without closing
        ' a previous page.
        Dt.Rows.Clear()
        _CurrentPage = 0
        _PageNumber = 0
        _TotalPageCount = 0

        LoadDataWithPR(PrMain)

        'Saut de page

        PrintBottomPage()

        AddPageFooter()

        ReplaceTotalPageCount()

        ' Printing starts from the first page; PrintPage advances this counter page by page.
        _CurrentPage = 1

    End Sub

    ''' <summary>
    ''' Lays out one report's rows. For each row it closes the groups whose values changed,
    ''' innermost first, and opens the changed groups, outermost first. It then loads the detail
    ''' sections and applies page breaks. After the last row it closes every group and resolves
    ''' aggregate cells. Subreports call it recursively through LoadSubReport.
    ''' </summary>
    Private Sub LoadDataWithPR(ByVal PR As PolyReport)

        If PR.Datas Is Nothing Then Exit Sub

        'Boucle des groupes.
        For Each G As PolyReportGroup In PR.Groups
            'Si le champs du group n'est pas dans la requete la SR n'est pas affiche.
            If Not PR.Datas.Columns.Contains(G.FieldName) Then Exit Sub
        Next G

        For i As Integer = 0 To PR.Datas.Rows.Count - 1

            PR.DrPrint = PR.Datas.Rows(i)

            ' Only the first row of the main report opens page 1; subreports continue on the page
            ' already in progress.
            If PR Is PolyReports(0) Then
                If i = 0 Then NewPage()
            End If

            If i > 0 Then
                'Ajout du SC de fermeture
                For j As Integer = PR.Groups.Count - 1 To 0 Step -1
                    Dim g As PolyReportGroup = PR.Groups(j)
                    ' Levels 0 to j are compared together. With groups Country and City, rows (FR,
                    ' Paris) then (DE, Paris) close City too, because "paris|fr" differs from
                    ' "paris|de".
                    If GetGroupValueChanged(PR, j) Then
                        CloseGroup = g
                        ' Footers are evaluated against the last row of the closing group; the
                        ' current row is restored right after.
                        PR.DrPrint = PR.Datas.Rows(i - 1)
                        SetPrintY(g.Elt.SelectSingleNode("footers"))
                        If Not ElementIsHidden(g.Elt.SelectSingleNode("footers"), PR) Then
                            For Each s As Xml.XmlElement In g.Elt.SelectNodes("footers/footer")
                                LoadSection(s, PR)
                            Next s
                        End If
                        ' The finished run's total is written into Dt before the counters reset,
                        ' so {totalpagecount} in earlier pages shows that run's own count.
                        If GetAttribute(g.Elt, "reinitpagenumber", False) = "true" Then
                            ReplaceTotalPageCount()
                            _TotalPageCount = 0
                            _PageNumber = 0
                        End If
                        PR.DrPrint = PR.Datas.Rows(i)
                        AnalyseLineFeed(g.Elt, False)

                        CloseGroup = Nothing

                        ' Pops the entry pushed when this group opened; only the main report
                        ' outside repeat passes uses Lrg.
                        If Not OnRepeatGroup And PR Is PrMain Then Lrg.RemoveAt(Lrg.Count - 1)

                    End If
                Next j
            End If

            'Ajout des SC de debut
            For j As Short = 0 To PR.Groups.Count - 1
                Dim g As PolyReportGroup = PR.Groups(j)
                ' The comparison ignores case, and null compares as an empty string.
                If g.CurrentValue.ToLower <> IsNull(PR.DrPrint(g.FieldName), "").ToString.ToLower Then

                    ' RepeatGroup is a structure, so Lrg stores a copy of these three references.
                    Dim R As RepeatGroup
                    R.Pr = PR
                    R.Elt = g.Elt
                    R.Gr = g

                    If Not OnRepeatGroup And PR Is PrMain Then Lrg.Add(R)

                    AnalyseLineFeed(g.Elt, True)

                    ' The group's start Y is saved on its element. GetyKeepUnit reads it back when
                    ' a keep-together block has to move to the next page.
                    g.Elt.SetAttribute("printy", _y)
                    g.CurrentValue = IsNull(PR.DrPrint(g.FieldName), "").ToString
                    'Boucel pour init les groupes inferieurs.
                    For k As Short = j + 1 To PR.Groups.Count - 1
                        ' A fresh GUID never equals a data value, so every inner group is forced
                        ' to open its header on this same row.
                        PR.Groups(k).CurrentValue = Guid.NewGuid.ToString
                    Next k

                    ' Ajout des SC de début
                    If Not ElementIsHidden(g.Elt.SelectSingleNode("headers"), PR) Then
                        SetPrintY(g.Elt.SelectSingleNode("headers"))

                        Dim H As Decimal = _y
                        For Each s As Xml.XmlElement In g.Elt.SelectNodes("headers/header")
                            LoadSection(s, PR)
                        Next s
                        ' The header height is kept so that PossibleInNewPage can reserve room for
                        ' headers that repeat on each page.
                        g.HeightHeader = _y - H
                    End If

                End If
            Next j

            'Test si la ligne du detail commence une nouvelle page 
            If PR.DrPrint.Table.Columns.Contains("__linefeed") Then
                If {"before", "before and after", "avant", "avant et après"}.Contains(IsNull(PR.DrPrint("__linefeed"), "").ToString.ToLower) Then NewPage()
            Else
                AnalyseLineFeed(PR.Doc.SelectSingleNode("//details"), True)
            End If

            If Not ElementIsHidden(PR.Doc.SelectSingleNode("//details"), PR) Then
                SetPrintY(PR.Doc.SelectSingleNode("//details"))
                ' A columnwidth of 0 means one detail per line; any other value lays several rows
                ' side by side.
                Dim ColumnWidth As Decimal = GetAttribute(PR.Doc.SelectSingleNode("//details"), "columnwidth", True)

                If ColumnWidth = 0 Then

                    ' Ajout du detail
                    SectionMultiColumn = False
                    For Each s As Xml.XmlElement In PR.Doc.SelectNodes("//detail")
                        LoadSection(s, PR)
                    Next s

                Else

                    MultiColumSaveY = _y

                    ' The column count is the available width divided by the scaled column width,
                    ' rounded down. For example, _WDispo 748 with columnwidth 60 (236.22) gives 3
                    ' columns; a column wider than _WDispo gives 0 and loads no detail for that
                    ' row.
                    Dim Ncol As Int16 = If(ColumnWidth = 0, 1, Math.Floor(_WDispo / (ColumnWidth * _Zoom)))

                    For j As Int16 = 1 To Ncol

                        SectionMultiColumn = j < Ncol

                        ' Each column restarts at the row's top; after the loop _y is wherever the
                        ' last loaded column left it.
                        _y = MultiColumSaveY

                        For Each S As Xml.XmlElement In PR.Doc.SelectNodes("//detail")
                            LoadSection(S, PR, ColumnWidth * (j - 1) * _Zoom)
                        Next S

                        If i = PR.Datas.Rows.Count - 1 Then
                            Exit For
                        Else
                            If j < Ncol Then
                                ' Following data rows are consumed into the same line by advancing
                                ' the outer loop variable. Group changes among them are examined
                                ' only at the top of the next outer iteration.
                                i += 1
                                PR.DrPrint = PR.Datas.Rows(i)
                            End If
                        End If

                    Next j

                End If

                'Test si la ligne du detail commence une nouvelle page 

                If PR.DrPrint.Table.Columns.Contains("__linefeed") Then
                    ' The page break after a detail comes from __linefeed, else from a SAUT_PAGE
                    ' boolean column, else from the details element's attribute.
                    If {"after", "before and after", "après", "avant et après"}.Contains(IsNull(PR.DrPrint("__linefeed"), "").ToString.ToLower) Then NewPage()
                ElseIf PR.DrPrint.Table.Columns.Contains("SAUT_PAGE") Then
                    If IsNull(PR.DrPrint("SAUT_PAGE"), False) Then
                        NewPage()
                    End If
                Else
                    AnalyseLineFeed(PR.Doc.SelectSingleNode("//details"), False)
                End If

            End If

        Next i

        'Ajout des SC de fermeture

        For i As Integer = PR.Groups.Count - 1 To 0 Step -1
            Dim g As PolyReportGroup = PR.Groups(i)

            SetPrintY(g.Elt.SelectSingleNode("footers"))
            If Not ElementIsHidden(g.Elt.SelectSingleNode("footers"), PR) Then
                For Each Elt As Xml.XmlElement In g.Elt.SelectNodes("footers/footer")
                    LoadSection(Elt, PR)
                Next Elt
            End If
            If Not OnRepeatGroup And PR Is PrMain Then Lrg.RemoveAt(Lrg.Count - 1)
        Next i

        'Traitement des champs calculés

        ReplaceCalc(PR)

    End Sub

    ''' <summary>
    ''' Resolves cells whose VALUE is a formula such as "=sum({AMOUNT})". Each is computed over the
    ''' rows of the cell's own data table that share every enclosing group value of the cell's data
    ''' row. Formatting follows, and zero is optionally hidden. The scan covers all of Dt, but rows
    ''' already resolved no longer start with "=".
    ''' </summary>
    Private Sub ReplaceCalc(ByVal Pr As PolyReport)

        For Each Dr As DataRow In Dt.Rows

            If IsNull(Dr("VALUE"), "").ToString.StartsWith("=") Then

                Dim Format As String = CType(Dr("ELT"), Xml.XmlElement).GetAttribute("format")
                ' The operation is the text between "=" and "(" in lower case, e.g. "sum" for
                ' "=sum({AMOUNT})".
                Dim Op As String = Dr("VALUE").ToString.Substring(1, Dr("VALUE").IndexOf("(") - 1).ToLower
                ' The column is read from character 6 up to the first "}": "=sum({AMOUNT})" gives
                ' "AMOUNT". The column is used by every operation except count.
                Dim Col As String = Dr("VALUE").ToString.Substring(6)
                Col = Col.Substring(0, Col.IndexOf("}"))
                ' The default format comes from the fieldname attribute three levels above the
                ' cell (cell, section, sections container, group).
                Dim Field As String = CType(CType(CType(Dr("ELT"), Xml.XmlElement).ParentNode.ParentNode, Xml.XmlElement).ParentNode, Xml.XmlElement).GetAttribute("fieldname")
                ' Min and max start from large sentinels so the first real value replaces them;
                ' sum, avg and count start at 0.
                Dim Result As Decimal = If(Op = "min", 99999999999, If(Op = "max", -999999999999, 0))
                Dim dr2 As DataRow = Dr("DR")
                ' The filter repeats the enclosing group values of the row stored with the cell,
                ' so the aggregate covers only the rows of that group occurrence.
                Dim Drs As DataRow() = dr2.Table.Select(GetFilterOperation(Dr("ELT"), dr2))

                If Drs.Length > 0 Then
                    If Op = "count" Then
                        Result = Drs.Length
                    Else
                        For Each D As DataRow In Drs
                            Dim V As Decimal = IsNull(D.Item(Col), 0)
                            If Op = "sum" Or Op = "avg" Then
                                Result += V
                            ElseIf Op = "min" Then
                                Result = If(V < Result, V, Result)
                            ElseIf Op = "max" Then
                                Result = If(V > Result, V, Result)
                            End If
                        Next D
                        ' Average is the sum divided by the number of matched rows, including rows
                        ' whose value was null and counted as 0.
                        If Op = "avg" Then Result = Result / Drs.Length
                    End If
                Else
                    Result = 0
                End If

                If Format = "" Then Format = GetStandardFormatDecimal(Dr("DR").Table, Field)
                Dr("VALUE") = Result.ToString(Format)
                ' Zero results are blanked when the main report, this report or the cell asks for
                ' it.
                If PrMain.ZeroNoVisible Or Pr.ZeroNoVisible Or GetAttribute(Dr("ELT"), "zeronovisible", False) = "true" Then
                    If Result = 0 Then
                        Dr("VALUE") = ""
                    End If
                End If

            End If
        Next Dr

    End Sub

    ''' <summary>
    ''' Returns whether any group value from level z up to the outermost level differs between the
    ''' group's remembered value and the current row. Each side joins lower-cased values with a
    ''' separator character, so one string comparison covers all levels.
    ''' </summary>
    Private Function GetGroupValueChanged(ByVal Pr As PolyReport, ByVal z As Short)

        Dim GrOld As String = ""
        Dim Gr As String = ""
        For i As Short = z To 0 Step -1

            Dim G As PolyReportGroup = Pr.Groups(i)
            GrOld &= IsNull(G.CurrentValue, "").ToString.ToLower & "Ð"
            Gr &= IsNull(Pr.DrPrint(G.FieldName), "").ToString.ToLower & "Ð"

        Next i

        Return GrOld <> Gr

    End Function

    ''' <summary>
    ''' Builds a DataTable filter that matches every group value enclosing the element. The
    ''' element's ancestors are walked up to the root, and each group whose field is in the row's
    ''' table adds an equality on that field.
    ''' </summary>
    Private Function GetFilterOperation(ByVal Elt As Xml.XmlElement, ByVal Dr As DataRow) As String

        Dim Filter As String = ""

        While Elt.Name <> "polyreport"
            Elt = Elt.ParentNode
            If Elt.Name = "group" Then
                If Dr.Table.Columns.Contains(Elt.GetAttribute("fieldname")) Then
                    Dim Col As DataColumn = Dr.Table.Columns(Elt.GetAttribute("fieldname"))
                    Dim Value As String = IsNull(Dr(Elt.GetAttribute("fieldname")), "").ToString.Replace("'", "''")
                    ' Numeric fields compare with ISNULL(...,0) and a decimal point instead of a
                    ' comma; text fields compare quoted. For example, text group CODE = 'A12'
                    ' inside numeric group LOT = 7 gives "ISNULL([CODE],'')='A12' AND
                    ' ISNULL([LOT],0)=7".
                    If ColumnIsNumeric(Col) Then
                        Filter &= "ISNULL([" & Elt.GetAttribute("fieldname") & "],0)=" & If(Value = "", "0", Value.Replace(",", ".")) & " AND "
                    Else
                        Filter &= "ISNULL([" & Elt.GetAttribute("fieldname") & "],'')='" & Dr(Elt.GetAttribute("fieldname")).ToString.Replace("'", "''") & "' AND "
                    End If
                End If
            End If

        End While

        ' The trailing " AND " is cut; with no matching group the filter is empty.
        If Filter.EndsWith(" AND ") Then Filter = Filter.Substring(0, Filter.Length - 5)

        Return Filter

    End Function

    ''' <summary>
    ''' Applies an element's linefeed attribute; "before" and "beforeafter" break before the
    ''' element, "after" and "beforeafter" break after it.
    ''' </summary>
    Private Sub AnalyseLineFeed(ByVal Elt As Xml.XmlElement, ByVal Before As Boolean)

        If Elt.GetAttribute("linefeed") = "" Then Exit Sub

        If Before Then
            If {"before", "beforeafter"}.Contains(Elt.GetAttribute("linefeed")) Then
                NewPage()
            End If
        Else
            If {"after", "beforeafter"}.Contains(Elt.GetAttribute("linefeed")) Then
                NewPage()
            End If
        End If

    End Sub

    Private Sub SetPrintY(ByVal Elt As Xml.XmlElement)

        ' The Y is truncated to three decimals (123.45678 becomes 123.456) and stored as an
        ' attribute on the XML element, where GetyKeepUnit reads it later.
        If Not Elt Is Nothing Then Elt.SetAttribute("printy", Math.Floor(_y * 1000) / 1000)

    End Sub

    ''' <summary>
    ''' Places one section at _y. Any frame closed by this section is finished first. A
    ''' complete-page section is dry-run to see whether it produces anything, then gets a page of
    ''' its own. Each child is placed, the section height grows to its tallest child, and _y
    ''' advances by that height. Pending overflow is resolved through DtWaitControl instead.
    ''' </summary>
    Private Sub LoadSection(ByVal Section As Xml.XmlElement, ByVal Pr As PolyReport, Optional ByVal DecalX As Decimal = 0)

        If ElementIsHidden(Section, Pr) Then Exit Sub

        SetPrintY(Section)

        'test si le Section à la même id d'un endsectiono_id d'un rectangle
        FinishDrawRectangleAndLine(Section)
        Dim BeginY As Decimal = _y

        ' Rh starts at the designed height and is an Integer, so fractional page units are
        ' dropped.
        Dim Rh As Integer = GetAttribute(Section, "height", True) * _Zoom
        Dim Ri As RectangleF
        Dim EmptySect As Boolean = True
        ' For a complete-page section, the dry run with AnalyseOnCompletePage set records nothing
        ' in Dt. It stops at the first child that would produce output.
        If Section.GetAttribute("sectiononcompletepage") <> "" Then
            AnalyseOnCompletePage = True
            Dim Ay As Int16 = _y
            _y = _mgtop
            For Each Elt As Xml.XmlElement In Section.ChildNodes
                If Not ElementIsHidden(Elt, Pr) Then
                    If {"cell", "line", "rectangle", "image", "chart", "polygrid"}.Contains(Elt.Name) Then
                        Ri = GetCellRectPrint(Elt, Pr, DecalX)
                        If Not Ri = Nothing Then
                            EmptySect = False
                            Exit For
                        End If
                    End If
                    If Elt.Name = "subreport" Then
                        Dim iTop As Int16 = LoadSubReport(Elt, Pr, GetPrintBottom(Section))
                        If iTop > 0 Then
                            EmptySect = False
                            Exit For
                        End If
                    End If
                End If
            Next Elt
            AnalyseOnCompletePage = False

            _y = Ay
            ' Unless deleteemptysection is "true", the section is treated as non-empty and always
            ' starts its own page.
            If GetAttribute(Section, "deleteemptysection", False) <> "true" Then EmptySect = False
            If Not EmptySect Then
                PrintBottomPage()
                AddPageFooter()
                _y = _mgtop
                ' The page counters advance only when something is already laid out, so an empty
                ' Dt keeps the current page number.
                If Dt.Rows.Count > 0 Then
                    _CurrentPage += 1
                    _PageNumber += 1
                    _TotalPageCount += 1
                End If
                AddPageHeaderCompletePage(Section)
                SetPrintY(Section)
            End If

        Else
            AnalyseLineFeed(Section, True)
        End If

        For Each Elt As Xml.XmlElement In Section.ChildNodes
            If Not ElementIsHidden(Elt, Pr) Then
                If {"cell", "line", "rectangle", "image", "chart", "polygrid"}.Contains(Elt.Name) Then
                    Ri = GetCellRectPrint(Elt, Pr, DecalX)
                    If Not Ri = Nothing Then
                        EmptySect = False
                        ' The section grows to the bottom of its tallest child. For example, a
                        ' 20-high section (78 units) holding a cell ending 120 below _y gets Rh =
                        ' 120.
                        If Ri.Top + Ri.Height - _y > Rh Then Rh = Ri.Top + Ri.Height - _y
                    End If
                End If

                If Elt.Name = "subreport" Then
                    Dim iTop As Int16 = LoadSubReport(Elt, Pr, GetPrintBottom(Section))
                    If iTop <> 0 Then EmptySect = False
                    ' A subreport that crossed pages returns -1 and has already moved _y, so the
                    ' section adds no height of its own.
                    If iTop = -1 Then
                        Rh = 0
                    Else
                        If iTop > Rh Then Rh = iTop
                    End If

                End If
            End If
        Next Elt

        ' Outside DtWaitControl, a section with waiting elements is handled there and
        ' DtWaitControl advances _y itself. Only when nothing was waiting is Rh added here. Inside
        ' DtWaitControl the check is skipped, so there is no recursion.
        If Not OnWaitControl Then
            If Not DtWaitControl(Section, Pr) And Not (GetAttribute(Section, "deleteemptysection", False) = "true" And EmptySect) Then _y += Rh  'Hauteur dynamique de la SR
        Else
            If Not (GetAttribute(Section, "deleteemptysection", False) = "true" And EmptySect) Then _y += Rh  'Hauteur dynamique de la SR
        End If

        If Section.GetAttribute("sectiononcompletepage") <> "" Then
            ' Setting _y to _HDispo means the next body element no longer fits, so the following
            ' content starts on a new page.
            _y = _HDispo
        Else
            AnalyseLineFeed(Section, False)
        End If

        ' A subreport's back color overrides the section attribute and is written into the XML, so
        ' it persists for later rows.
        If Pr.BackColor <> "" Then Section.SetAttribute("backcolor", Pr.BackColor)
        If Section.GetAttribute("backcolor") <> "" Then
            Dim S As RectangleF
            If Pr Is PrMain Then
                S = New RectangleF(_mgleft, BeginY, _WDispo, _y - BeginY)
            Else
                S = New RectangleF(_mgleft + Pr.Left * _Zoom, BeginY, Pr.Width * _Zoom, _y - BeginY)
            End If
            ' Plan 99 is the highest layer, and PaintAllObjects paints in descending PLAN order,
            ' so the background is drawn first, beneath the section's elements.
            LoadInDt(Section, S, 99, Nothing, Pr)
        End If


        ' Rewinding _y makes the next section start at this section's top, so the two overlap.
        If GetAttribute(Section, "backplaninaftersection", False) = "true" Then
            _y = BeginY
        End If

    End Sub

    ''' <summary>
    ''' Positions one element and returns the rectangle it occupies. It returns an empty rectangle
    ''' when the element yields nothing or when it is deferred to DtWait because it does not fit.
    ''' Lines, rectangles and subreports become frame rows; cells, images and charts are measured
    ''' and stored with their text, RTF or bitmap.
    ''' </summary>
    Private Function GetCellRectPrint(ByVal Elt As Xml.XmlElement, ByVal PR As PolyReport, Optional ByVal DecalX As Decimal = 0) As RectangleF

        If ElementIsHidden(Elt, PR) Then Return Nothing

        Dim R As RectangleF = GetCellRect(Elt, PR)
        Dim Plan As Integer = GetAttribute(Elt, "plan", True)
        ' Plan 0 is treated as plan 1.
        If Plan = 0 Then Plan = 1
        R = New RectangleF(R.Left + DecalX, R.Top, R.Width, R.Height)

        Dim Rh As Decimal = R.Height
        ' When any of these conditions holds, the designed box size is kept instead of being
        ' measured from the content.
        Dim InitSz As Boolean = Elt.GetAttribute("qrcode") = "true" Or Elt.GetAttribute("fixedsize") = "true" Or Elt.GetAttribute("font-size").Contains("*") Or Elt.Name = "chart"

        If {"line", "rectangle", "subreport"}.Contains(Elt.Name) Then
            Dim GBoPo As Boolean = PR.PrintBottom
            Dim p1 As New Point(DecalX + GetAttribute(Elt, "left", True) * _Zoom, _y + GetAttribute(Elt, "top", True) * _Zoom)
            Dim p2 As New Point(DecalX + (GetAttribute(Elt, "left", True) + GetAttribute(Elt, "width", True)) * _Zoom, _y + (GetAttribute(Elt, "top", True) + GetAttribute(Elt, "height", True)) * _Zoom)
            p1.X += PR.Left * _Zoom
            p2.X += PR.Left * _Zoom

            If Elt.GetAttribute("endsection") = "" Then
                R = New Rectangle(_mgleft + p1.X, p1.Y, p2.X - p1.X, p2.Y - p1.Y)
            Else
                Dim EnEnd As Xml.XmlElement = GetSectionById(Elt, Elt.GetAttribute("endsection"))
                ' While the frame row is recorded, PrintBottom follows the end section's
                ' printbottompage; it is restored right after.
                PR.PrintBottom = GetAttribute(EnEnd, "printbottompage", False) = "true" Or GetAttribute(EnEnd.ParentNode, "printbottompage", False) = "true"
                ' A frame ending at another section gets height -1. FinishDrawRectangleAndLine,
                ' NewPage, AddPageFooter or LoadSubReport fill it in once the end is known.
                R = New Rectangle(_mgleft + p1.X, p1.Y, p2.X - p1.X, -1)
            End If
            ' Subtracting 10 (11 for lines) places frames after cells of the same plan in the
            ' descending PLAN paint order. Plan 1 gives cells 1, rectangles −9 and lines −10, so
            ' frames are drawn over cell backgrounds and lines over frames.
            If Not AnalyseOnCompletePage Then LoadInDt(Elt, R, Plan - IIf(Elt.Name = "line", 11, 10), IIf(Elt.Name = "line", Nothing, Elt.InnerXml), PR)

            PR.PrintBottom = GBoPo
            GetCellRectPrint = R
        Else
            Dim Grph As Graphics = Gr.CreateGraphics
            Dim Data As String = Elt.InnerXml
            Dim [Image] As Bitmap = Nothing
            If Data.StartsWith("=") Then InitSz = True
            Dim fn As String
            ' fn is set only when the whole content is one {field} placeholder.
            If (Data.StartsWith("{") And Data.EndsWith("}")) Then
                fn = Data.Substring(1, Data.Length - 2)
            Else
                fn = ""
            End If


            If PR.DrPrint.Table.Columns.Contains(fn) Then
                If PR.DrPrint.Table.Columns(fn).DataType Is GetType(Byte()) And Not IsDBNull(PR.DrPrint(fn)) Then
                    [Image] = GetImageFromBytes(PR.DrPrint(fn))
                End If
                ' Numeric columns get a "*" font size, which GetFont treats as shrink-to-fit. The
                ' marker is written into the XML element, so later rows keep it.
                If ColumnIsNumeric(PR.DrPrint.Table.Columns(fn)) Then
                    If Elt.GetAttribute("font-size") = "" Then Elt.SetAttribute("font-size", _Ft.Size)
                    If Not Elt.GetAttribute("font-size").EndsWith("*") Then
                        Elt.SetAttribute("font-size", Elt.GetAttribute("font-size") & "*")
                    End If
                    InitSz = True
                End If
            End If

            Dim osp As String = CType(Elt.ParentNode, Xml.XmlElement).GetAttribute("sectiononcompletepage")

            If osp <> "" Then
                ' A complete-page section may use the full page between the margins, less the page
                ' header for values 2 and 4 and less the footer for values 3 and 4.
                If Not InitSz Then R.Height = Height - _mgbottom - _mgtop - If(osp = "2" Or osp = "4", _HeightPageHeader, 0) - If(osp = "3" Or osp = "4", _HeightPageFooter, 0)
            Else
                ' Unsized text may first use all remaining body height; the measurement below then
                ' shrinks it.
                If Not InitSz Then R.Height = _HDispo - _y
            End If
            If Elt.Name = "image" Then [Image] = GetImageFromElement(Elt, PR)
            If Elt.Name = "chart" Then [Image] = GetChart(PR, Elt, R.Width, R.Height)

            If [Image] Is Nothing Then

                Data = ReplaceAccodanceReport(Elt, Data, PR, True, False, False)
                ' A value equal to the last one recorded for this element (deleteifdouble) is kept
                ' only in BaseValueDouble, and the cell becomes empty.
                If ValueIsDouble(Elt, Data) Then BaseValueDouble = Data : Data = ""

                If Data = "" Then
                    ' Empty content yields no rectangle; fixed-size cells still record an empty
                    ' row so their background and borders are drawn.
                    If InitSz Then LoadInDt(Elt, R, Plan, "", PR)
                    GetCellRectPrint = Nothing
                    Exit Function
                Else
                    BaseValueDouble = ""
                End If

                If ColumnIsNumeric(PR.DrPrint.Table.Columns(fn)) Then
                    If PR.ZeroNoVisible Or GetAttribute(Elt, "zeronovisible", False) = "true" Then
                        If PR.DrPrint(fn) = 0 Then
                            GetCellRectPrint = Nothing
                            Exit Function
                        End If
                    End If
                End If

                ' In the dry run any non-empty cell returns a 1×1 rectangle, which is enough to
                ' mark the section as non-empty.
                If AnalyseOnCompletePage Then
                    GetCellRectPrint = New Rectangle(1, 1, 1, 1) ' Mis attention à déselectionner la page courante de changement de page 
                    Exit Function
                End If

                If CType(Elt.ParentNode, Xml.XmlElement).GetAttribute("sectiononcompletepage") = "" Then
                    ' Content whose box has no height or does not fit below _y is deferred whole
                    ' to DtWait, with its rectangle in both rectangle columns, and adds nothing to
                    ' the section height here.
                    If R.Height <= 0 Or R.Height > _HDispo - _y Then
                        DtWait.Rows.Add(Elt, "", PR, DecalX, Data, R, R, Data, InitSz)
                        GetCellRectPrint = Nothing
                        Exit Function

                    End If
                End If

                If Not Data.StartsWith("{\rtf1") Then

                    ' Text is translated through the TRAD database function when the rows carry a
                    ' LANGUE value other than empty or French and the text has at most 255
                    ' characters. An empty result keeps the original text.
                    If PR.Datas.Columns.Contains("LANGUE") And Not IsNumeric(Data) And Not Data.StartsWith("=") Then
                        If Not {"", "Française", "française"}.Contains(IsNull(PR.DrPrint("LANGUE"), "")) And Data.Length <= 255 Then
                            Dim Trad As String = _Pold.GetDataScalar("SELECT dbo.TRAD('" & Data.Replace("'", "''") & "','" & PR.DrPrint("LANGUE").Replace("'", "''") & "')")
                            If IsNull(Trad, "") <> "" Then Data = Trad
                        End If
                    End If

                    Dim StringFormat As New StringFormat(StringFormatFlags.LineLimit)
                    Dim Sz As SizeF

                    ' Fixed-size content takes the box as its size; other text is measured with
                    ' wrapping at the box width.
                    Sz = If(InitSz, New SizeF(R.Width, R.Height), Grph.MeasureString(Data, GetFont(Elt, PR, Data, New SizeF(R.Width, R.Height)), R.Width, StringFormat))
                    If Sz.Height > R.Height Then
                        ' A formula or single-line text cannot be split, so it waits whole.
                        ' Multi-line text is converted to RTF so that RTBP can split it across
                        ' pages.
                        If Data.StartsWith("=") Or (Not Data.Contains(vbCrLf) And Not Data.Contains(vbLf) And Not Data.Contains(vbCr)) Then
                            DtWait.Rows.Add(Elt, "", PR, DecalX, Data, R, R, Data, InitSz)
                            GetCellRectPrint = Nothing
                            Exit Function
                        End If
                        RTB.Font = GetFont(Elt, PR, Data, Sz)
                        RTB.Text = Data
                        RTB.SelectAll()
                        Select Case Elt.GetAttribute("text-align").ToLower
                            Case "center"
                                RTB.SelectionAlignment = HorizontalAlignment.Center
                            Case "right"
                                RTB.SelectionAlignment = HorizontalAlignment.Right
                            Case Else
                                RTB.SelectionAlignment = HorizontalAlignment.Left
                        End Select
                        Data = RTB.Rtf
                    Else
                        ' Text that fits shrinks the box to its measured height.
                        R.Height = Sz.Height
                    End If

                End If


                If Data.StartsWith("{\rtf1") Then

                    ' The info string is split on a separator. Field 0 > 0 signals overflow, field
                    ' 1 is a height, field 2 is the part kept on this page and field 3 is the
                    ' remainder. An empty string means nothing to print.
                    Dim Infos As String = RTBP.PrintRTF(Data, Grph, R, True)
                    If Infos = "" Then
                        GetCellRectPrint = Nothing
                        Exit Function
                    Else
                        If Infos.Split("¥"c)(0) > 0 And Not InitSz Then
                            ' The remainder is measured in a 999999-high box to get its full
                            ' height, which DtWaitControl uses to decide where it can go.
                            Dim Infos2 As String = RTBP.PrintRTF(Infos.Split("¥"c)(3), Grph, New RectangleF(R.Left, R.Top, R.Width, 999999), True)
                            DtWait.Rows.Add(Elt, Infos.Split("¥"c)(2), PR, DecalX, Infos.Split("¥"c)(3), R, New RectangleF(R.Left, R.Top, R.Width, Infos2.Split("¥"c)(1)), Data, InitSz)
                            GetCellRectPrint = Nothing
                            Exit Function
                        Else
                            If Not InitSz Then R.Height = Infos.Split("¥"c)(1)
                        End If
                    End If
                End If
            Else

                If Not InitSz Then
                    Dim MW As Decimal = GetAttribute(Elt, "maxwidth", True) * _Zoom
                    Dim MH As Decimal = GetAttribute(Elt, "maxheight", True) * _Zoom
                    ' Images larger than maxwidth or maxheight shrink by the larger ratio. For
                    ' example, 800×400 with maxwidth 100 (393.7) gives ScW 2.03 and ScH 0, so the
                    ' result is about 393.7×196.9.
                    If MW > 0 And MW < [Image].Width Or MH > 0 And MH < [Image].Height Then
                        Dim ScW As Decimal = If(MW = 0, 0, [Image].Width / MW)
                        Dim ScH As Decimal = If(MH = 0, 0, [Image].Height / MH)
                        [Image] = [Image].GetThumbnailImage([Image].Width / If(ScW > ScH, ScW, ScH), [Image].Height / If(ScW > ScH, ScW, ScH), Nothing, IntPtr.Zero)
                    End If
                    R.Width = [Image].Width
                    R.Height = [Image].Height
                End If
            End If

            ' The Dt row stores the bitmap when there is one, otherwise the final text or RTF.
            LoadInDt(Elt, R, Plan, If([Image] Is Nothing, Data, [Image]), PR)

            GetCellRectPrint = R

        End If


    End Function

    ''' <summary>
    ''' Resolves elements waiting in DtWait at the end of a section and returns False when none
    ''' wait. The whole keep-together block moves to a new page when it fits there and at least one
    ''' waiting element belongs to a keepunit. Otherwise each waiting element is split: what fits
    ''' stays on the current page and the rest continues on as many new pages as needed. Either way
    ''' _y advances past the tallest piece.
    ''' </summary>
    Private Function DtWaitControl(ByVal Section As Xml.XmlElement, ByVal Pr As PolyReport) As Boolean

        'Si le DtWait est vide on sort, on est pas sur une page is on attend pas

        If DtWait.Rows.Count = 0 Then Return False

        OnWaitControl = True

        Dim PossibleReport As Boolean = True
        Dim Dr As DataRow, Y, YMin, Ytt As Decimal
        Dim Elt As Xml.XmlElement
        Dim R, Rr As RectangleF
        Dim EltNbr As Decimal
        Dim BaseY As Decimal
        Dim Grph As Graphics = Gr.CreateGraphics

        'Test s'il peu imprimer la page sur la page courante soit il test toutes les polyrectlief

        For Each dr In DtWait.Rows
            Elt = dr("ELT")
            ' GetyKeepUnit is evaluated on the section, not on the waiting element, so every pass
            ' yields the same Y; 0 means no keepunit ancestor.
            Y = GetyKeepUnit(Section, Pr)
            Rr = dr("RVALUE")
            R = dr("RVALUE2")

            ' The block height is measured from the keepunit start to the current part's bottom,
            ' plus the remainder. For example, Y 500, top 520, height 400 and remainder 400 give
            ' 820, which must fit on an empty page after repeated headers.
            If Rr.Height > 0 And (Y > 0 Or Elt.GetAttribute("keepunit") = "true") And Not PossibleInNewPage(Rr.Top - Y + Rr.Height + R.Height) Then
                PossibleReport = False
                Exit For
            Else

                If Y = 0 And Elt.GetAttribute("keepunit") <> "true" Then
                    EltNbr += 1
                End If
            End If
        Next dr

        If PossibleReport Then
            ' When no waiting element lies in a keep unit, moving the block would keep nothing
            ' together, so the elements are split in place.
            If EltNbr = DtWait.Rows.Count Then
                PossibleReport = False
            End If

        End If

        If Not PossibleReport Then

            For Each dr In DtWait.Rows
                Elt = dr("ELT")
                R = dr("RVALUE")

                If Elt.Name <> "polygrid" Then
                    ' The part that fits (VALUE) is printed on the current page first; polygrid
                    ' elements are left out of this step.
                    If R.Height > 0 And dr("VALUE") <> "" Then LoadInDt(Elt, R, GetAttribute(Elt, "plan", True), dr("VALUE"), Pr)
                End If
            Next dr

            ' Each pass opens a page and reprints every remainder from the new _y. A row leaves
            ' DtWait once its remainder fits or measures empty.
            Do While DtWait.Rows.Count > 0
                NewPageOnWait(Section)


                For i As Integer = DtWait.Rows.Count - 1 To 0 Step -1
                    dr = DtWait.Rows(i)
                    Elt = dr("ELT")
                    R = dr("RVALUE2")
                    R = New Rectangle(R.Left, _y, R.Width, _HDispo - _y)
                    Dim Infos3 As String = RTBP.PrintRTF(dr("VALUE2"), Grph, R, True)
                    If Infos3 <> "" Then
                        If Infos3.Split("¥"c)(0) > 0 Then
                            Dim Infos2 As String = RTBP.PrintRTF(Infos3.Split("¥"c)(3), Grph, New RectangleF(R.Left, R.Top, R.Width, 999999), True)
                            If Infos2 <> "" Then
                                dr("VALUE") = Infos3.Split("¥"c)(2)
                                dr("VALUE2") = Infos3.Split("¥"c)(3)
                                dr("RVALUE") = R
                                dr("RVALUE2") = New RectangleF(R.Left, R.Top, R.Width, Infos2.Split("¥"c)(1))
                                LoadInDt(Elt, R, GetAttribute(Elt, "plan", True), dr("VALUE"), Pr)
                            End If
                        Else
                            R = New Rectangle(R.Left, R.Top, R.Width, Infos3.Split("¥"c)(1))
                            LoadInDt(Elt, R, GetAttribute(Elt, "plan", True), dr("VALUE2"), Pr)
                            DtWait.Rows.RemoveAt(i)
                            ' YMin keeps the tallest final piece; it is added to _y at the end.
                            If R.Height > YMin Then YMin = R.Height
                        End If
                    Else
                        DtWait.Rows.RemoveAt(i)
                    End If
                Next i
            Loop
        Else

            NewPageOnWait(Section)

            'on verifi maintenant que je n'ai pas de keeppunit pour par faire une page blanche
            BaseY = 9999999

            For Each dr In DtWait.Rows
                Elt = dr("ELT")
                Y = GetyKeepUnit(Section, Pr)
                If Y >= 0 And Y < BaseY Then
                    BaseY = Y
                End If
            Next dr

            Ytt = BaseY

            ' The rows already laid out on the previous page (NewPageOnWait has advanced the
            ' counter) from the block top downward are selected in Y order.
            Dim drs As DataRow() = Dt.Select("Y >= " & Ytt.ToString.Replace(",", ".") & " AND PAGE = " & (_CurrentPage - 1).ToString, "Y,H")

            If drs.Length > 0 Then
                ' The shift brings the block's first row to the new page's _y. For example, Ytt
                ' 800, first row Y 805 and _y 120 give a shift of 685, so rows at 805 and 900 move
                ' to 120 and 215. A first row belonging to a page footer keeps the previous shift.
                BaseY = If(drs(0)("ELT").ParentNode.Name <> "pagefooter", drs(0)("Y"), BaseY) - _y

                For Each dr In drs
                    Elt = dr("ELT")
                    'Si il y a un element qui est un pagefooter, c'était dernier et rien ne change sur cette page
                    If CType(Elt.ParentNode, Xml.XmlElement).Name <> "pagefooter" Then
                        dr("Y") -= BaseY
                        dr("PAGE") = _CurrentPage
                        If Elt.Name = "line" Then
                            ' A zero-width line that ends at another section goes back to height
                            ' -1 so it is extended again on the new page.
                            If dr("W") = 0 And Elt.GetAttribute("endsection") <> "" Then dr("H") = -1
                        ElseIf Elt.Name = "subreport" Then
                        End If
                    End If
                Next dr

            Else
                ' With no rows to move, the shift comes from the topmost waiting rectangle.
                BaseY = 9999999

                'test s'il n'y a pas qu'un seul rectangle dans la page
                'alors je prend le y min de l'élement le plus haut 

                For Each dr In DtWait.Rows
                    R = dr("RVALUE")
                    If R.Top < BaseY Then BaseY = R.Top
                Next dr
                BaseY -= _y
            End If

            For Each dr In DtWait.Rows
                Elt = dr("ELT")
                R = dr("RVALUE")
                Y = R.Top - Ytt

                ' In a multi-column row, positions are taken relative to the block start and
                ' re-based at the new _y.
                If SectionMultiColumn Then
                    R = New RectangleF(R.Left, R.Top - Ytt + _y, R.Width, 999999)
                Else
                    R = New RectangleF(R.Left, R.Top - BaseY, R.Width, 999999)
                End If

                If dr("VALUE_BASE").ToString.StartsWith("{\rtf1") Then
                    Dim s As String = RTBP.PrintRTF(dr("VALUE_BASE"), Grph, R, True)
                    If s = "" Then
                        R = Nothing
                    Else
                        R = New RectangleF(R.Left, R.Top, R.Width, s.Split("¥"c)(1))
                    End If
                Else
                    ' Fixed-size elements keep their stored box; other text is re-measured at full
                    ' height.
                    If dr("FIXE") Then
                        R.Width = dr("RVALUE").Width
                        R.Height = dr("RVALUE").Height
                    Else
                        Dim Sz As SizeF = Grph.MeasureString(dr("VALUE_BASE"), GetFont(Elt, Pr, dr("VALUE_BASE"), New SizeF(R.Width, R.Height)), R.Width, New StringFormat(StringFormatFlags.LineLimit))
                        R = New RectangleF(R.Left, R.Top, R.Width, Sz.Height)
                    End If
                End If
                If Not R = Nothing Then
                    LoadInDt(Elt, R, GetAttribute(Elt, "plan", True), dr("VALUE_BASE"), Pr)
                End If
                If R.Height + Y > YMin Then YMin = R.Height + Y

            Next dr

            DtWait.Rows.Clear()

        End If

        ' The section advances by at least its designed height.
        If GetAttribute(Section, "height", True) * _Zoom > YMin Then YMin = GetAttribute(Section, "height", True) * _Zoom

        _y += YMin

        OnWaitControl = False

        Return True
    End Function

    ''' <summary>
    ''' Opens the next page for DtWaitControl. A complete-page section gets a full page plus, for
    ''' values 2 and 4, the page header. Otherwise NewPage runs, and frames waiting for this section
    ''' or an earlier sibling are closed at the new page's _y.
    ''' </summary>
    Private Sub NewPageOnWait(ByVal Section As Xml.XmlElement)

        If Section.GetAttribute("sectiononcompletepage") <> "" Then
            PrintBottomPage()
            AddPageFooter()
            _y = _mgtop
            _CurrentPage += 1
            _PageNumber += 1
            _TotalPageCount += 1
            AddPageHeaderCompletePage(Section)
            SetPrintY(Section)
        Else
            NewPage()

            Dim drs As DataRow() = Dt.Select("H = -1")
            For Each dr In drs
                If TestEndSectionBefore(Section, CType(dr("ELT"), Xml.XmlElement).GetAttribute("endsection")) Then
                    dr("H") = _y - dr("Y") - 2
                End If
            Next dr
        End If

    End Sub

    ''' <summary>
    ''' True when EndSectionId names this section or any earlier sibling, i.e. the frame's end has
    ''' already been reached.
    ''' </summary>
    Private Function TestEndSectionBefore(ByVal Section As Xml.XmlElement, ByVal EndSectionId As String)
        'Test si le sectionId est un endsection d'un rectangle ou une ligne dont l'id = endsection
        If Section.GetAttribute("id") = EndSectionId Then Return True

        While Not Section.PreviousSibling Is Nothing
            Section = Section.PreviousSibling
            If Section.GetAttribute("id") = EndSectionId Then Return True
        End While

        Return False

    End Function

    ''' <summary>
    ''' Only complete-page values 2 and 4 include the page header; LoadSection and GetCellRectPrint
    ''' handle 3 and 4 for the footer height.
    ''' </summary>
    Private Sub AddPageHeaderCompletePage(ByVal Section As Xml.XmlElement)

        If {"2", "4"}.Contains(Section.GetAttribute("sectiononcompletepage")) Then
            For Each Elt As Xml.XmlElement In Doc.SelectNodes("polyreport/pageheader")
                LoadSection(Elt, PolyReports(0))
            Next Elt
        End If

    End Sub

    ''' <summary>
    ''' True when the element or its parent asks for bottom-of-page alignment.
    ''' </summary>
    Private Function GetPrintBottom(ByVal Elt As Xml.XmlElement) As Boolean

        If GetAttribute(Elt, "printbottompage", False) = "true" Then
            Return True
        ElseIf GetAttribute(Elt.ParentNode, "printbottompage", False) = "true" Then
            Return True
        End If

        Return False

    End Function

    'Charge la SR dans le document et retourne sa taille;  si -1 alors l'element est invisible
    Private Function LoadSubReport(ByVal Elt As Xml.XmlElement, ByVal PrParent As PolyReport, ByVal PrintBottom As Boolean) As Short

        ' The starting page and Y are kept so the method can report whether the subreport crossed
        ' pages and restore _y when it did not.
        Dim PageFin As Short = _CurrentPage
        Dim YFin As Decimal = _y

        ' Other results: 0 when the subreport is empty or its link cannot be built, 1 during the
        ' dry run, otherwise its height, or -1 when it ended on a later page.
        If ElementIsHidden(Elt, PrParent) Then Return -1

        'Gestion de la zone dans laquelle ont mets la souesr
        Dim R As RectangleF = GetCellRectPrint(Elt, PrParent)
        ' The last Dt row is the frame just recorded by GetCellRectPrint. A fixed-size frame keeps
        ' its designed height, and any other frame waits at -1 to be closed below.
        If Not R = Nothing Then
            If GetAttribute(Elt, "fixedsize", False) = "true" Then
                Dt.Rows(Dt.Rows.Count - 1)("H") = GetAttribute(Elt, "height", True) * _Zoom
            Else
                Dt.Rows(Dt.Rows.Count - 1)("H") = -1
            End If
        End If

        'Test si ily a une condition de liaison

        Dim W As String = ""
        Try

            ' The child is linked through linkchild = 'parent value' plus the filter attribute
            ' with placeholders filled and apostrophes doubled. Any failure, such as a missing
            ' parent column, makes the subreport count as empty.
            If Elt.GetAttribute("linkparent") <> "" Then W = Elt.GetAttribute("linkchild") & " = '" & PrParent.DrPrint(Elt.GetAttribute("linkparent")).ToString.Replace("'", "''") & "'"
            If Elt.GetAttribute("filter") <> "" Then W &= If(W = "", "", " AND ") & ReplaceAccodanceReport(Elt, Elt.GetAttribute("filter"), PrParent, False, True, False)

        Catch
            Return 0
        End Try

        ' GetSr reuses the PolyReport created for this element on earlier parent rows.
        Dim PrChild As PolyReport = GetSr(GetAttribute(Elt, "reportname", False), Elt)
        PrChild.ParentReport = PrParent
        PrChild.EltParentReport = Elt
        PrChild.PrintBottom = PrintBottom

        PrChild.LoadData(W)

        If Not Elt.GetAttribute("backcolor") = "" Then PrChild.BackColor = Elt.GetAttribute("backcolor")

        If AnalyseOnCompletePage Then
            Return 1
        Else
            Dim EmptySr As Boolean
            If PrChild.Datas Is Nothing Then EmptySr = True
            If Not PrChild.Datas Is Nothing AndAlso PrChild.Datas.Rows.Count = 0 Then EmptySr = True

            If EmptySr Then
                ' With deleteemptysection the empty subreport's frame row is removed as well.
                If Elt.GetAttribute("deleteemptysection") = "true" Then Dt.Rows.RemoveAt(Dt.Rows.Count - 1)
                Return 0
            Else
                ' The child's rows start at the subreport's top offset inside the frame.
                _y += GetAttribute(Elt, "top", True) * _Zoom

                ' A bordered frame is registered so that NewPage draws a new frame segment on each
                ' page the child spills onto.
                If Elt.GetAttribute("border-left") <> "" Or Elt.GetAttribute("border-top") <> "" Or Elt.GetAttribute("border-right") <> "" Or Elt.GetAttribute("border-bottom") <> "" Then
                    RepeatRectSR = Dt.Rows(Dt.Rows.Count - 1)
                    RepeatRectPR = PrChild
                End If

                LoadDataWithPR(PrChild)

                If Elt.GetAttribute("fixedsize") <> "true" Then
                    ' Frame rows still at -1 are closed: on earlier pages they extend down to the
                    ' footer line, and on the current page to _y.
                    For i As Integer = Dt.Rows.Count - 1 To 0 Step -1
                        If Dt.Rows(i)("ELT") Is Elt Then
                            If Dt.Rows(i)("H") = -1 Then
                                If Dt.Rows(i)("PAGE") < _CurrentPage Then
                                    Dt.Rows(i)("H") = Height - _mgbottom - _HeightPageFooter - Dt.Rows(i)("Y")
                                Else
                                    Dt.Rows(i)("H") = _y - Dt.Rows(i)("Y")
                                End If
                            End If
                        End If
                    Next
                End If
                RepeatRectSR = Nothing
                RepeatRectPR = Nothing

                Dim Sz As Decimal
                ' A subreport that ended on a later page leaves _y where the child stopped.
                ' Otherwise _y is restored and the height is returned, so LoadSection can take the
                ' tallest of its children.
                If _CurrentPage > PageFin Then
                    Sz = -1
                Else
                    Sz = _y - YFin
                    _y = YFin
                End If
                Return Sz
            End If
        End If

    End Function

    ''' <summary>
    ''' Subreports are keyed by their XML element; the main report uses Nothing, which matches only
    ''' itself.
    ''' </summary>
    Private Function GetSr(ByVal Id As String, ByVal Elt As Xml.XmlElement) As PolyReport
        For Each Pr As PolyReport In PolyReports
            If Pr.EltSr Is Elt Then Return Pr
        Next
        PolyReports.Add(New PolyReport(Id, Elt, _Pold, _Ft.Size))
        Return PolyReports(PolyReports.Count - 1)
    End Function

    Private Sub NewPage()

        ' The previous page is finished only when one exists: bottom-aligned rows move down and
        ' the footer is added.
        If _CurrentPage >= 1 Then
            PrintBottomPage()
            AddPageFooter()
        End If
        _y = _mgtop
        _CurrentPage += 1
        _PageNumber += 1
        _TotalPageCount += 1

        ' A new page also restarts any multi-column row at the top.
        MultiColumSaveY = _y

        'Ajout du pageheader
        For Each Pageheader As Xml.XmlElement In Doc.SelectNodes("polyreport/pageheader")
            LoadSection(Pageheader, PolyReports(0))
        Next Pageheader

        'Ajout des row des group si ils se repete
        If _CurrentPage > 1 Then
            OnRepeatGroup = True
            For Each R As RepeatGroup In Lrg
                Dim G As PolyReportGroup = R.Gr
                ' A group header repeats only for groups marked to repeat whose remembered value
                ' still matches the row of the report that opened them.
                If G.RepeatOnEachPage And G.CurrentValue = R.Pr.DrPrint(G.FieldName).ToString Then
                    For Each S As Xml.XmlElement In R.Elt.SelectNodes("headers/header")
                        LoadSection(S, R.Pr)
                    Next S
                End If
            Next R
            OnRepeatGroup = False
        End If

        If Not RepeatRectSR Is Nothing Then

            If RepeatRectSR.RowState <> DataRowState.Detached And RepeatRectSR.RowState <> DataRowState.Deleted Then
                ' A bordered subreport gets a new frame row at the top of the page with height -1,
                ' closed later like any other pending frame.
                LoadInDt(RepeatRectSR("ELT"), New RectangleF(RepeatRectSR("X"), _y - 1, RepeatRectSR("W"), -1), 10, Nothing, RepeatRectPR)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds page footers to the current page. It skips pages with no rows and pages whose first
    ''' body cell belongs to a complete-page section marked true, 1 or 2. Pending frames are closed
    ''' just above the footer. Footers load with _HDispo raised, so their cells are not deferred as
    ''' overflow.
    ''' </summary>
    Private Sub AddPageFooter()

        Dim Filter As String = "PAGE=" & _CurrentPage.ToString

        'Retrouve le SC dont fait parti le debut des elts de pagefooter
        Dim Scf As Xml.XmlElement = Nothing
        If Dt.Select(Filter).Count = 0 Then Exit Sub
        For Each Dr As DataRow In Dt.Select(Filter)
            If CType(Dr("ELT"), Xml.XmlElement).Name = "cell" Then
                If Not {"pageheader", "pagefooter"}.Contains(CType(CType(Dr("ELT"), Xml.XmlElement).ParentNode, Xml.XmlElement).Name) Then
                    Scf = CType(Dr("ELT"), Xml.XmlElement).ParentNode
                    Exit For
                End If
            End If
        Next Dr

        If Not Scf Is Nothing Then
            'Test si la section est une section de fin de page
            If {"true", "1", "2"}.Contains(Scf.GetAttribute("sectiononcompletepage")) Then Exit Sub
        End If
        ' _y moves to the top of the footer band.
        _y = Height - _mgbottom - _HeightPageFooter

        'Ajustement de la hauteur des element du sc

        For Each Dr As DataRow In Dt.Select(Filter & " And H = -1")
            If {"line", "rectangle", "subreport"}.Contains(CType(Dr("ELT"), Xml.XmlElement).Name) Then Dr("H") = _y - Dr("Y") - 1
        Next Dr
        ' _HDispo is temporarily raised so the overflow test in GetCellRectPrint lets footer
        ' content through.
        _HDispo = _y + _HeightPageFooter

        'Ajout des pagefooter
        For Each Elt As Xml.XmlElement In Doc.SelectNodes("polyreport/pagefooter")
            LoadSection(Elt, PolyReports(0))
        Next Elt

        _HDispo = Height - _mgtop - _mgbottom - _HeightPageFooter

    End Sub

    Private Sub PrintBottomPage()

        ' While elements are waiting, the page is not final and nothing is moved.
        If DtWait.Rows.Count > 0 Then Exit Sub

        Dim H As Int16 = _HDispo

        ' The shift is the smallest gap between _HDispo and a bottom-aligned row's bottom; pending
        ' frames count only their top. For example, _HDispo 950 with bottoms 700 and 720 gives H =
        ' 230.
        For Each Dr As DataRow In Dt.Select("PAGE = " & _CurrentPage.ToString & " AND PRINT_BOTTOM  = 1")
            If _HDispo - (Dr("Y") + If(Dr("H") = -1, 0, Dr("H"))) < H Then
                H = _HDispo - (Dr("Y") + If(Dr("H") = -1, 0, Dr("H")))
            End If

        Next Dr
        If H <= 0 Then Exit Sub

        Dim Elt As Xml.XmlElement
        For Each Dr As DataRow In Dt.Select("PAGE = " & _CurrentPage.ToString & " AND PRINT_BOTTOM  = 1")
            Elt = Dr("ELT")
            ' Frames ending at another section grow by H instead of moving; every other
            ' bottom-aligned element moves down by H.
            Select Case Elt.Name
                Case "line", "rectangle"
                    If Elt.GetAttribute("endsection") = "" Then
                        Dr("Y") += H
                    Else
                        Dr("H") += H
                    End If
                Case "cell", "image", "subreport"
                    Dr("Y") += H
            End Select
        Next Dr
    End Sub

    ''' <summary>
    ''' Looks up a footer, detail or header with the given id anywhere in the report; when none
    ''' matches, the element itself is returned.
    ''' </summary>
    Public Function GetSectionById(ByVal Elt As Xml.XmlElement, ByVal Id As String) As Xml.XmlElement

        GetSectionById = Doc.ChildNodes(0).SelectSingleNode("descendant:: footer[@id='" & Id & "']")

        If GetSectionById Is Nothing Then

            GetSectionById = Doc.ChildNodes(0).SelectSingleNode("descendant::detail[@id='" & Id & "']")

            If GetSectionById Is Nothing Then
                GetSectionById = Doc.ChildNodes(0).SelectSingleNode("descendant::header[@id='" & Id & "']")

                If GetSectionById Is Nothing Then
                    GetSectionById = Elt
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' When a section with an id starts, frames on this page that end at it get a height reaching
    ''' to _y plus their topendsection offset, minus 1.
    ''' </summary>
    Private Sub FinishDrawRectangleAndLine(ByVal Elt As Xml.XmlElement)

        Dim EltId As String = Elt.GetAttribute("id")
        If EltId = "" Then Exit Sub

        For Each Dr As DataRow In Dt.Select("PAGE = " & _CurrentPage.ToString & " AND H = -1")

            Dim E As Xml.XmlElement = Dr("ELT")
            If E.GetAttribute("endsection") = EltId Then
                Dr("H") = _y + GetAttribute(E, "topendsection", True) * _Zoom - Dr("Y") - 1

            End If
        Next Dr

    End Sub

    ''' <summary>
    ''' The room on a fresh page is _HDispo less the headers of main-report groups that repeat on
    ''' each page. For example, _HDispo 950 and one repeated 60-high header leave 890.
    ''' </summary>
    Private Function PossibleInNewPage(ByVal hs As Integer) As Boolean

        Dim Hd As Decimal = _HDispo
        For Each G As PolyReportGroup In PrMain.Groups
            If G.RepeatOnEachPage Then
                Hd -= G.HeightHeader
            End If
        Next G

        Return hs <= Hd

    End Function

    ''' <summary>
    ''' Walks up to the root and keeps the last keepunit printy found, i.e. the outermost one. When
    ''' a parent subreport element yields a positive Y, that value replaces it. It returns 0 when no
    ''' keepunit is found.
    ''' </summary>
    Private Function GetyKeepUnit(ByVal Elt As Xml.XmlElement, ByVal Pr As PolyReport) As Decimal
        GetyKeepUnit = 0
        While Not Elt.Name = "polyreport"
            If Elt.GetAttribute("keepunit") = "true" Then
                GetyKeepUnit = GetAttribute(Elt, "printy", True)
            End If
            Elt = Elt.ParentNode
        End While

        If Not Pr.EltParentReport Is Nothing Then
            Dim A As Int16 = GetyKeepUnit(Pr.EltParentReport, Pr.ParentReport)
            If A > 0 Then
                GetyKeepUnit = A
            End If
        End If

    End Function

    ''' <summary>
    ''' Same walk as GetyKeepUnit, but it reports whether the outermost keepunit ancestor, or one in
    ''' a parent report, has a repeatsection attribute.
    ''' </summary>
    Private Function GetRepeatSectionKeepUnit(ByVal Elt As Xml.XmlElement, ByVal Pr As PolyReport) As Boolean
        GetRepeatSectionKeepUnit = False
        While Not Elt.Name = "polyreport"
            If Elt.GetAttribute("keepunit") = "true" Then
                GetRepeatSectionKeepUnit = GetAttribute(Elt, "repeatsection", False) <> ""
            End If
            Elt = Elt.ParentNode
        End While

        If Not Pr.EltParentReport Is Nothing Then
            Dim A As Boolean = GetRepeatSectionKeepUnit(Pr.EltParentReport, Pr.ParentReport)
            If A Then
                GetRepeatSectionKeepUnit = A
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes the current _TotalPageCount into the first placeholder of every string VALUE in Dt.
    ''' Earlier numbering runs were already replaced when their run ended, so they are unaffected.
    ''' </summary>
    Private Sub ReplaceTotalPageCount()
        Dim S As String
        For i As Integer = Dt.Rows.Count - 1 To 0 Step -1
            If Dt.Rows(i)("VALUE").GetType Is GetType(String) Then
                S = Dt.Rows(i)("VALUE")
                If S.StartsWith("{\rtf1") Then
                    ' In RTF the braces are escaped, so the match starts at "{" after a backslash.
                    ' The cut drops that backslash, and 17 skips "{totalpagecount\}".
                    Dim iIndex As Integer = S.IndexOf("{totalpagecount\}", StringComparison.CurrentCultureIgnoreCase)
                    If iIndex > 0 Then
                        Dt.Rows(i)("VALUE") = S.Substring(0, iIndex - 1) & _TotalPageCount.ToString & S.Substring(iIndex + 17)
                    End If
                Else
                    Dim iIndex As Integer = S.IndexOf("{totalpagecount}", StringComparison.CurrentCultureIgnoreCase)
                    ' In plain text 16 is the length of "{totalpagecount}".
                    If iIndex >= 0 Then
                        Dt.Rows(i)("VALUE") = S.Substring(0, iIndex) & _TotalPageCount.ToString & S.Substring(iIndex + 16)
                    End If
                End If
            End If
        Next
    End Sub

    'Function qui remplase les accodances du report par les valeurs du report

    Friend Function ReplaceAccodanceReport(ByVal Elt As Xml.XmlElement, ByVal Value As String, ByVal PR As PolyReport, ByVal NothingIfNullValue As Boolean, ByVal ReplaceApostrophe As Boolean, Optional ByVal WithoutFormat As Boolean = False)

        Dim V As String
        ' Formulas are left for ReplaceCalc.
        If Value.StartsWith("=") Then Return Value

        Dim Accodance As List(Of String)
        Dim Field, Value2, Format As String
        Dim IIfSql As Boolean = False
        ' Values starting with SELECT, IIF or CASE are evaluated by CompileFunction after
        ' substitution, with apostrophes doubled in text values.
        If (Value.ToUpper.StartsWith("SELECT ") Or Value.ToUpper.StartsWith("IIF") Or Value.ToUpper.StartsWith("CASE ")) And Elt.Name <> "polygrid" Then
            IIfSql = True
        End If
        Dim FormatExist As Boolean

        'Traitement du Rtf
        If Value.StartsWith("{\rtf1") Then
            ' In RTF, placeholders appear as \{name\}; the substring strips those two-character
            ' escapes.
            Dim mcr As MatchCollection = GetRegexMatchCollection(Value, "\\\{[^}]+\\\}")
            If mcr.Count = 0 Then Return Value
            Accodance = New List(Of String)
            For Each m In mcr
                Accodance.Add(m.ToString.Substring(2, m.ToString.Length - 4))
            Next
        Else
            If Value.IndexOf("{") < 0 Then Return Value
            Accodance = GetAccodance(Value)
        End If


        For i As Integer = 0 To Accodance.Count - 1
            Field = Accodance(i)
            Value2 = Field
            ' A format after ";" in the placeholder, as in {PRICE;0.00}, overrides the element's
            ' format attribute.
            If Field.IndexOf(";") = -1 Then
                Format = Elt.GetAttribute("format")
                FormatExist = False
            Else
                Format = Field.Split(";")(1)
                Field = Field.Split(";")(0)
                FormatExist = True
            End If

            If WithoutFormat Then Format = ""

            Select Case Field.ToUpper

                Case "GETDATE", "GETDATE()"
                    Value2 = _Pold.GetDate().ToString("dd/MM/yy HH:mm:ss")

                Case "USER", "USER()"
                    Value2 = _Pold.User

                Case "PAGENUMBER"
                    Value2 = _PageNumber

                Case "FIRSTRECORD"
                    ' The boolean converts to the text "True" or "False".
                    Value2 = CType(PR.DrPrint Is PR.DrPrint.Table.Rows(0), String)

                Case "LASTRECORD"
                    Value2 = CType(PR.DrPrint Is PR.DrPrint.Table.Rows(PR.DrPrint.Table.Rows.Count - 1), String)

            End Select

            ' {__par__N} takes the N-th (1-based) filter parameter and keeps the text after its
            ' separator; date ranges show their ";" as " au ". Any failure yields "".
            If Field.ToLower.StartsWith("__par__") Then
                If IsNumeric(Field.Substring(7)) Then
                    Try
                        Value2 = PR.FilterParams(CDbl(Field.Substring(7)) - 1)
                        If Value2.ToLower.StartsWith("{dates") Then
                            Value2 = Value2.Split("Ð"c)(1).Replace(";", " au ")
                        Else
                            Value2 = Value2.Split("Ð"c)(1)
                        End If
                    Catch
                        Value2 = ""
                    End Try
                End If
            Else

                If Not PR.DrPrint Is Nothing Then


                    If PR.DrPrint.Table.Columns.Contains(Field) Then
                        ' Booleans become 1 or 0; null numbers become "" only when
                        ' NothingIfNullValue is set.
                        If PR.DrPrint.Table.Columns(Field).DataType Is GetType(Boolean) Then
                            If IsNull(PR.DrPrint(Field), False) Then
                                Value2 = 1
                            Else
                                Value2 = 0
                            End If

                        ElseIf ColumnIsNumeric(PR.DrPrint.Table.Columns(Field)) Then
                            If IsDBNull(PR.DrPrint(Field)) And NothingIfNullValue Then
                                Value2 = ""
                            Else
                                Value2 = SetFormat(Field, IsNull(PR.DrPrint(Field), 0).ToString, Format, PR)
                            End If
                        Else
                            Value2 = SetFormat(Field, IsNull(PR.DrPrint(Field), "").ToString, Format, PR)
                            If IIfSql Then Value2 = Value2.Replace("'", "''")
                        End If
                    End If
                End If
            End If

            ' Only placeholders that produced a value are replaced; unknown names stay in the
            ' text.
            If Not Field = Value2 Then
                If Value.StartsWith("{\rtf1") Then
                    ' In RTF a space precedes a value starting with a digit, so it cannot join the
                    ' preceding control word, and line breaks become \par.
                    Value = Value.Replace("\{" & Field & If(FormatExist, ";" & Format, "") & "\}", If(Value2 = "", "", If(IsNumeric(Value2(0)), " ", "")) & IsNull(Value2, "").ToString.Replace(vbCrLf, "\par ").Replace(vbLf, "\par ").Replace(vbCr, "\par "))
                Else
                    If ReplaceApostrophe Then
                        Value2 = Value2.Replace("'", "''")
                    End If
                    Value = Value.Replace("{" & Field & If(FormatExist, ";" & Format, "") & "}", IsNull(Value2, "").ToString)
                End If
            End If
        Next

        If IIfSql Then
            V = CompileFunction(_Pold, Value)
            If V IsNot Nothing Then
                Value = V
            End If
        End If

        Return Value

    End Function

    ''' <summary>
    ''' A per-row __format__&lt;field&gt; column overrides the format. Numbers and dates are
    ''' formatted, and any conversion error returns the raw text.
    ''' </summary>
    Private Function SetFormat(ByVal Field As String, ByVal Value As String, ByVal Format As String, ByVal PR As PolyReport) As String

        Try
            If PR.Datas.Columns.Contains("__format__" & Field) Then Format = IsNull(PR.DrPrint("__format__" & Field), Format)
            If Format = "" Then Return Value
            If ColumnIsNumeric(PR.Datas.Columns(Field)) Then
                Value = CDec(Value).ToString(Format)
            ElseIf PR.Datas.Columns(Field).DataType Is GetType(Date) Then
                Value = CDate(Value).ToString(Format)
            End If
        Catch
        End Try

        Return Value

    End Function

    ''' <summary>
    ''' Accepts literal true/false words in English or French; any other text is an expression whose
    ''' placeholders are filled unformatted and evaluated by GetSQLCondition.
    ''' </summary>
    Private Function ElementIsHidden(ByVal Elt As Xml.XmlElement, ByVal Pr As PolyReport) As Boolean

        Dim Hid As String = GetAttribute(Elt, "hidden", False)
        If Hid = "" Then Return False
        If {"true", "1", "oui", "vrai"}.Contains(Hid.ToLower) Then Return True
        If {"false", "0", "non", "faux"}.Contains(Hid.ToLower) Then Return False
        Hid = ReplaceAccodanceReport(Elt, Hid, Pr, False, True, True)
        Return GetSQLCondition(_Pold, Hid)

    End Function

    Public Sub Print(ByVal Filename As String, ByVal DialogBox As Boolean, ByVal ExportPDF As Boolean)

        ' Printing always starts at page 1; PDoc_PrintPage advances from there.
        _CurrentPage = 1

        If ExportPDF Then
            ' PDF export needs the PDF printer from GetPrinterPDF and stops silently when none is
            ' found.
            If GetPrinterPDF() = "" Then Exit Sub
            PDoc.PrinterSettings.PrinterName = GetPrinterPDF()
        Else
            SetPrinterParams()
        End If

        If _NBCopy > 1 Then
            Try
                PDoc.PrinterSettings.Copies = _NBCopy
                PDoc.PrinterSettings.Collate = _AssCopy
            Catch
            End Try
        Else
            PDoc.PrinterSettings.Copies = 1
        End If

        If Filename <> "" Then
            ' The target folder (text before the last backslash) is created when missing;
            ' backslashes then become the platform's separator.
            If Not Directory.Exists(Filename.Substring(0, Filename.LastIndexOf("\"))) Then
                Directory.CreateDirectory(Filename.Substring(0, Filename.LastIndexOf("\")))
            End If
            PDoc.PrinterSettings.PrintFileName = Filename.Replace("\", IO.Path.DirectorySeparatorChar)
            PDoc.PrinterSettings.PrintToFile = True
            Try
                PDoc.Print()
                Trace(GlobalFunctions.IsNull(_DrParam("TRACE"), ""), Filename)
            Catch ex As Exception
                ' Print errors are logged and not raised to the caller.
                WriteErrorInEventLog(_Pold, "PolyReport:" & ex.Message)
            End Try
        Else

            Try

                PDoc.Print()
                Try
                    Trace(GlobalFunctions.IsNull(_DrParam("TRACE"), ""), PDoc.PrinterSettings.PrintFileName)
                Catch
                End Try

            Catch ex As Exception
                WriteErrorInEventLog(_Pold, "PolyReport_Impression:" & ex.Message)
            End Try
        End If

    End Sub

    Private Sub Trace(ByVal SQL As String, ByVal Filename As String)

        ' The TRACE query runs after each print unless SendMail has set _StopTrace; the PDF copy
        ' runs in both cases.
        If SQL <> "" And Not _StopTrace Then _Pold.ExecuteQuery(SQL)

        CopyPDF(Filename)

    End Sub

    Private Sub CopyPDF(ByVal FileName As String)

        If _DrParam Is Nothing Then Exit Sub

        ' COPY_PDF names a full target path; its folder is created and an existing file is
        ' overwritten.
        Dim CopyTo As String = GlobalFunctions.IsNull(_DrParam("COPY_PDF"), "")

        If CopyTo = "" Then Exit Sub

        Try
            Dim DirectoryCopyTo As String = CopyTo.Substring(0, CopyTo.LastIndexOf("\"))
            If Not Directory.Exists(DirectoryCopyTo) Then
                Directory.CreateDirectory(DirectoryCopyTo)
            End If
            File.Copy(FileName, CopyTo, True)

        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "PolyReport_CopyPDF:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the parameter row, user printer table and copy options, then prints to the printer they
    ''' select.
    ''' </summary>
    Public Sub Print(ByVal DrParam As DataRow, ByVal PrintUserParams As String, ByVal Copy As Short, ByVal AssCopy As Boolean)
        _DrParam = DrParam
        _PrintUserParams = PrintUserParams
        _NBCopy = Copy
        _AssCopy = AssCopy
        Print("", False, False)

    End Sub

    Private Sub PDoc_QueryPageSettings(ByVal sender As Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles PDoc.QueryPageSettings

        Dim P As Xml.XmlElement = Doc.SelectSingleNode("polyreport/params/printersetting/page")
        ' An orientation starting with "paysage" means landscape; width and height are swapped for
        ' the paper size.
        Dim R As Boolean = GetAttribute(P, "orientation", False).ToString.ToLower Like "paysage*"
        BaseRotation = GetAttribute(P, "rotation", True)

        ' Définition orientation et taille de papier

        If Not P Is Nothing Then
            Dim paperSize As New System.Drawing.Printing.PaperSize()
            paperSize.Width = If(R, OHeight, OWidth)
            paperSize.Height = If(R, OWidth, OHeight)
            PDoc.PrinterSettings.DefaultPageSettings.PaperSize = paperSize
            PDoc.PrinterSettings.DefaultPageSettings.Landscape = R

            ' The settings object is replaced by the one behind the page settings, so the paper
            ' size and orientation reach the printer.
            PDoc.PrinterSettings = PDoc.PrinterSettings.DefaultPageSettings.PrinterSettings
            e.PageSettings = PDoc.PrinterSettings.DefaultPageSettings
        End If


    End Sub

    Private Sub PDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PDoc.PrintPage

        If Dt.Rows.Count = 0 Then Exit Sub

        ' The PDF printer gets no hard-margin correction; other printers shift drawing up and left
        ' by their unprintable margin.
        If e.PageSettings.PrinterSettings.PrinterName.ToLower = "microsoft print to pdf" Then
            Hardx = 0
            Hardy = 0
        Else
            Hardx = -e.PageSettings.HardMarginX
            Hardy = -e.PageSettings.HardMarginY
        End If


        ' Pages before FromPage are skipped by advancing the counter before painting.
        While _CurrentPage < PDoc.PrinterSettings.FromPage
            _CurrentPage += 1
        End While

        'Impression de tous les objets de l'état

        PaintAllObjects(e.Graphics)

        ' More pages follow while the last Dt row's page has not been reached and ToPage (0
        ' meaning no limit) is not passed.
        If _CurrentPage < Dt.Rows(Dt.Rows.Count - 1)("PAGE") Then
            _CurrentPage += 1
            If _CurrentPage > If(PDoc.PrinterSettings.ToPage = 0, 999999, PDoc.PrinterSettings.ToPage) Then
                e.HasMorePages = False

            Else
                e.HasMorePages = True
            End If
        Else
            e.HasMorePages = False
        End If

        ' Offsets are cleared so that measuring outside printing uses raw coordinates.
        Hardx = 0
        Hardy = 0

    End Sub

    ''' <summary>
    ''' Rotates the Graphics about the rectangle's center; callers must call ResetTransform after
    ''' drawing.
    ''' </summary>
    Private Sub RotationGraphic(ByVal g As Graphics, ByVal Rotation As Decimal, ByVal R As RectangleF)

        If Rotation > 0 Or BaseRotation > 0 Then
            Dim mx As New Drawing2D.Matrix
            mx.RotateAt(Rotation, New Point(R.X + R.Width / 2, R.Y + R.Height / 2))
            g.Transform = mx
        End If

    End Sub

    ''' <summary>
    ''' Returns {minX, maxX, minY, maxY}; for example (50, 10, 5, 30) gives {10, 50, 5, 30}.
    ''' </summary>
    Private Function GetPointOrder(ByVal x1 As Integer, ByVal X2 As Integer, ByVal y1 As Integer, ByVal y2 As Integer) As Decimal()

        Return {If(x1 < X2, x1, X2), If(x1 < X2, X2, x1), If(y1 < y2, y1, y2), If(y1 < y2, y2, y1)}

    End Function

    ''' <summary>
    ''' With deleteifdouble set, the value is a duplicate when it equals VALUE_BASE of the most
    ''' recent Dt row of the same element.
    ''' </summary>
    Private Function ValueIsDouble(ByVal Elt As Xml.XmlElement, ByVal Value As String) As Boolean

        If GetAttribute(Elt, "deleteifdouble", False) = "true" Then
            Dim Dr As DataRow
            For i As Integer = Dt.Rows.Count - 1 To 0 Step -1
                Dr = Dt.Rows(i)
                If Dr("ELT") Is Elt Then
                    Return IsNull(Dr("VALUE_BASE"), "") = IsNull(Value, "")
                End If
            Next i
        End If

        Return False

    End Function

    Private Sub LoadInDt(ByVal Elt As Xml.XmlElement, ByVal r As RectangleF, ByVal Plan As Short, ByVal Value As Object, ByVal PR As PolyReport)
        ' The dry run of a complete-page section must leave Dt untouched.
        If AnalyseOnCompletePage Then Exit Sub
        Dim Dr As DataRow = Dt.NewRow

        Dr("ELT") = Elt
        Dr("X") = r.Left
        ' T keeps the designed top offset separately from the absolute Y.
        Dr("T") = GetAttribute(Elt, "top", True) * _Zoom
        Dr("Y") = r.Y
        Dr("W") = r.Width
        Dr("H") = r.Height
        Dr("PLAN") = Plan
        Dr("PAGE") = _CurrentPage
        Dr("VALUE") = Value
        Dr("FONT") = GetFont(Elt, PR, Value, New SizeF(r.Width, r.Height))
        Dr("BACKCOLOR") = GetBackColor(Elt, PR)
        Dr("FORECOLOR") = GetForeColor(Elt, PR)
        ' The data row is stored so ReplaceCalc can later find the rows of the same group
        ' occurrence.
        Dr("DR") = PR.DrPrint
        ' Bottom alignment comes from the report's flag, or from printbottompage on the parent or
        ' grandparent element.
        If PR.PrintBottom Then
            Dr("PRINT_BOTTOM") = True
        Else
            If GetAttribute(Elt.ParentNode, "printbottompage", False) = "true" Then
                Dr("PRINT_BOTTOM") = True
            ElseIf GetAttribute(Elt.ParentNode.ParentNode, "printbottompage", False) = "true" Then
                Dr("PRINT_BOTTOM") = True
            Else
                Dr("PRINT_BOTTOM") = False
            End If
        End If

        ' VALUE_BASE holds the suppressed duplicate when there is one, so the next comparison
        ' still sees it.
        Dr("VALUE_BASE") = If(BaseValueDouble = "", Value, BaseValueDouble)
        ' In complete-page sections only the direct parent's flag counts.
        If GetAttribute(Elt.ParentNode, "sectiononcompletepage", False) <> "" Then
            Dr("PRINT_BOTTOM") = GetAttribute(Elt.ParentNode, "printbottompage", False) = "true"
        End If
        Dt.Rows.Add(Dr)

    End Sub

    Private Function GetCellRect(ByVal Elt As Xml.XmlElement, ByVal Pr As PolyReport) As RectangleF

        ' Designed coordinates are scaled and offset by the margin and _y. For example, left 10 in
        ' a subreport at left 5 with _mgleft 39.37 gives X 98.43, and top 2 with _y 200 gives Y
        ' 207.87.
        Dim x As Decimal = (GetAttribute(Elt, "left", True) + If(Pr Is Nothing, 0, Pr.Left))
        Dim y As Decimal = GetAttribute(Elt, "top", True)
        Dim w As Decimal = GetAttribute(Elt, "width", True)
        Dim h As Decimal = GetAttribute(Elt, "height", True)

        x *= _Zoom
        y *= _Zoom
        w *= _Zoom
        h *= _Zoom

        'Ajuste la taille du rectangle avec la taille du controle

        Return New RectangleF(_mgleft + x, _y + y, w, h)

    End Function

    'Gestion de la Font d'un element
    Private Function GetFont(ByVal Elt As Xml.XmlElement, ByVal Pr As PolyReport, ByVal Value As Object, ByVal Sz As SizeF)

        ' Sections and containers get fixed label fonts. Cells combine their attributes with a
        ' per-row __Font__<field> or __Font__All list, such as "Bold;12;Courier New": style words
        ' set flags, a number sets the size and any other word the family.
        Dim FFamily As String = _Ft.Name
        Dim FSize As Decimal = _Ft.Size
        Dim bold As Integer = 0
        Dim italic As Integer = 0
        Dim underline As Integer = 0

        Dim MagicFont As Boolean = Elt.GetAttribute("font-size").Contains("*")

        Select Case Elt.Name

            Case "group"

                Return New Font("Arial", 9, FontStyle.Bold)

            Case "header", "detail", "footer", "pageheader", "pagefooter", "headers", "details", "footers"

                Return New Font("Arial", 7)

            Case "cell"
                FFamily = If(Elt.GetAttribute("font-family") = "", _Ft.FontFamily.Name, Elt.GetAttribute("font-family"))
                FSize = If(Elt.GetAttribute("font-size") <> "" And IsNumeric(Elt.GetAttribute("font-size").Replace("*", "")), Elt.GetAttribute("font-size").Replace("*", ""), _Ft.Size)
                bold = If(Elt.GetAttribute("font-weight").ToLower = "bold", 1, 0)
                italic = If(Elt.GetAttribute("font-style").ToLower = "italic", 2, 0)
                underline = If(Elt.GetAttribute("text-decoration").ToLower = "underline", 4, 0)

                If Not Pr.Datas Is Nothing Then
                    If Pr.Datas.Columns.Contains("__Font__" & GetFieldName(Elt)) Or Pr.Datas.Columns.Contains("__Font__All") Then
                        Dim S() As String = Nothing
                        If Pr.Datas.Columns.Contains("__Font__" & GetFieldName(Elt)) Then
                            S = IsNull(Pr.DrPrint("__Font__" & GetFieldName(Elt)), "").ToString.Replace(";", ",").Split(","c)
                        ElseIf Pr.Datas.Columns.Contains("__Font__All") Then
                            S = IsNull(Pr.DrPrint("__Font__All"), "").ToString.Replace(";", ",").Split(","c)
                        End If

                        If Not S Is Nothing Then
                            For Each Font As String In S
                                Select Case Font.ToLower
                                    Case "bold"
                                        bold = 1
                                    Case "italic"
                                        italic = 2
                                    Case "underline"
                                        underline = 4
                                    Case Else
                                        If IsNumeric(Font) Then
                                            FSize = Font
                                        Else
                                            FFamily = Font
                                        End If
                                End Select
                            Next Font
                        End If
                    End If
                End If

        End Select

        Return GetFont(FFamily, FSize, bold <> 0, italic <> 0, underline <> 0, Value, If(MagicFont, Sz, Nothing))

    End Function

    ''' <summary>
    ''' Sizes scale by _Zoom / 5, so 10 becomes 7.874. The style branches amount to OR-ing the
    ''' chosen flags. With a target size, GetMagicSizeFont shrinks the font to fit the content, and
    ''' any failure returns Arial 10.
    ''' </summary>
    Public Function GetFont(ByVal FontFamily As String, ByVal FontSize As Decimal, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underline As Boolean, ByVal Value As Object, ByVal SzMagicFont As SizeF)

        FontSize = (FontSize / 5) * _Zoom

        Try
            Dim FS As FontStyle
            If Bold And Italic And Underline Then
                FS = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline
            ElseIf Bold And Italic Then
                FS = FontStyle.Bold Or FontStyle.Italic
            ElseIf Italic And Underline Then
                FS = FontStyle.Italic Or FontStyle.Underline
            ElseIf Bold And Underline Then
                FS = FontStyle.Bold Or FontStyle.Underline
            ElseIf Underline Then
                FS = FontStyle.Underline
            ElseIf Italic Then
                FS = FontStyle.Italic
            ElseIf Bold Then
                FS = FontStyle.Bold
            Else
                FS = FontStyle.Regular
            End If

            If Not SzMagicFont = Nothing Then ' On calcule sur un documents le rapport entre la largeur de la taille du document par rapport
                Dim VirtualFont As New Font(FontFamily, FontSize, FS)
                VirtualFont = GetMagicSizeFont(Gr.CreateGraphics, Value, VirtualFont, SzMagicFont, 4)

                FontSize = VirtualFont.Size

            End If
            Return New Font(FontFamily, FontSize, FS)
        Catch
        End Try

        Return New Font("Arial", 10)

    End Function

    Private Function GetFieldName(ByVal Elt As Xml.XmlElement) As String

        ' Returns the field only for content that is exactly one {field}: "{A}" gives "A", "{A}
        ' {B}" gives "".
        Dim FieldName As String = Elt.InnerText

        If FieldName.StartsWith("{") And FieldName.EndsWith("}") And FieldName.LastIndexOf("{") = 0 Then
            Return FieldName.Substring(1, FieldName.Length - 2)
        Else
            Return ""
        End If

    End Function

    Private Function GetBackColor(ByVal Elt As Xml.XmlElement, ByVal Pr As PolyReport) As Color

        Select Case Elt.Name

            Case "group"

                Return Color.Gray

            Case "headers", "details", "footers"

                Return Color.DarkGray

            Case "header", "detail", "footer", "pageheader", "pagefooter"

                Return Color.LightGray

            Case "cell"

                ' A per-row __BackColor__<field> column overrides the cell's backcolor attribute.
                Dim C As Color = GetColor(GetAttribute(Elt, "backcolor", False), Color.Transparent)
                If Not Pr.Datas Is Nothing Then
                    If Pr.Datas.Columns.Contains("__BackColor__" & GetFieldName(Elt)) Then
                        Return GetColor(IsNull(Pr.DrPrint("__BackColor__" & GetFieldName(Elt)), "Transparent"), Color.Transparent)
                    End If
                End If

                Return C

        End Select

        Return Color.White

    End Function

    Private Function GetForeColor(ByVal Elt As Xml.XmlElement, ByVal Pr As PolyReport) As Color

        Select Case Elt.Name

            Case "group"

                Return Color.Black

            Case "headers", "header", "pageheader"

                Return Color.Blue

            Case "details", "detail"

                Return Color.Maroon

            Case "footers", "footer", "pagefooter"

                Return Color.DarkGreen

            Case "cell"

                ' A per-row __ForeColor__<field> column overrides the forecolor attribute, with
                ' White used when that color cannot be read.
                Dim C As Color = GetColor(GetAttribute(Elt, "forecolor", False), Color.Black)
                If Not Pr.Datas Is Nothing Then
                    If Pr.Datas.Columns.Contains("__ForeColor__" & GetFieldName(Elt)) Then
                        Return GetColor(IsNull(Pr.DrPrint("__ForeColor__" & GetFieldName(Elt)), "Black"), Color.White)
                    End If
                End If

                Return C

        End Select

        Return Color.Black

    End Function

    Public Function GetImageFromElement(ByVal Elt As Xml.XmlElement, ByVal Pr As PolyReport) As Image

        If Elt.Name <> "image" Or Elt.InnerXml = "" Then Return Nothing

        Try
            Dim Img As Bitmap = Nothing

            ' Content starting with two digits is read as a byte string; otherwise it names a byte
            ' column or a file path with placeholders. Any failure returns Nothing.
            If IsNumeric(Elt.InnerXml.Substring(0, 2)) Then
                Img = GetImageFromBytes(GetBytesFromBytesString(Elt.InnerXml))
            Else
                Dim ColumnName As String = Elt.InnerXml.Replace("{", "").Replace("}", "")
                If Pr.DrPrint.Table.Columns.Contains(ColumnName) Then
                    If Pr.DrPrint.Table.Columns(ColumnName).DataType Is GetType(Byte()) And Not IsDBNull(Pr.DrPrint(ColumnName)) Then
                        Img = GetImageFromBytes(Pr.DrPrint(ColumnName))
                    Else
                        Img = GetImageFromFile(ReplaceAccodanceReport(Elt, Elt.InnerXml, Pr, True, False, False))
                    End If
                Else
                    Img = GetImageFromFile(ReplaceAccodanceReport(Elt, Elt.InnerXml, Pr, True, False, False))
                End If
            End If

            If Not Elt.GetAttribute("backcolor") = "" Then
                ' The backcolor attribute names the color made transparent in the image.
                Dim C As Color = GetColor(Elt.GetAttribute("backcolor"), Color.Black)
                Img.MakeTransparent(C)
            End If

            Return Img

        Catch
            Return Nothing
        End Try


    End Function

    Private Function GetImageFromFile(ByVal Filename As String) As Bitmap
        If File.Exists(Filename) Then
            Return New Bitmap(Filename)
        End If
        Return Nothing
    End Function

    Private Function GetQrCode(ByVal Data As String, ByVal w As Short, ByVal h As Short) As Image
        Dim st As String = ""
        Try
            If Data = "" Then Return Nothing
            ' The text is URL-encoded into the template, and the downloaded bytes are decoded as
            ' an image; any failure is logged with the URL and returns Nothing.
            st = QRCodeString.Replace("{width}", w.ToString).Replace("{height}", h.ToString).Replace("{text}", Net.WebUtility.UrlEncode(Data))
            Dim wc As New System.Net.WebClient
            Dim B As Byte() = wc.DownloadData(st)
            wc.Dispose()
            Return Image.FromStream(New System.IO.MemoryStream(B))
        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "Définition de l'url non correct pour générer un QRCode" & vbCrLf & st)
        End Try


        Return Nothing
    End Function

    Private Function GetChart(ByVal Pr As PolyReport, ByVal Elt As Xml.XmlElement, ByVal w As Short, ByVal h As Short) As Image

        Try

            Dim PF As New PolyGraph With {.Pold = _Pold}
            PF.Size = New Size(w, h)

            Dim dtGraph, dtGraphSerie As DataTable
            dtGraph = PolyReportTableDefinition.GetPolyReportPropertyCell()

            dtGraphSerie = TablesDefinition.GetGraphSeries()

            ' The element content holds chart properties and series definitions split on a
            ' separator; with fewer than two parts no chart is drawn.
            Dim S As String() = Elt.InnerXml.Split("¥"c)
            If S.Length < 2 Then Exit Function

            LoadDatatableWithStringValue(dtGraph, S(0), "¦", "¶")
            LoadDatatableWithStringValue(dtGraphSerie, S(1), "¦", "¶")

            Dim Drs As DataTable = Nothing
            ' Without its own SQL, the chart uses the report's rows, filtered to the current value
            ' of the nearest enclosing group and copied into a clone of the table.
            If IsNull(dtGraph.Rows(0)("SQL"), "") = "" Then
                Dim GroupField As String = GetGroupByXmlElement(Elt)
                'Filtre des données seulement pour le group visible  s'il y a un group
                Dim Drss As DataRow() = If(GroupField = "", Pr.Datas.Select(), Pr.Datas.Select("[" & GroupField & "] = '" & IsNull(Pr.DrPrint(GroupField), "").ToString.Replace("'", "''") & "'"))
                Drs = Pr.Datas.Clone
                For Each D As DataRow In Drss
                    Drs.ImportRow(D)
                Next D
            End If

            PF.LoadData(dtGraph, dtGraphSerie, False, Drs)

            Dim M As New MemoryStream
            ' The chart is rendered to PNG in memory and returned as a bitmap for Dt.
            PF.Ch.SaveImage(M, ChartImageFormat.Png)

            Return New Bitmap(M)
        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "Graphique:" & ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the fieldname of the nearest group ancestor, or "" when there is none.
    ''' </summary>
    Private Function GetGroupByXmlElement(ByVal Elt As Xml.XmlElement) As String

        If Elt Is Nothing Then Return ""
        If Elt.Name = "group" Then
            Return Elt.GetAttribute("fieldname")
        Else
            Return GetGroupByXmlElement(TryCast(Elt.ParentNode, Xml.XmlElement))
        End If

    End Function

    Private Sub PaintAllObjects(ByVal g As Graphics)

        Dim Elt As Xml.XmlElement
        Dim r As RectangleF
        Dim rv As Object

        ' Rows of the current page are painted in descending PLAN, then by Y and X, so section
        ' backgrounds go first and lines last.
        For Each Dr As DataRow In Dt.Select("PAGE = " & _CurrentPage.ToString, "PLAN DESC, Y, X")

            Elt = Dr("ELT")

            'Gère l'endroit ou se trouve l'objet en fonction du point de départ

            r = New RectangleF(Dr("X") + Hardx, Dr("Y") + Hardy, Dr("W"), Dr("H"))

            Dim Rot As Decimal = GetAttribute(Elt, "rotation", True)

            ' Elements with neither width nor height are skipped, except lines.
            If Elt.Name = "line" Or (Elt.Name <> "line" And (Dr("H") > 0 Or Dr("W") > 0)) Then

                Select Case Elt.Name

                    Case "group", "header", "detail", "footer", "pageheader", "pagefooter", "headers", "details", "footers"

                        g.FillRectangle(New SolidBrush(GetColor(Elt.GetAttribute("backcolor"), Color.White)), r)

                    Case "cell"

                        DrawForme(Elt, g, r, Dr("BACKCOLOR"), Rot)

                        'Gère les élément différent de la cell (Une cell avec une image ou qui à un contrôle en cellule)

                        Dim ForeColor As Boolean = False

                        rv = Dr("VALUE")

                        If Not rv Is Nothing Then
                            If Not rv Is System.DBNull.Value Then

                                ' QR cells replace the value with the downloaded image; when
                                ' nothing comes back, only the borders are drawn.
                                If Elt.GetAttribute("qrcode") = "true" Then
                                    rv = GetQrCode(If(rv = Nothing, "www.dorsanix.com", rv), Dr("W"), Dr("H"))
                                    If rv Is Nothing Then GoTo SuiteCell
                                End If

                                If rv.GetType Is GetType(Drawing.Bitmap) Then
                                    RotationGraphic(g, Rot, r)
                                    g.DrawImage(rv, r)
                                    g.ResetTransform()

                                ElseIf rv.StartsWith("{\rtf1") Then
                                    ' RTF is drawn at 0.99 zoom, on the cell back color or white
                                    ' when the back color is transparent.
                                    RTBP.BackColor = If(ForeColor, Color.LightBlue, If(CType(Dr("BACKCOLOR"), Color) = Color.Transparent, Color.White, Dr("BACKCOLOR")))
                                    RTBP.PrintRTF(RTBP.GetRTFZoom(rv, 0.99), g, r, False)
                                Else
                                    SetCellAlignment(Elt, _STFormatCell)

                                    'Utilisation d'un object font temporaire zoomé en fonctem du DPI d'impression
                                    Dim DrFt As Font = Dr("FONT")
                                    ' At 100 dpi or more, text is drawn 4% smaller; a 7.874 size
                                    ' becomes 7.559.
                                    Dim ft As New Font(DrFt.FontFamily, CType(DrFt.Size * If(g.DpiX < 100, 1, 0.96), Single), DrFt.Style)
                                    RotationGraphic(g, Rot, r)
                                    g.DrawString(rv, ft, New SolidBrush(Dr("FORECOLOR")), r, _STFormatCell)
                                    g.ResetTransform()
                                End If

                            End If
SuiteCell:
                        End If

                        PaintBorder(Dr, g, Rot)

                    Case "image"

                        Try
                            Dim Img As Bitmap = CType(Dr("VALUE"), Bitmap)
                            GetScalesImage(Img, r.Width, r.Height, g.DpiX)
                            RotationGraphic(g, Rot, r)
                            g.DrawImage(Img, r)
                            g.ResetTransform()

                        Catch
                        End Try

                        PaintBorder(Dr, g, Rot)

                    Case "chart"

                        RotationGraphic(g, Rot, r)
                        g.DrawImage(Dr("VALUE"), r)
                        g.ResetTransform()

                        PaintBorder(Dr, g, Rot)


                    Case "line", "rectangle", "subreport"

                        If Elt.Name = "line" Then
                            ' The hard offsets are removed here because PaintOneBorder adds them
                            ' back.
                            PaintOneBorder(GetAttribute(Elt, "border-left", False), g, r.Left - Hardx, r.Top - Hardy, (r.Left + r.Width) - Hardx, (r.Top + r.Height) - Hardy, Nothing, Rot)
                        Else
                            If Not Elt.Name = "subreport" Then
                                g.FillRectangle(New SolidBrush(GetColor(GetAttribute(Elt, "backcolor", False), Color.Transparent)), r)
                            End If

                            PaintBorder(Dr, g, Rot)
                        End If

                End Select

            End If

        Next Dr

    End Sub

    ''' <summary>
    ''' Without a forme, each of the four borders is drawn from its own attribute. An ellipse uses
    ''' border-left's style for its outline.
    ''' </summary>
    Private Sub PaintBorder(ByVal dr As DataRow, ByVal g As Graphics, ByVal rotation As Decimal)

        Dim R As New RectangleF(dr("X"), dr("Y"), dr("W"), dr("H"))
        Select Case GetAttribute(dr("ELT"), "forme", False)

            Case ""

                PaintOneBorder(GetAttribute(dr("ELT"), "border-left", False), g, dr("X"), dr("Y"), dr("X"), dr("Y") + dr("H"), R, rotation)

                PaintOneBorder(GetAttribute(dr("ELT"), "border-top", False), g, dr("X"), dr("Y"), dr("X") + dr("W"), dr("Y"), R, rotation)

                PaintOneBorder(GetAttribute(dr("ELT"), "border-right", False), g, dr("X") + dr("W"), dr("Y"), dr("X") + dr("W"), dr("Y") + dr("H"), R, rotation)

                PaintOneBorder(GetAttribute(dr("ELT"), "border-bottom", False), g, dr("X"), dr("Y") + dr("H"), dr("X") + dr("W"), dr("Y") + dr("H"), R, rotation)

            Case "ellipse"

                Dim L() As String = GetAttribute(dr("ELT"), "border-left", False).Split(";"c)

                If L.Length = 3 Then
                    If L(0).ToLower <> "none" Then
                        Dim Pen As New Pen(GetColor(L(2), Color.Black), L(1)) With {.DashStyle = Me.GetDashStyle(L(0))}
                        R.Offset(Hardx, Hardy)
                        RotationGraphic(g, rotation, R)
                        g.DrawEllipse(Pen, R)
                        g.ResetTransform()

                    End If

                End If

        End Select

    End Sub

    Private Function GetDashStyle(ByVal S As String) As DashStyle

        Select Case S.ToLower
            Case "dash"
                Return Drawing2D.DashStyle.Dash
            Case "dashdot"
                Return Drawing2D.DashStyle.DashDot
            Case "dashdotdot"
                Return Drawing2D.DashStyle.DashDotDot
            Case "dot"
                Return Drawing2D.DashStyle.Dot
            Case Else
                Return Drawing2D.DashStyle.Solid
        End Select

    End Function

    ''' <summary>
    ''' Prop has the form style;width;color, e.g. "dash;2;Red". "none" or a different number of
    ''' parts draws nothing, and the endpoints are rotated about r before drawing.
    ''' </summary>
    Private Sub PaintOneBorder(ByVal Prop As String, ByVal g As Graphics, ByVal x As Decimal, ByVal y As Decimal, ByVal x1 As Decimal, ByVal y1 As Decimal, ByVal r As RectangleF, ByVal angle As Decimal)

        If Prop = "" Then Exit Sub

        Dim S() As String = Prop.Split(";"c)

        If S.Length = 3 Then
            If S(0).ToLower <> "none" Then
                Dim Pen As New Pen(GetColor(S(2), Color.Black), S(1)) With {.DashStyle = Me.GetDashStyle(S(0))}
                Dim XY_HasRotation1 As PointF = GetxyFromRotation(r, x, y, angle)
                Dim XY_HasRotation2 As PointF = GetxyFromRotation(r, x1, y1, angle)
                g.DrawLine(Pen, XY_HasRotation1.X + Hardx, XY_HasRotation1.Y + Hardy, XY_HasRotation2.X + Hardx, XY_HasRotation2.Y + Hardy)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Right maps to Far and bottom to Far; anything else is Near.
    ''' </summary>
    Public Sub SetCellAlignment(ByVal Elt As Xml.XmlElement, ByVal StFormat As StringFormat)

        Select Case Elt.GetAttribute("text-align").ToLower
            Case "center"
                StFormat.Alignment = StringAlignment.Center
            Case "right"
                StFormat.Alignment = StringAlignment.Far
            Case Else
                StFormat.Alignment = StringAlignment.Near
        End Select

        Select Case Elt.GetAttribute("vertical-align").ToLower
            Case "middle"
                StFormat.LineAlignment = StringAlignment.Center
            Case "bottom"
                StFormat.LineAlignment = StringAlignment.Far
            Case Else
                StFormat.LineAlignment = StringAlignment.Near
        End Select

    End Sub

    ''' <summary>
    ''' The fill is rotated like the content and is an ellipse or a plain rectangle; an unknown
    ''' forme fills nothing.
    ''' </summary>
    Private Sub DrawForme(ByVal Elt As Xml.XmlElement, ByVal g As Graphics, ByVal r As RectangleF, ByVal c As Color, ByVal rotation As Decimal)

        RotationGraphic(g, rotation, r)

        Select Case GetAttribute(Elt, "forme", False)

            Case ""

                g.FillRectangle(New SolidBrush(c), r)

            Case "ellipse"

                g.FillEllipse(New SolidBrush(c), r)

        End Select

        g.ResetTransform()

    End Sub

    Public Sub SendMail()
        If _DrParam Is Nothing Then Exit Sub

        ' The PDF name comes from PDFNAME, or "export.pdf" when that is empty; associated
        ' documents are appended after it.
        Dim FilesAttach() As String = {GetFilename(GlobalFunctions.IsNull(_DrParam("PDFNAME"), "export.pdf"))}
        FilesAttach = GetFilesAssociatesDocs(FilesAttach, _DrParam)

        ' The trace query is suppressed while the PDF is produced for the mail.
        _StopTrace = True
        Me.Print(FilesAttach(0), False, True)
        _StopTrace = False

        GlobalFunctions.SendMail(_Pold, GlobalFunctions.IsNull(_DrParam("EMAIL"), ""), GlobalFunctions.IsNull(_DrParam("SUBJECT"), ""), GlobalFunctions.IsNull(_DrParam("BODY"), ""), FilesAttach, GlobalFunctions.IsNull(_DrParam("CC"), ""), GlobalFunctions.IsNull(_DrParam("CCI"), ""), False)

    End Sub

    Public Function GetFilename(ByVal Filename As String) As String

        If Filename = "" Then Filename = Application.StartupPath & "\Document.PDF"
        ' The first two characters (such as a drive "C:") are kept, and characters not allowed in
        ' file names are replaced by "-" in the rest. For example, "Report 1/2" becomes
        ' "<startup>\Temp\Report 1-2.PDF".
        Dim A As String = Filename.Substring(0, 2)
        Filename = A & Filename.Substring(2).Replace("/", "-").Replace(Chr(34), "-").Replace(":", "-").Replace("*", "-").Replace("?", "-").Replace("<", "-").Replace(">", "-").Replace("|", "-")
        If Not Filename.Contains("\") Then
            Filename = Application.StartupPath & "\Temp\" & Filename
        End If


        If Not Filename.ToLower.EndsWith(".pdf") Then
            Filename &= ".PDF"
        End If

        Return Filename

    End Function

    ''' <summary>
    ''' DOC holds either an existing file path or a query. Each first-column result is a path or a
    ''' wildcard pattern expanded in its folder, and every file is appended to the array passed in.
    ''' </summary>
    Public Function GetFilesAssociatesDocs(ByRef I As String(), ByVal Dr As DataRow) As String()

        If Not Dr.Table.Columns.Contains("DOC") Then
            Return I
        Else
            If IsNull(Dr("DOC"), "") = "" Then Return I
        End If


        Try

            If File.Exists(Dr("DOC")) Then
                ReDim Preserve I(I.Length)
                I(I.Length - 1) = Dr("DOC")
            Else
                Dim Req As String = Dr("DOC")
                Dim dt As DataTable = _Pold.GetDataQuery(Req, False, False, Nothing)

                If Not dt Is Nothing Then
                    For k As Integer = 0 To dt.Rows.Count - 1
                        If dt.Rows(k).Item(0).ToString.Contains("*") Then
                            Dim Rep As String = dt.Rows(k).Item(0).ToString.Substring(0, dt.Rows(k).Item(0).ToString.LastIndexOf("\"))
                            If Directory.Exists(Rep) Then
                                For Each s As String In Directory.GetFiles(Rep, dt.Rows(k).Item(0).ToString.Substring(dt.Rows(k).Item(0).ToString.LastIndexOf("\") + 1))
                                    ReDim Preserve I(I.Length)
                                    I(I.Length - 1) = s
                                Next s
                            End If
                        Else
                            ReDim Preserve I(I.Length)
                            I(I.Length - 1) = dt.Rows(k).Item(0).ToString
                        End If
                    Next
                End If

            End If
        Catch ex As Exception
            WriteErrorInEventLog(_Pold, "PolyReport_FilesAssociates" & ex.Message)
        End Try

        Return I

    End Function

    ''' <summary>
    ''' One open group in Lrg: its report, its XML element and its group object.
    ''' </summary>
    Private Structure RepeatGroup
        Public Pr As PolyReport
        Public Elt As Xml.XmlElement
        Public Gr As PolyReportGroup
    End Structure


    ''' <summary>
    ''' The XML definition of the main report; PolyReports must already hold it at index 0.
    ''' </summary>
    Public ReadOnly Property Doc As Xml.XmlDocument
        Get
            Return PolyReports(0).Doc
        End Get
    End Property


End Class
