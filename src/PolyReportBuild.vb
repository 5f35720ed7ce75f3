Imports System.IO.Ports
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Security.Cryptography

Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.XPath


Partial Public Class PolyReportBuild
    Inherits UserControl

    ''' <summary>
    ''' Data and parameter source for the report; when the constructor receives Nothing it stops
    ''' after setting the fonts, so no layout is built.
    ''' </summary>
    Dim Pold As PolyData
    Dim QrCodeString As String  'Chaine utilisée pour générer le code bar Qr Code Json

    Dim Ecr As New PolyReportScreen

    Public CellDefaultFont As String = "Arial Narrow"
    Public CellDefaultFontSize As Single = 12

    ''' <summary>
    ''' Print document whose PrinterSettings are filled by SetPrinterParams from the printer name
    ''' and serialized settings held in _DrParam.
    ''' </summary>
    Friend WithEvents PDoc As New Printing.PrintDocument
    Friend WithEvents RTB As New PolyReportRTB

    ''' <summary>
    ''' Row with IMP (printer name) and PRINTER_SETTINGS (serialized settings bytes) columns;
    ''' SetPrinterParams overwrites both, and does nothing at all when this row is Nothing.
    ''' </summary>
    Public _DrParam As DataRow
    ''' <summary>
    ''' Packed per-user printer table, split on "¦" and "¶" into the GetPrintsUser table; an empty
    ''' value skips the per-user lookup.
    ''' </summary>
    Public _PrintUserParams As String
    Public _NBCopy As Integer
    Public _AssCopy As Boolean

    Friend WithEvents Vs As VScrollBar
    Friend WithEvents Hs As HScrollBar

    Dim _Create As Boolean = False
    Friend _Filter As String
    Friend _TopRecord As Integer = 0

    Dim _XmlAction As XmlElement
    Dim _ActionNumber As Short

    Dim _XmlAfterMassModification As String


    ''' <summary>
    ''' Factor applied to every size read from the report XML; AdjustPage sets it to ImpZoom before
    ''' margins and page size are computed.
    ''' </summary>
    Private _Zoom As Decimal
    Dim _Zoom2 As Decimal = 1
    Private _ZoomSave As Decimal
    Public EcrZoom As Decimal = 3.7795275591D
    Public ImpZoom As Decimal = 3.93700787401575D

    Private ReadOnly _Hrl As Short = 20
    Private ReadOnly _Vrl As Short = 20

    Dim _HeightSectionTitle As Short = 15 'Hauteur normal d'une section

    Dim _y As Decimal
    Dim MulitColumnStartY As Decimal

    ''' <summary>
    ''' Layout rows produced by the build; rows whose H is -1 are removed once the whole report has
    ''' been laid out.
    ''' </summary>
    Friend Dt As DataTable = GetPolyReportBuild()
    Dim DtWait As DataTable = GetPolyReportWaitElement()
    Dim _Ecx, _Ecy As Integer

    Dim _CreateObject As Boolean = False
    Dim SoM As New SizeOrMove
    Dim RTBP As New PolyRtbPrint

    Dim _Ps As Short = 200

    Dim _Redim As Boolean
    Dim _RedimLastFooterPage As Boolean
    Dim _RedimSectionElt As XmlElement
    Dim _RedimSectionDeport As Short
    Dim _StartIndexLB As Short

    Dim MgLeft As Decimal
    Dim MgTop As Decimal
    Dim MgTight As Decimal
    Dim MgBottom As Decimal
    Dim HeightPgFooter As Decimal
    Dim HeightPgHeader As Decimal

    Dim HDispo As Decimal  'Hauteur d'utilisation d'une page HDispo = H - MgTop - MgBottom - PgHeader - PgFooter
    Friend WDispo As Decimal
    Dim PreviousCR As List(Of DataRow)
    Dim NextCR As List(Of DataRow)
    Dim ColumnRedimDr As DataRow
    Dim ColumnRedimTable As DataRow

    Dim YSectionDragDrop As Decimal = -1


    Dim OWidth As Decimal
    Dim OHeight As Decimal

    Dim ListImg As Dictionary(Of XmlElement, Bitmap)

    Dim SectionDragDrop As XmlElement

    Friend PolyReports As New List(Of PolyReport)
    Public PrMain As PolyReport

    Dim CurrentPage As Integer
    Dim PageNumber As Integer
    Dim TotalPageCount As Integer

    Public WaitInsertObject As String


    Dim _FtBase As New Font("Arial", 10)
    Friend _Ft As New Font("Arial", 10)
    Dim _FtS As New Font("Arial", 7)
    Dim _BrB As New SolidBrush(Color.Black)
    Dim _BrBl As New SolidBrush(Color.Blue)
    Dim _BrW As New SolidBrush(Color.White)
    Dim _STFormatSection As StringFormat
    Dim _STFormatCell As StringFormat

    Friend _Undo As New Stack(Of Object)
    Friend _Redo As New Stack(Of Object)

    Dim StartPoint As Point
    Dim StartMenu As Point

    Dim ocrs() As String = {"cell", "rectangle", "subreport", "line", "image", "chart", "polygrid"}

    Friend Pinceau As XmlElement


    Dim SaveHDispo As Decimal
    Dim LimitHDispo As Decimal

    Dim ReinitPageCount As Boolean
    Dim LastMultiColumn As Boolean
    Dim OnRepeatGroup As Boolean
    Dim BuildNewPage As Boolean
    'Indique si c'est la fin de la page et si la page est vide car la section suivante est trop teill par rapport a la hauteur restande $DispoH
    Dim EmptyAccodances As Boolean
    ''' <summary>
    ''' Sections repeated on the current page; NewPage21 empties it at each page start.
    ''' </summary>
    Dim RepeatSections As New List(Of XmlElement)

    ''' <summary>
    ''' English and French spellings are both accepted, and "before and after" appears in both lists
    ''' so it triggers a line feed on each side.
    ''' </summary>
    Private ReadOnly LineFeedValuesAfter() As String = {"after", "before and after", "après", "avant et après"}
    Private ReadOnly LineFeedValuesBefore() As String = {"before", "before and after", "avant", "avant et après"}

    Dim LNettoyage As String
    Dim AnalyseOnCompletePage As Boolean
    Dim BaseValueDouble

    Dim _StopTrace As Boolean
    Dim GlobalRotation As Short

    Private Hardx As Decimal
    Private Hardy As Decimal

    Dim _StopRedraw As Boolean

    Public Event ObjectSelection(Elt As XmlElement)
    Public Event DoSaveEvent()

    Public Event OpenSubReport(Id As String)

    ''' <summary>
    ''' Fonts are resolved before the Pold check, so a control built without data still has _Ft and
    ''' _FtBase, but no string formats and no layout.
    ''' </summary>
    Sub New(Id As String, Filter As String, Pold As PolyData, _
                            Optional DrParam As DataRow = Nothing, _
                            Optional PrintUserParams As String = Nothing, _
                            Optional __XmlAction As XmlElement = Nothing, _
                            Optional __ActionNumber As Short = 0)
        MyBase.New()
        _XmlAction = __XmlAction
        _ActionNumber = __ActionNumber

        ' Without a data source the QR code text is empty instead of read from the QRCodeLink
        ' parameter.
        QrCodeString = If(Pold Is Nothing, "", Pold.GetParameter("QRCodeLink"))

        Dim Ft = GetFontFromString(If(Pold Is Nothing, "", Pold.GetParameter("Font PolyReprot par defaut")))
        If Ft Is Nothing Then
            _FtBase = New Font("Arial", 10)
        Else
            _FtBase = Ft
        End If
        ' The report's own defaultfont can later replace _Ft in SetPrinterParams; _FtBase stays as
        ' the fallback.
        _Ft = _FtBase

        If Pold Is Nothing Then Exit Sub
        Me.Pold = Pold
        _Id = Id
        _Filter = Filter
        _DrParam = DrParam
        _PrintUserParams = PrintUserParams

        _STFormatSection = New StringFormat(StringFormatFlags.LineLimit)
        _STFormatSection.LineAlignment = StringAlignment.Center
        _STFormatCell = New StringFormat(StringFormatFlags.LineLimit Or StringFormatFlags.NoClip) 'libgdiplus draws nothing of a text clipped to its rectangle on a printer page

        Me.DoubleBuffered = True
        ' The whole report is laid out here, so the control holds its pages as soon as it is
        ' constructed.
        Init()

    End Sub


    ''' <summary>
    ''' Resets pages, counters and image cache, then sizes the page and lays out the main report; an
    ''' ApplicationException from NewPage21 stops the build with the pages made so far.
    ''' </summary>
    Public Sub Init()
        Try


            PolyReports.Clear()
            Dt.Rows.Clear()
            OnRepeatGroup = False
            LastMultiColumn = False
            BuildNewPage = False

            'Pour le comptage de la page
            CurrentPage = 0
            PageNumber = 0
            TotalPageCount = 0
            ReinitPageCount = False

            PrMain = GetSr(Id, Nothing)
            AdjustPage()

            ListImg = New Dictionary(Of XmlElement, Bitmap)

            LoadDataMainReport21()

        Catch Ex As ApplicationException
            ' Clearing the re-entry flag lets a later Init call start a new page again.
            BuildNewPage = False
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: the zoom must be set before SetPrinterParams and AdjustMarge, and the control
    ''' size they set is what the usable area is computed from.
    ''' </summary>
    Public Sub AdjustPage()

        _Zoom = ImpZoom
        SetPrinterParams()
        AdjustMarge()

        HeightPgHeader = 0
        HeightPgFooter = 0
        ' Heights of every pageheader anywhere in the document are summed, not only the top-level
        ' ones.
        For Each h In Doc.SelectNodes("descendant::pageheader")
            HeightPgHeader += CDec(GetAttribute(h, "height", True)) * _Zoom
        Next

        For Each f In Doc.SelectNodes("descendant::pagefooter")
            HeightPgFooter += CDec(GetAttribute(f, "height", True)) * _Zoom
        Next


        WDispo = Me.Width - MgLeft - MgTight
        ' Example: page height 297, top and bottom margins 10, header 20, footer 15 give HDispo =
        ' 242 * _Zoom and LimitHDispo = (10 + 20 + 242) * _Zoom, the y where the footer area
        ' begins.
        HDispo = Me.Height - MgTop - MgBottom - HeightPgFooter - HeightPgHeader
        LimitHDispo = MgTop + HeightPgHeader + HDispo
        ' Remembers the size the usable area was computed for.
        OWidth = Me.Width
        OHeight = Me.Height
    End Sub

    ''' <summary>
    ''' Converts the margins and page size from the report XML into zoomed units; Width and Height
    ''' are integer properties, so the zoomed page size is rounded.
    ''' </summary>
    Public Sub AdjustMarge()

        Dim ElMarge As XmlElement
        ElMarge = Doc.SelectSingleNode("polyreport/params/printersetting/marge")

        MgLeft = (GetAttribute(ElMarge, "left", True)) * _Zoom
        MgTop = (GetAttribute(ElMarge, "top", True)) * _Zoom
        MgTight = (GetAttribute(ElMarge, "right", True)) * _Zoom
        MgBottom = (GetAttribute(ElMarge, "bottom", True)) * _Zoom

        ElMarge = Doc.SelectSingleNode("polyreport/params/printersetting/page")
        If ElMarge IsNot Nothing Then
            Me.Width = GetAttribute(ElMarge, "width", True) * _Zoom
            Me.Height = GetAttribute(ElMarge, "height", True) * _Zoom
        Else
            ' Used when the report has no page element.
            Me.Width = 210 * _Zoom
            Me.Height = 297 * _Zoom
        End If

    End Sub

    ''' <summary>
    ''' Chooses the printer in order: a single matching per-user entry whose printer exists, then
    ''' _DrParam's own values if settings are stored and the printer exists, then the report XML,
    ''' then the default printer; finally applies any serialized settings to PDoc.
    ''' </summary>
    Public Sub SetPrinterParams()


        If _DrParam Is Nothing Then Exit Sub
        If Not Doc.SelectSingleNode("polyreport/params") Is Nothing Then
            Dim Ft = GetFontFromString(CType(Doc.SelectSingleNode("polyreport/params"), XmlElement).GetAttribute("defaultfont"))
            If Not Ft Is Nothing Then
                _Ft = Ft
            Else
                _Ft = _FtBase
            End If
        End If

        'Vérifie si l'utilisateur à un param imp spécial
        'Recupération de la donnée XML 
        If _PrintUserParams <> "" Then
            Dim DtPrintParams As DataTable = GetPrintsUser()
            GlobalFunctions.LoadDatatableWithStringValue(DtPrintParams, _PrintUserParams, "¦", "¶")
            ' Doubling single quotes keeps a user name containing a quote from breaking the Select
            ' filter.
            Dim Drs As DataRow() = DtPrintParams.Select("UTILISATEUR = '" & Pold.User.Replace("'", "''") & "'")

            ' Zero or several rows for the user fall through to the normal choice.
            If Drs.Length = 1 Then
                Try
                    If GlobalFunctions.PrinterIsExists(Drs(0).Item("IMP")) Then
                        _DrParam("IMP") = Drs(0).Item("IMP")
                        _DrParam("PRINTER_SETTINGS") = Drs(0).Item("PRINTER_SETTINGS")
                        ' Jumps into the branch that keeps _DrParam as is, skipping the report XML
                        ' values.
                        GoTo LEND
                    End If
                Catch
                End Try
            Else

            End If
        Else
        End If

        If Not IsDBNull(_DrParam("PRINTER_SETTINGS")) And IsNull(_DrParam("IMP"), "") <> "" AndAlso PrinterIsExists(_DrParam("IMP")) Then
