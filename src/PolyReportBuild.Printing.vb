' Lays out and draws the pages of a report described by XML, from a table `Dt` whose rows hold an
' element (`ELT`), its page, position, size, colours, font and resolved value. Layout helpers fill
' and adjust that table: aggregate formulas, group filters, the total page count, formats, hidden
' tests, duplicate suppression and the stored `printy` positions used for keep-together and
' repeated sections. `PaintAllObjects` draws the rows of `CurrentPage` and is shared by the
' on-screen `Paint` handler and the `PDoc` print handlers. `Print` sets up the printer, PDF file
' or FTP target and the copy count, forces zoom 1, and lets `PrintPage` walk `CurrentPage` until
' the last page in `Dt`. Afterwards it restores the zoom.
Imports System.Configuration.Install.InstallContext
Imports System.Drawing.Printing
Imports System.Net
Imports System.Xml
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO

Partial Public Class PolyReportBuild
    Inherits UserControl

#Region "Properties & Members"
    Public Property Id As String

    ''' <summary>
    ''' Le document du rapport principal
    ''' </summary>
    Public ReadOnly Property Doc As XmlDocument
        Get
            ' The first entry of `PolyReports` is the main report, because `GetSr` only ever
            ' appends sub-reports after it.
            Return PolyReports(0).Doc
        End Get
    End Property

#End Region

#Region "Misc functions"
    Public Function GetImageFromElement(Elt As XmlElement, Pr As PolyReport) As Image
        ' Only `image` elements with some content produce an image. `Or` evaluates both sides
        ' here.
        If Elt.Name <> "image" Or Elt.InnerXml = "" Then Return Nothing
        Try
            Dim Img As Bitmap = Nothing
            ' Content whose first two characters are numeric is read as an encoded byte string;
            ' anything else is read as a field reference or a file path.
            If IsNumeric(Elt.InnerXml.Substring(0, 2)) Then
                ' Decoded images are cached in `ListImg` by element reference, so each element's
                ' byte string is decoded only once across pages.
                For Each kvp In ListImg
                    If kvp.Key Is Elt Then Img = kvp.Value : Exit For
                Next
                If Img Is Nothing Then
                    Img = GetImageFromBytes(GetBytesFromBytesString(Elt.InnerXml))
                    ListImg.Add(Elt, Img)
                End If
            Else
                ' `{Photo}` becomes `Photo`. A byte-array column with a value is decoded directly.
                ' Otherwise the content is resolved through `ReplaceAccodanceReport21` against the
                ' current print row and loaded as a file path.
                Dim FieldName As String = Elt.InnerXml.Replace("{", "").Replace("}", "")
                ' champ
                If Pr.DrPrint.Table.Columns.Contains(FieldName) Then
                    If Pr.DrPrint.Table.Columns(FieldName).DataType Is GetType(Byte()) And Not IsDBNull(Pr.DrPrint(FieldName)) Then
                        Img = GetImageFromBytes(Pr.DrPrint(FieldName))
                    Else
                        Img = GetImageFromFile(ReplaceAccodanceReport21(Elt, Elt.InnerXml, Pr, Pr.DrPrint, True, False, False))
                    End If
                Else
                    Img = GetImageFromFile(ReplaceAccodanceReport21(Elt, Elt.InnerXml, Pr, Pr.DrPrint, True, False, False))
                End If
            End If
            ' `backcolor` names the colour made transparent in the bitmap, with black as the
            ' fallback. Any exception in this method ends with Nothing being returned.
            If Elt.GetAttribute("backcolor") <> "" Then
                Img.MakeTransparent(GetColor(Elt.GetAttribute("backcolor"), Color.Black))
            End If
            Return Img
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
        Return Nothing
    End Function

    Private Function GetImageFromFile(Filename As String) As Bitmap
        ' A missing file gives Nothing, which `GetImageFromElement` passes on.
        If File.Exists(Filename) Then
            Return New Bitmap(Filename)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the request URL from the `QrCodeString` template and fetches the image through
    ''' `GetImageFromApi`.
    ''' </summary>
    Private Function GetQrCode(Data As String, w As Short, h As Short) As Image
        Dim url As String = ""
        Try
            ' Either an empty value or no configured template means no QR code is drawn. Any
            ' exception also gives Nothing.
            If Data = "" Then Return Nothing
            If QrCodeString = "" Then Return Nothing
            ' The placeholders are filled in from the given width, height and URL-encoded text.
            ' For example, `A B` becomes `A+B`.
            url = QrCodeString.Replace("{width}", w.ToString()).Replace("{height}", h.ToString()).Replace("{text}", WebUtility.UrlEncode(Data))

            Return GetImageFromApi(url)
        Catch
        End Try
        Return Nothing
    End Function

    Private Sub PolyReportBuild_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Empties the layout table and every report's data so nothing remains after the control is
        ' disposed. Errors here are ignored.
        Try
            ' RESET
            Dt.Rows.Clear()

            For Each Pr In PolyReports
                If Not Pr.Datas Is Nothing Then Pr.Datas.Rows.Clear()
                Pr = Nothing
            Next
            PolyReports.Clear()
        Catch : End Try
    End Sub


    ''' <summary>
    ''' Remplace les formules calculées
    ''' </summary>
    Private Sub ReplaceCalc(Pr As PolyReport)
        ' Scans every layout row and replaces aggregate formulas with their computed value. Spaces
        ' are removed and case is ignored only for the test; the parsing below reads the stored
        ' text.
        For Each dr As DataRow In Dt.Rows
            Dim val As String = IsNull(dr("VALUE"), "").ToString().Replace(" ", "").ToLower
            If val.StartsWith("=sum") Or val.StartsWith("=avg") Or val.StartsWith("=min") Or val.StartsWith("=max") Or val.StartsWith("=count") Then
                Dim Format As String = DirectCast(dr("ELT"), XmlElement).GetAttribute("format")
                ' The function name is the text between `=` and `(`. For `=Sum({Qty})` that gives
                ' `sum`. Character 6 onward is `Qty})`, which is cut at `}` to give `Qty`.
                Dim sign As String = dr("VALUE").ToString().Substring(1, dr("VALUE").IndexOf("(") - 1).ToLower
                Dim fieldname As String = dr("VALUE").ToString().Substring(6)
                If fieldname.Contains("}") Then
                    fieldname = fieldname.Substring(0, fieldname.IndexOf("}"))
                    ' The group whose field sets the default number format is the element's
                    ' great-grandparent.
                    Dim GrFieldName As String = DirectCast(DirectCast(dr("ELT"), XmlElement).ParentNode.ParentNode.ParentNode, XmlElement).GetAttribute("fieldname")
                    ' `min` and `max` start from large sentinels so that the first row replaces
                    ' them. `sum`, `avg` and `count` start from 0.
                    Dim Value As Decimal = If(sign = "min", 99999999999, If(sign = "max", -999999999999, 0))
                    Dim Drr As DataRow = CType(dr("DR"), DataRow)
                    ' Only data rows sharing the group values of the row that produced this
                    ' element are aggregated. With no matching rows, the result is 0.
                    Dim Rows As DataRow() = Drr.Table.Select(GetFilterOperation(dr("ELT"), Drr))
                    If Rows.Length > 0 Then
                        If sign = "count" Then
                            Value = Rows.Length
                        Else
                            For Each row As DataRow In Rows
                                ' Rows lacking the column are skipped, and nulls count as 0. `avg`
                                ' still divides by the full row count, so ten rows totalling 50
                                ' give 5.
                                If (row.Table.Columns.Contains(fieldname)) Then
                                    Dim tmpval As Decimal = IsNull(row(fieldname), 0)
                                    If sign = "sum" OrElse sign = "avg" Then
                                        Value += tmpval
                                    ElseIf sign = "min" Then
                                        Value = If(tmpval < Value, tmpval, Value)
                                    ElseIf sign = "max" Then
                                        Value = If(tmpval > Value, tmpval, Value)
                                    End If
                                End If
                            Next
                            If sign = "avg" Then Value = Value / Rows.Length
                        End If
                    Else
                        Value = 0
                    End If
                    If Format = "" Then Format = GetStandardFormatDecimal(dr("DR").Table, GrFieldName)
                    dr("VALUE") = Value.ToString(Format)
                    ' A zero result is blanked if the main report, this report or the element
                    ' itself asks for zeros to be hidden.
                    If PrMain.ZeroNoVisible Or Pr.ZeroNoVisible Or GetAttribute(dr("ELT"), "zeronovisible", False) = "true" Then
                        If Value = 0 Then dr("VALUE") = ""
                    End If
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Retourne True si le  groupe est modifié par rapport au Value dans Datas
    ''' </summary>
    Private Function GetGroupValueChanged(Pr As PolyReport, z As Short)
        ' Joins the stored values of groups `z` down to 0 and the current print row's values for
        ' the same fields, both lower-cased and separated by `Ð`. A change in any enclosing group
        ' therefore counts as a change.
        Dim val As String = ""
        Dim current As String = ""
        Dim Gr As PolyReportGroup
        For j As Short = z To 0 Step -1
            Gr = Pr.Groups(j)
            val &= IsNull(Gr.CurrentValue, "").ToString().ToLower & "Ð"
            current &= IsNull(Pr.DrPrint(Gr.FieldName), "").ToString().ToLower & "Ð"
        Next
        Return val <> current
    End Function

    Private Function GetFilterOperation(Elt As XmlElement, Dr As DataRow) As String
        ' Builds a `DataTable.Select` filter from every `group` ancestor of the element whose
        ' field exists in the row's table.
        Dim SCondition As String = ""
        While Elt.Name <> "polyreport"
            Elt = Elt.ParentNode
            If Elt.Name = "group" Then
                If Dr.Table.Columns.Contains(Elt.GetAttribute("fieldname")) Then
                    Dim co As DataColumn = Dr.Table.Columns(Elt.GetAttribute("fieldname"))
                    Dim value As String = IsNull(Dr(Elt.GetAttribute("fieldname")), "").ToString.Replace("'", "''")
                    ' Numeric columns compare against the value with `,` turned into `.`, and an
                    ' empty value is treated as 0. For example, 3,5 gives `ISNULL([Qty],0)=3.5`.
                    If ColumnIsNumeric(co) Then
                        SCondition &= "ISNULL([" & Elt.GetAttribute("fieldname") & "],0)=" & If(value = "", "0", value.Replace(",", ".")) & " AND "
                    Else
                        ' Text values have quotes doubled. For example, `O'Neil` gives
                        ' `ISNULL([Name],'')='O''Neil'`.
                        SCondition &= "ISNULL([" & Elt.GetAttribute("fieldname") & "],'')='" & Dr(Elt.GetAttribute("fieldname")).ToString.Replace("'", "''") & "' AND "
                    End If
                End If
            End If
        End While
        ' Conditions are joined with `AND` and the trailing separator is cut. With no group
        ' ancestor the filter is empty, so `Select` returns every row.
        If SCondition.EndsWith(" AND ") Then SCondition = SCondition.Substring(0, SCondition.Length - 5)
        Return SCondition
    End Function

    ''' <summary>
    ''' Positionne la variable qui inscrit dans l'attribut printy de l'element de rapport
    ''' </summary>
    Private Sub SetPrintY(Elt As XmlElement)
        If Elt Is Nothing Then Exit Sub
        ' Stores the current vertical position truncated to three decimals, for example 12.34567
        ' becomes 12.345. `GetyKeepUnit` reads it back later.
        Elt.SetAttribute("printy", Math.Floor(_y * 1000) / 1000)
    End Sub

    ''' <summary>
    ''' Retourne True si la section fait partie de la page de bas
    ''' </summary>
    Private Function GetPrintBottom(Elt As XmlElement) As Boolean
        ' A section is kept at the bottom of the page if it or its direct parent has
        ' `printbottompage` set to true.
        If GetAttribute(Elt, "printbottompage", False) = "true" Then Return True
        If GetAttribute(Elt.ParentNode, "printbottompage", False) = "true" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Retourne le SR ou le crée
    ''' </summary>
    Private Function GetSr(Id As String, Elt As XmlElement) As PolyReport
        ' Sub-reports are matched by reference to their XML element, so each element gets one
        ' `PolyReport`. A new one inherits `Pold` and the current font size.
        For Each Sr In PolyReports
            If Sr.EltSr Is Elt Then Return Sr
        Next
        PolyReports.Add(New PolyReport(Id, Elt, Me.Pold, _Ft.Size))
        Return PolyReports(PolyReports.Count - 1)
    End Function

    ''' <summary>
    ''' Recupere la derniere position de l'element en cours, ou la position de la section les contenant si l'attribut keep<... est présent
    ''' </summary>
    Private Function GetyKeepUnit(Elt As XmlElement, Pr As PolyReport) As Decimal
        ' Walks up to the root. Each `keepunit` ancestor overwrites `ykeep`, so the outermost one
        ' wins.
        Dim ykeep As Decimal = 0
        While Elt.Name <> "polyreport"
            If Elt.GetAttribute("keepunit") = "true" Then
                ' For `headers`, `details` and `footers` the position comes from the first child,
                ' which carries the `printy` set by `SetPrintY`.
                If {"headers", "details", "footers"}.Contains(Elt.Name) And Not Elt.FirstChild Is Nothing Then
                    ykeep = GetAttribute(DirectCast(Elt.FirstChild, XmlElement), "printy", True)
                Else
                    ykeep = GetAttribute(Elt, "printy", True)
                End If
            End If
            Elt = Elt.ParentNode
        End While
        If Not Pr.EltParentReport Is Nothing Then
            ' Inside a sub-report, a positive keep position from the parent report's chain
            ' replaces the local one. It is converted to `Int16` here.
            Dim IntParent As Int16 = GetyKeepUnit(Pr.EltParentReport, Pr.ParentReport)
            If IntParent > 0 Then ykeep = IntParent
        End If
        Return ykeep
    End Function

    Private Function SectionIsRepeatOnEachPage(Elt As XmlElement, Pr As PolyReport) As Boolean
        ' A section repeats if any ancestor up to the root, or any ancestor in a parent report's
        ' chain, has `repeatoneachpage` set to true.
        While Elt.Name <> "polyreport"
            If GetAttribute(Elt, "repeatoneachpage", False) = "true" Then
                Return True
            End If
            Elt = Elt.ParentNode
        End While
        If Not Pr.EltParentReport Is Nothing Then Return SectionIsRepeatOnEachPage(Pr.EltParentReport, Pr.ParentReport)
        Return False
    End Function

    Private Sub ReplaceTotalPageCount()
        ' Runs after layout, when `TotalPageCount` is known. Only the first occurrence of the
        ' marker in each string value is replaced.
        For i = Dt.Rows.Count - 1 To 0 Step -1
            If Dt.Rows(i)("VALUE").GetType Is GetType(String) Then
                Dim Value As String = Dt.Rows(i)("VALUE")
                Dim Index As Integer
                If Value.StartsWith("{\rtf1") Then
                    ' In RTF text the braces are escaped, so the marker appears as
                    ' `\{totalpagecount\}`. `Index - 1` drops the leading backslash, and the 17
                    ' characters skipped cover the rest of the marker.
                    Index = Value.IndexOf("{totalpagecount\}", StringComparison.CurrentCultureIgnoreCase)
                    If Index > 0 Then Dt.Rows(i)("VALUE") = Value.Substring(0, Index - 1) & TotalPageCount.ToString() & Value.Substring(Index + 17)
                Else
                    Index = Value.IndexOf("{totalpagecount}", StringComparison.CurrentCultureIgnoreCase)
                    ' In plain text the 16-character marker is replaced directly. For example,
                    ' `Page 2/{totalpagecount}` with 5 pages becomes `Page 2/5`.
                    If Index >= 0 Then Dt.Rows(i)("VALUE") = Value.Substring(0, Index) & TotalPageCount.ToString() & Value.Substring(Index + 16)
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' MAJ Format 
    ''' </summary>
    Private Function SetFormat(Field As String, Value As String, Format As String, PR As PolyReport) As String
        Try
            ' A data column named `__format__` plus the field name gives a per-row format that
            ' overrides the element's format.
            If PR.Datas.Columns.Contains("__format__" & Field) Then
                Format = IsNull(PR.DrPrint("__format__" & Field), Format)
            End If
            If Format = "" Then Return Value
            ' Numeric columns are formatted as Decimal and date columns as Date. Other types, or
            ' any conversion failure, return the value unchanged.
            If ColumnIsNumeric(PR.Datas.Columns(Field)) Then
                Value = CDec(Value).ToString(Format)
            ElseIf PR.Datas.Columns(Field).DataType Is GetType(Date) Then
                Value = CDate(Value).ToString(Format)
            End If
        Catch
        End Try
        Return Value
    End Function

    Private Function ElementIsHidden(Elt As XmlElement, Pr As PolyReport) As Boolean
        ' The literal words true, 1, oui and vrai hide the element, and false, 0, non and faux
        ' show it, in any case. Anything else is treated as a condition.
        Dim hidden As String = GetAttribute(Elt, "hidden", False)
        If hidden = "" Then Return False
        If {"true", "1", "oui", "vrai"}.Contains(hidden.ToLower) Then Return True
        If {"false", "0", "non", "faux"}.Contains(hidden.ToLower) Then Return False
        ' Fields in the condition are replaced from the current print row, and `GetSQLCondition`
        ' evaluates the resulting expression.
        hidden = ReplaceAccodanceReport21(Elt, hidden, Pr, Pr.DrPrint, False, True, True)
        Return GetSQLCondition(Pold, hidden)
    End Function