LEND:
        Else
            ' Printer name and settings stored in the report itself replace _DrParam when the
            ' earlier checks fail.
            Dim e As XmlElement = Doc.SelectSingleNode("polyreport/params/printersetting/printername")
            If Not e Is Nothing Then
                If e.InnerXml <> "" Then
                    _DrParam("IMP") = e.InnerXml
                End If
            End If

            e = Doc.SelectSingleNode("polyreport/params/printersetting/printerconfig")
            If Not e Is Nothing Then
                If e.InnerXml <> "" Then
                    Try
                        _DrParam("PRINTER_SETTINGS") = GlobalFunctions.GetBytesFromBytesString(e.InnerXml)
                    Catch
                        ' Unreadable settings text leaves only the printer name in effect.
                        _DrParam("PRINTER_SETTINGS") = DBNull.Value
                    End Try

                End If
            End If

        End If

        ' Whatever was chosen, a printer that does not exist is replaced by the default one with
        ' no stored settings.
        If Not PrinterIsExists(IsNull(_DrParam("IMP"), "")) Then
            _DrParam("IMP") = GetDefaultPrinter()
            _DrParam("PRINTER_SETTINGS") = DBNull.Value
        End If

        Try
            PDoc.PrinterSettings.PrinterName = _DrParam("IMP")
        Catch ex As Exception
            PDoc.PrinterSettings.PrinterName = GetDefaultPrinter()
        End Try

        ' Settings are deserialized through PolyPrinterSettingBinder; on any failure PDoc keeps
        ' only the printer name set above.
        If Not IsDBNull(_DrParam("PRINTER_SETTINGS")) Then
            Try

                Dim bf As Byte() = _DrParam("PRINTER_SETTINGS")
                Dim ms As New System.IO.MemoryStream(bf)
                Dim bff As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter() With {.Binder = New PolyPrinterSettingBinder}
                Dim ps1 As PolyPrinterSetting
                ps1 = bff.Deserialize(ms)
                PDoc.PrinterSettings = ps1.GetPrinterSettings
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Builds all pages: loads data with the filter, lays out rows, closes the last page with its
    ''' footer, fills in total page counts once they are known, then drops hidden rows.
    ''' </summary>
    Private Sub LoadDataMainReport21()
        If PrMain Is Nothing Then Exit Sub

        PrMain.LoadData(_Filter)
        LoadDataWithPR21(PrMain)

        AddPageFooter21("")
        PrintBottomPage21()

        ReplaceTotalPageCount()

        'Suppression de toutes les lignes qui ne sont pas à imprimer (visibles)
        Dim DrsH = Dt.Select("H = -1")
        ' Walking backwards keeps earlier indexes valid while rows are removed.
        For i As Integer = DrsH.Length - 1 To 0 Step -1
            DrsH(i).Table.Rows.Remove(DrsH(i))
        Next

        ' Display starts on the first page.
        CurrentPage = 1
    End Sub

    ''' <summary>
    ''' For each data row: closes groups ended by the row, opens new ones, applies page breaks
    ''' before and after, and lays out the details sections in one or several columns.
    ''' </summary>
    Private Sub LoadDataWithPR21(Pr As PolyReport)
        If Pr.Datas Is Nothing Then Exit Sub

        If Not GroupesIsExists(Pr) Then Exit Sub

        Dim i As Integer

        For i = 0 To Pr.Datas.Rows.Count - 1

            Pr.DrPrint = Pr.Datas.Rows(i)

            ' Only the main report opens the first page; a subreport is laid out on a page already
            ' started.
            If Pr Is PrMain AndAlso i = 0 Then
                NewPage21("")
            End If

            ' Groups are closed before the new row opens its own; the final CloseGroup after the
            ' loop uses the row count to close the rest.
            If i > 0 Then CloseGroup(Pr, i)

            OpenGroup(Pr)

            'PageBreakInQuery détecte si il ya une expression qui impose un saut de page avant l'element
            'Le numéro de page doit être vidé dès que 1 element est à imprimer.
            'Vidage du numéro de page dans les modules imprimables elt.LoadData

            Dim Details As XmlElement = Pr.Doc.SelectSingleNode("//details")
            PageBreakInQuery(Pr.DrPrint, PageBreakType.Before, Details)

            If Not Details Is Nothing _
                And Not ElementIsHidden21(Details, Pr, Pr.DrPrint) Then

                SetPrintY(Details)
                PageBreakInElt(Details, PageBreakType.Before)

                'Gestion des multi colonnes
                Dim ColumnWidth As Decimal = CDec(GetAttribute(Details, "columnwidth", True))
                'Size For evry column 
                If ColumnWidth = 0 Then
                    LastMultiColumn = True
                    For Each elt As XmlElement In Details
                        LoadSection21(elt, Pr, 0)
                    Next
                Else
                    Dim StartLine = _y
                    ' Example: WDispo = 190 * _Zoom and columnwidth 60 give Floor(190 / 60) = 3
                    ' columns at offsets 0, 60 and 120 times _Zoom; a column wider than the space
                    ' gives 0 columns, and no details are laid out for that row.
                    Dim nbColumn = CShort(Math.Floor(If(Pr Is PrMain, WDispo, Pr.Width * _Zoom) / (ColumnWidth * _Zoom)))

                    For c As Short = 1 To nbColumn
                        ' Every column of a line starts at the same y.
                        _y = StartLine
                        LastMultiColumn = (c = nbColumn)

                        For Each elt As XmlElement In Details
                            LoadSection21(elt, Pr, (ColumnWidth * (c - 1)) * _Zoom)
                        Next

                        ' The last data row ends the line early, leaving the remaining columns
                        ' empty.
                        If i = Pr.Datas.Rows.Count - 1 Then
                            Exit For
                        Else
                            If c < nbColumn Then
                                ' Advancing the shared loop index makes each column take the next
                                ' row, so one pass consumes nbColumn rows; the after-breaks then
                                ' see only the last of them.
                                i += 1
                                Pr.DrPrint = Pr.Datas.Rows(i)
                            End If
                        End If
                    Next
                End If

                PageBreakInElt(Details, PageBreakType.After)
            End If

            PageBreakInQuery(Pr.DrPrint, PageBreakType.After, Details)

        Next

        CloseGroup(Pr, Pr.Datas.Rows.Count)

        ReplaceCalc(Pr)

    End Sub

    ''' <summary>
    ''' Closes the current page with its footer, moves y back to the top margin, advances all three
    ''' page counters and loads the page headers; a call made while a page is still being started
    ''' throws.
    ''' </summary>
    Private Sub NewPage21(Optional OnCompletePage As String = "")

        If BuildNewPage Then Throw New ApplicationException("Polyreport_Error")

        BuildNewPage = True

        RepeatSections.Clear()
        ' No footer before the very first page.
        If CurrentPage >= 1 Then AddPageFooter21(OnCompletePage)

        _y = MgTop
        CurrentPage += 1
        PageNumber += 1
        TotalPageCount += 1

        MulitColumnStartY = _y

        ' A keep position holds on its own page only.
        For Each Pr In PolyReports
            ' Stored print positions from the previous page are dropped in every loaded report.
            For Each E As XmlElement In Pr.Doc.SelectNodes("//*[@printy]")
                E.RemoveAttribute("printy")
            Next
        Next

        ' The page after a complete page is a normal one.
        If {"", "B2", "B4"}.Contains(OnCompletePage) Or OnCompletePage Like "A*" Then
            ' Page headers are laid out with the first loaded report, at column offset 0.
            For Each section As XmlElement In Doc.SelectNodes("polyreport/pageheader")
                LoadSection21(section, PolyReports(0), 0)
            Next
        End If

        BuildNewPage = False
    End Sub


End Class