#End Region

#Region "Print"
    Public Sub Print(Filename As String, DialogBox As Boolean, ExportPDF As Boolean)
        ' Printing always uses zoom 1. The screen zoom is restored at the end, and also on the
        ' early exit when no PDF printer exists.
        CurrentPage = 1
        Dim Zoom As Decimal = _Zoom2
        _Zoom2 = 1
        ' garder la valeur 
        Dim oldcurrentpage As Integer = CurrentPage

        If ExportPDF Then
            If GetPrinterPDF() = "" Then _Zoom2 = Zoom : Exit Sub
            PDoc.PrinterSettings.PrinterName = GetPrinterPDF()
        Else
            SetPrinterParams()
        End If

        ' The copy count and collation only apply when more than one copy is asked for. Printers
        ' that reject these settings are left at their defaults.
        If _NBCopy > 1 Then
            Try
                PDoc.PrinterSettings.Copies = _NBCopy
                PDoc.PrinterSettings.Collate = _AssCopy
            Catch : End Try
        Else
            PDoc.PrinterSettings.Copies = 1
        End If
        If DialogBox Then
            ' The dialog edits `PDoc.PrinterSettings` directly, so the chosen page range reaches
            ' `PrintPage`.
            Dim myPD As New PrintDialog With {.AllowCurrentPage = True, .AllowPrintToFile = True, .AllowSelection = True, .AllowSomePages = True, .Document = PDoc}
            If myPD.ShowDialog() = DialogResult.OK Then
                Try
                    PDoc.Print()
                    'Reinit
                    PDoc.PrinterSettings.FromPage = 0
                    PDoc.PrinterSettings.ToPage = 0
                    Trace(IsNull(_DrParam("TRACE"), ""), Filename)
                Catch ex As Exception
                    WriteErrorInEventLog(Pold, "Erreur lors de l'impression ou export." & vbCrLf & ex.Message)
                End Try
            End If
        Else
            If Filename <> "" Then
                Try
                    Dim ListTemp() As String = Nothing
                    ' An FTP target has the form `url;user;password`. The file is first written to
                    ' the temp folder under the URL's last path segment and then uploaded.
                    If Filename.ToLower.StartsWith("ftp://") Then
                        ListTemp = Filename.Split(";")
                        Filename = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & ListTemp(0).Substring(ListTemp(0).LastIndexOf("/") + 1)
                    End If
                    ' Creates the target folder from the text before the last backslash. A file
                    ' name without a backslash therefore fails and is logged.
                    If Not Directory.Exists(Filename.Substring(0, Filename.LastIndexOf("\"))) Then Directory.CreateDirectory(Filename.Substring(0, Filename.LastIndexOf("\")))
                    PDoc.PrinterSettings.PrintFileName = Filename.Replace("\", IO.Path.DirectorySeparatorChar)
                    PDoc.PrinterSettings.PrintToFile = True
                    ' File output goes through the `Microsoft Print to PDF` printer with
                    ' `PrintToFile` set.
                    PDoc.PrinterSettings.PrinterName = "Microsoft Print to PDF"
                    PDoc.Print()
                    Trace(IsNull(_DrParam("TRACE"), ""), Filename)
                    If ListTemp IsNot Nothing Then
                        My.Computer.Network.UploadFile(Filename, ListTemp(0), ListTemp(1), ListTemp(2))
                    End If
                Catch ex As Exception
                    WriteErrorInEventLog(Pold, "Erreur lors de l'impression ou export." & vbCrLf & ex.Message)
                End Try
            Else
                Try
                    PDoc.Print()
                    Try
                        Trace(IsNull(_DrParam("TRACE"), ""), PDoc.PrinterSettings.PrintFileName)
                    Catch : End Try
                Catch ex As Exception
                    WriteErrorInEventLog(Pold, "Erreur lors de l'impression ou export." & vbCrLf & ex.Message)
                End Try
            End If
        End If
        _Zoom2 = Zoom
        CurrentPage = oldcurrentpage
    End Sub

    Public Sub Print(DrParam As DataRow, PrintUserParams As String, Copy As Short, AssCopy As Boolean)
        ' Stores the trace row, user parameters and copy settings used by `Print`, then prints to
        ' the configured printer without a dialog.
        _DrParam = DrParam
        _PrintUserParams = PrintUserParams
        _NBCopy = Copy
        _AssCopy = AssCopy
        Print("", False, False)
    End Sub

    ''' <summary>
    ''' Positionne le format de la page
    ''' </summary>
    Private Sub PDoc_QueryPageSettings(sender As Object, e As QueryPageSettingsEventArgs) Handles PDoc.QueryPageSettings
        Dim Page As XmlElement = Doc.SelectSingleNode("polyreport/params/printersetting/page")
        ' An orientation starting with `paysage` means landscape, and the page width and height
        ' are swapped. The `rotation` attribute is kept in `GlobalRotation` for `PrintPage`.
        Dim Paysage As Boolean = GetAttribute(Page, "orientation", False).ToString.ToLower Like "paysage*"
        GlobalRotation = GetAttribute(Page, "rotation", True)

        If Not Page Is Nothing Then
            ' `OWidth` and `OHeight` set the paper size in the units of `PaperSize`, which are
            ' hundredths of an inch.
            Dim Page_PapierSize As New Printing.PaperSize With {.Width = If(Paysage, OHeight, OWidth), .Height = If(Paysage, OWidth, OHeight)}
            PDoc.PrinterSettings.DefaultPageSettings.PaperSize = Page_PapierSize
            PDoc.PrinterSettings.DefaultPageSettings.Landscape = Paysage
            PDoc.PrinterSettings = PDoc.PrinterSettings.DefaultPageSettings.PrinterSettings
            e.PageSettings = PDoc.PrinterSettings.DefaultPageSettings
        End If
    End Sub

    Private Sub PDoc_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PDoc.PrintPage
        If Dt.Rows.Count = 0 Then Exit Sub
        ' The hard margins are negated so that positions measured from the paper edge land
        ' correctly in the printable area. They are reset to 0 after the page so screen painting
        ' is unaffected.
        Hardx = -e.PageSettings.HardMarginX
        Hardy = -e.PageSettings.HardMarginY
        ' Skips ahead to the first requested page. `FromPage` is 0 when no range is set.
        While CurrentPage < PDoc.PrinterSettings.FromPage
            CurrentPage += 1
        End While
        If GlobalRotation <> 0 Then
            Dim x As New Drawing2D.Matrix
            x.Scale(_Zoom2, _Zoom2)
            ' For quarter-turn rotations the drawing is shifted by half the width/height
            ' difference, so the rotated page stays inside the sheet.
            If {-270, -90, 90, 270}.Contains(GlobalRotation) Then x.Translate(-((Me.Width - Me.Height) / 2), -((Me.Height - Me.Width) / 2))
            x.RotateAt(GlobalRotation, New Point(Me.Width / 2, Me.Height / 2))
            e.Graphics.Transform = x
        End If
        PaintAllObjects(e.Graphics)
        ' The page of the last layout row is taken as the last page. A `ToPage` of 0 means no
        ' upper limit.
        If CurrentPage < Dt.Rows(Dt.Rows.Count - 1)("PAGE") Then
            CurrentPage += 1
            e.HasMorePages = CurrentPage <= If(PDoc.PrinterSettings.ToPage = 0, 999999, PDoc.PrinterSettings.ToPage)
        Else
            e.HasMorePages = False
        End If

        Hardx = 0
        Hardy = 0
        e.Graphics.ResetTransform()
        GlobalRotation = 0
    End Sub
#End Region

#Region "Graphics functionnalities"
    ''' <summary>
    ''' Rotation de la page (global ou propriété 'rotation' pour les images, labels, qrcode
    ''' </summary>
    Private Sub RotationGraphic(g As Graphics, Rotation As Decimal, R As RectangleF)
        ' Element rotation is applied around the centre of its rectangle and added to the page
        ' rotation, with the zoom scale. A rotation of 0 leaves the current transform alone.
        ' Callers reset the transform after drawing.
        If Rotation <> 0 Then
            Dim x As New Drawing2D.Matrix
            x.Scale(_Zoom2, _Zoom2)
            x.RotateAt(Rotation + GlobalRotation, New Point(R.X + R.Width / 2, R.Y + R.Height / 2))
            g.Transform = x
        End If
    End Sub

    ''' <summary>
    ''' Dessine les éléments de la page courante
    ''' </summary>
    Private Sub PaintAllObjects(g As Graphics)
        ' `PLAN DESC` draws higher plan values first, so lower values end up on top. Within a
        ' plan, rows are drawn top to bottom, then left to right.
        For Each Dr As DataRow In Dt.Select("PAGE = " & CurrentPage.ToString, "PLAN DESC, Y, X")
            Dim Elt As XmlElement = Dr("ELT")
            ' Objects are placed relative to the printable area of the page.
            Dim r As New RectangleF(Dr("X") + Hardx, Dr("Y") + Hardy, Dr("W"), Dr("H"))
            Dim Rot As Decimal = GetAttribute(Elt, "rotation", True)
            ' Zero-size rows are skipped unless they are lines, which may be purely horizontal or
            ' vertical.
            If Elt.Name <> "line" And Dr("H") <= 0 And Dr("W") <= 0 Then Continue For
            Select Case Elt.Name
                Case "group", "header", "detail", "footer", "pageheader", "pagefooter", "headers", "details", "footers"
                    g.FillRectangle(New SolidBrush(GetColor(Elt.GetAttribute("backcolor"), Color.White)), r)
                Case "cell"
                    DrawForme(Elt, g, r, Dr("BACKCOLOR"), Rot)
                    Dim rv As Object = Dr("VALUE")
                    If Not IsDBNull(rv) AndAlso rv IsNot Nothing Then
                        ' A QR cell replaces its text with an image generated at the cell size. If
                        ' no image is obtained, nothing is drawn.
                        If Elt.GetAttribute("qrcode") = "true" Then rv = GetQrCode(rv.ToString, Dr("W"), Dr("H"))
                        If TypeOf rv Is Image Then
                            RotationGraphic(g, Rot, r)
                            g.DrawImage(rv, r)
                            g.ResetTransform()
                        ElseIf rv Is Nothing Then
                        ElseIf rv.StartsWith(RTFStart) Then
                            ' RTF is printed on white when the cell background is transparent.
                            RTBP.BackColor = If(CType(Dr("BACKCOLOR"), Color) = Color.Transparent, Color.White, Dr("BACKCOLOR"))
                            RTBP.PrintRTF21(rv, g, r, False)
                        Else
                            SetCellAlignment(Elt, _STFormatCell)
                            RotationGraphic(g, Rot, r)
                            g.DrawString(rv, Dr("FONT"), New SolidBrush(Dr("FORECOLOR")), r, _STFormatCell)
                            g.ResetTransform()
                        End If
                    End If
                    PaintBorder(Dr, g, Rot)
                Case "image", "chart"
                    If TypeOf Dr("VALUE") Is Image Then
                        RotationGraphic(g, Rot, r)
                        g.DrawImage(Dr("VALUE"), r)
                        g.ResetTransform()
                    End If
                    PaintBorder(Dr, g, Rot)
                Case "line"
                    ' `r` already includes the hard margins and `PaintOneBorder` adds them again,
                    ' so they are subtracted here. The line style comes from `border-left`.
                    PaintOneBorder(GetAttribute(Elt, "border-left", False), g, r.Left - Hardx, r.Top - Hardy, r.Right - Hardx, r.Bottom - Hardy, Nothing, Rot)
                Case "rectangle", "subreport"
                    If Elt.Name = "rectangle" Then g.FillRectangle(New SolidBrush(GetColor(GetAttribute(Elt, "backcolor", False), Color.Transparent)), r)
                    PaintBorder(Dr, g, Rot)
            End Select
        Next
    End Sub

    Private Sub PaintBorder(Dr As DataRow, g As Graphics, Rotation As Decimal)
        ' The rectangle is built without hard margins because `PaintOneBorder` adds them. The
        ' ellipse case adds them itself.
        Dim R As New RectangleF(Dr("X"), Dr("Y"), Dr("W"), Dr("H"))
        Dim Elt As XmlElement = Dr("ELT")
        Select Case GetAttribute(Elt, "forme", False)
            Case ""
                PaintOneBorder(GetAttribute(Elt, "border-left", False), g, R.Left, R.Top, R.Left, R.Bottom, R, Rotation)
                PaintOneBorder(GetAttribute(Elt, "border-top", False), g, R.Left, R.Top, R.Right, R.Top, R, Rotation)
                PaintOneBorder(GetAttribute(Elt, "border-right", False), g, R.Right, R.Top, R.Right, R.Bottom, R, Rotation)
                PaintOneBorder(GetAttribute(Elt, "border-bottom", False), g, R.Left, R.Bottom, R.Right, R.Bottom, R, Rotation)
            Case "ellipse"
                ' Border format: "style;width;color", e.g. "solid;1;Black".
                Dim S() As String = GetAttribute(Elt, "border-left", False).Split(";")
                If S.Length = 3 AndAlso S(0).ToLower <> "none" Then
                    R.Offset(Hardx, Hardy)
                    RotationGraphic(g, Rotation, R)
                    g.DrawEllipse(New Pen(GetColor(S(2), Color.Black), S(1)) With {.DashStyle = GetDashStyle(S(0))}, R)
                    g.ResetTransform()
                End If
        End Select
    End Sub

    Private Sub PaintOneBorder(Prop As String, g As Graphics, x As Decimal, y As Decimal, x1 As Decimal, y1 As Decimal, r As RectangleF, Angle As Decimal)
        Dim S() As String = Prop.Split(";")
        ' A border needs exactly three `;`-separated parts, and a `none` style draws nothing.
        If S.Length <> 3 OrElse S(0).ToLower = "none" Then Exit Sub
        ' Both ends go through `GetxyFromRotation` with the element rectangle and angle. Lines
        ' pass an empty rectangle.
        Dim Pt1 As PointF = GetxyFromRotation(r, x, y, Angle)
        Dim Pt2 As PointF = GetxyFromRotation(r, x1, y1, Angle)
        g.DrawLine(New Pen(GetColor(S(2), Color.Black), S(1)) With {.DashStyle = GetDashStyle(S(0))}, Pt1.X + Hardx, Pt1.Y + Hardy, Pt2.X + Hardx, Pt2.Y + Hardy)
    End Sub

    Private Function GetDashStyle(S As String) As Drawing2D.DashStyle
        ' Unknown names, including `solid`, give a solid line.
        Select Case S.ToLower
            Case "dash" : Return Drawing2D.DashStyle.Dash
            Case "dashdot" : Return Drawing2D.DashStyle.DashDot
            Case "dashdotdot" : Return Drawing2D.DashStyle.DashDotDot
            Case "dot" : Return Drawing2D.DashStyle.Dot
        End Select
        Return Drawing2D.DashStyle.Solid
    End Function

    Private Sub DrawForme(Elt As XmlElement, g As Graphics, r As RectangleF, c As Color, Rotation As Decimal)
        RotationGraphic(g, Rotation, r)
        ' Only the default rectangle and `ellipse` shapes are filled. Other `forme` values draw no
        ' background.
        Select Case GetAttribute(Elt, "forme", False)
            Case "" : g.FillRectangle(New SolidBrush(c), r)
            Case "ellipse" : g.FillEllipse(New SolidBrush(c), r)
        End Select
        g.ResetTransform()
    End Sub

    ''' <summary>
    ''' Image d'un graphique : l'élément tient la définition du graphique et celle de ses séries, séparées par ¥
    ''' </summary>
    Private Function GetChart(Pr As PolyReport, Elt As XmlElement, w As Short, h As Short) As Image
        Try
            ' The part before `¥` is the chart definition and the part after it is the series
            ' definition. Each is loaded into its table using `¦` and `¶` as separators.
            Dim S As String() = Elt.InnerXml.Split("¥")
            If S.Length < 2 Then Return Nothing
            Dim DtGraph As DataTable = GetPolyReportPropertyCell()
            Dim DtSeries As DataTable = GetGraphSeries()
            LoadDatatableWithStringValue(DtGraph, S(0), "¦", "¶")
            LoadDatatableWithStringValue(DtSeries, S(1), "¦", "¶")
            ' Without SQL of its own, the chart shows the report rows of the current group.
            Dim Data As DataTable = Nothing
            If IsNull(DtGraph.Rows(0)("SQL"), "") = "" Then
                Dim GroupField As String = GetGroupByXmlElement(Elt)
                Data = Pr.Datas.Clone
                ' Without SQL, only report rows whose group field matches the current print row
                ' are copied, or all rows if the element is in no group. With SQL, Nothing is
                ' passed as the data.
                For Each D As DataRow In If(GroupField = "", Pr.Datas.Select(), Pr.Datas.Select("[" & GroupField & "] = '" & IsNull(Pr.DrPrint(GroupField), "").ToString.Replace("'", "''") & "'"))
                    Data.ImportRow(D)
                Next
            End If
            Dim Pg As New PolyGraph With {.Pold = Pold, .Size = New Size(w, h)}
            Pg.LoadData(DtGraph, DtSeries, False, Data)
            Dim Ms As New MemoryStream
            ' The chart is rendered as PNG into memory and wrapped in a Bitmap. The stream stays
            ' open, as Bitmap needs it for its lifetime.
            Pg.Ch.SaveImage(Ms, DataVisualization.Charting.ChartImageFormat.Png)
            Return New Bitmap(Ms)
        Catch ex As Exception
            WriteErrorInEventLog(Pold, "Graphique:" & ex.Message)
        End Try
        Return Nothing
    End Function

    Private Function GetPointOrder(x1 As Integer, X2 As Integer, y1 As Integer, y2 As Integer) As Decimal()
        ' Returns the smaller x, larger x, smaller y and larger y. For example, (10, 4, 2, 8)
        ' gives {4, 10, 2, 8}.
        Return New Decimal(3) {If(x1 < X2, x1, X2), If(x1 < X2, X2, x1), If(y1 < y2, y1, y2), If(y1 < y2, y2, y1)}
    End Function
#End Region

    Private Function ValueIsDouble(Elt As XmlElement, Value As String) As Boolean
        ' Only elements with `deleteifdouble` set compare against their most recent layout row,
        ' found by searching backward. A null value matches an empty one.
        If GetAttribute(Elt, "deleteifdouble", False) = "true" Then
            For i = Dt.Rows.Count - 1 To 0 Step -1
                Dim dr As DataRow = Dt.Rows(i)
                If dr("ELT") Is Elt Then
                    Return IsNull(dr("VALUE_BASE"), "") = IsNull(Value, "")
                End If
            Next
        End If
        Return False
    End Function

    Private Sub PolyReportBuild_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        If Pold Is Nothing Then Exit Sub
        ' `_StopRedraw` blocks re-entry while this handler resizes the control to the zoomed page
        ' size. It is cleared again even if painting fails.
        If _StopRedraw Then Exit Sub
        Try
            _StopRedraw = True
            e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            e.Graphics.Clear(Color.White)
            ' The drawing is scaled by the zoom, and the control is sized so the whole zoomed page
            ' fits.
            e.Graphics.ScaleTransform(_Zoom2, _Zoom2)
            Me.Width = OWidth * _Zoom2
            Me.Height = OHeight * _Zoom2
            PaintAllObjects(e.Graphics)
            _StopRedraw = False
        Catch ex As Exception
            _StopRedraw = False
        End Try
    End Sub
End Class
