' Places the elements of an XML report layout on the print page and records each one as a row of
' Dt. GetCellRectPrint21 takes an element's rectangle from its left/top/width/height attributes,
' scaled by _Zoom and offset by MgLeft and the running _y. It then resolves the element's text,
' image or chart, measures or scales it, and hands the result to LoadInDt21. Text that overflows
' and has no line breaks goes to DtWait instead. Rows that GetPrintBottom21 flags are later pushed
' down to the page footer by PrintBottomPage21. SendMail prints to a PDF named by GetFilename,
' sends it, runs the trace SQL and copies the file to the COPY_PDF path.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Public Class PolyReportBuild
    Inherits UserControl

    ''' <summary>
    ''' Returns Nothing (an empty RectangleF) when the element is hidden, there is no current row,
    ''' the width is zero (except for lines), or the value ends up empty or suppressed; otherwise
    ''' returns the rectangle it recorded.
    ''' </summary>
    Private Function GetCellRectPrint21(Elt As XmlElement, PR As PolyReport, Optional DecalX As Decimal = 0, Optional DefaultValue As String = Nothing) As RectangleF
        If ElementIsHidden21(Elt, PR, PR.DrPrint) Then Return Nothing
        If PR.DrPrint Is Nothing Then Return Nothing

        Dim r As RectangleF = GetCellRect(Elt, PR)

        ' A plan of 0, as for a missing attribute, is treated as 1.
        Dim Plan As Integer = GetAttribute(Elt, "plan", True)
        If Plan = 0 Then Plan = 1

        r = New RectangleF(r.Left + DecalX, r.Top, r.Width, r.Height)

        If r.Width = 0 And Elt.Name <> "line" Then
            Return Nothing
        End If

        ' FixedHeight also becomes true further down for values starting with "=" and for numeric
        ' columns.
        Dim FixedHeight As Boolean = Elt.GetAttribute("qrcode") = "true" Or Elt.GetAttribute("fixedsize") = "true" _
            Or Elt.GetAttribute("font-size").Contains("*") Or Elt.Name = "chart"
        Dim Value As String
        Dim FieldName As String

        ' Lines, rectangles and subreports skip value resolution. Example: left 10, width 50,
        ' _Zoom 2, DecalX 0, PR.Left 5 gives X from 30 to 130, so the width is 100. An endsection
        ' element stores height -1, and PrintBottomPage21 later grows that height.
        If {"line", "rectangle", "subreport"}.Contains(Elt.Name) Then
            Dim pt1 As New PointF(DecalX + GetAttribute(Elt, "left", True) * _Zoom, _y + GetAttribute(Elt, "top", True) * _Zoom)
            Dim pt2 As New PointF(DecalX + (GetAttribute(Elt, "left", True) + GetAttribute(Elt, "width", True)) * _Zoom,
                                  _y + (GetAttribute(Elt, "top", True) + GetAttribute(Elt, "height", True)) * _Zoom)
            pt1.X += PR.Left * _Zoom
            pt2.X += PR.Left * _Zoom

            r = New RectangleF(CSng(MgLeft) + pt1.X, pt1.Y, pt2.X - pt1.X, If(Elt.GetAttribute("endsection") = "", pt2.Y - pt1.Y, -1))
            ' With the default plan of 1, a line is stored on plan -10 and a rectangle or
            ' subreport on plan -9.
            LoadInDt21(Elt, r, Plan - IIf(Elt.Name = "line", 11, 10), IIf(Elt.Name = "line", Nothing, Elt.InnerXml), PR)
            Return r
        End If
        Value = If(DefaultValue = Nothing, Elt.InnerXml, DefaultValue)
        Dim Image As Bitmap = Nothing
        If Value.StartsWith("=") Then FixedHeight = True

        ' Only a value that is entirely "{NAME}" and not RTF yields a field name: "{PRICE}" gives
        ' "PRICE", while "Total {PRICE}" gives "".
        If (Not (Value.StartsWith("{") And Value.EndsWith("}"))) Or Value.StartsWith("{\rtf1") Then FieldName = "" Else FieldName = Value.Substring(1, Value.Length - 2)

        If PR.DrPrint.Table.Columns.Contains(FieldName) Then
            If PR.DrPrint.Table.Columns(FieldName).DataType Is GetType(Byte()) And Not IsDBNull(PR.DrPrint(FieldName)) Then Image = GetImageFromBytes(PR.DrPrint(FieldName))
            ' Numeric columns always get a font size ending in "*" and a fixed height. The current
            ' font size is used when none is set.
            If ColumnIsNumeric(PR.DrPrint.Table.Columns(FieldName)) Then
                ' This writes into the layout element itself, so the "*" size stays for every
                ' later row that uses the same element.
                If Elt.GetAttribute("font-size") = "" Then Elt.SetAttribute("font-size", CStr(_Ft.Size))
                If Not Elt.GetAttribute("font-size").EndsWith("*") Then Elt.SetAttribute("font-size", Elt.GetAttribute("font-size") & "*")
                FixedHeight = True
            End If
        End If

        ' An element without a fixed height may take the rest of the space, down to HDispo.
        If Not FixedHeight Then r.Height = HDispo - _y

        If Elt.Name = "image" Then Image = GetImageFromElement(Elt, PR)
        If Elt.Name = "chart" Then Image = GetChart(PR, Elt, r.Width, r.Height)

        If Image Is Nothing Then
            ' For text, a non-fixed height becomes practically unbounded, so the HDispo limit set
            ' above only bounds charts and images.
            If Not FixedHeight Then r.Height = 1000000000 - _y

            Value = ReplaceAccodanceReport21(Elt, Value, PR, PR.DrPrint, True, False)

            If EmptyAccodances And Elt.GetAttribute("emptyaccodances").ToLower = "true" Then Value = ""

            ' A value accepted by ValueIsDouble is kept in BaseValueDouble and the shown value is
            ' cleared. The empty branch below then records an empty cell whose VALUE_BASE holds
            ' the number.
            If ValueIsDouble(Elt, Value) Then
                BaseValueDouble = Value
                Value = ""
            End If

            If Value = "" Then
                ' The empty value still takes up its space only when the element has a fixed
                ' height and its parent section lacks deleteemptysection="true".
                If FixedHeight And CType(Elt.ParentNode, XmlElement).GetAttribute("deleteemptysection") <> "true" Then LoadInDt21(Elt, r, Plan, "", PR)
                Return Nothing
            End If
            ' Cleared so that later cells do not carry a previous number into VALUE_BASE.
            BaseValueDouble = ""
            If ColumnIsNumeric(PR.DrPrint.Table.Columns(FieldName)) Then
                If (PR.ZeroNoVisible Or GetAttribute(Elt, "zeronovisible") = "true") Then
                    If PR.DrPrint(FieldName) = 0 Then Return Nothing
                End If
            End If

            If Not Value.StartsWith("{\rtf1") Then
                ' Translation through dbo.TRAD applies only to non-numeric, non-formula text of up
                ' to 255 characters, on rows whose LANGUE is set and not French. A blank result
                ' keeps the original text.
                If PR.Datas.Columns.Contains("LANGUE") And Not IsNumeric(Value) And Not Value.StartsWith("=") Then
                    If Not {"", "Française", "française"}.Contains(IsNull(PR.DrPrint("LANGUE"), "")) And Value.Length <= 255 Then
                        Dim txt As String = Pold.GetDataScalar("SELECT dbo.TRAD('" & Value.Replace("'", "''") & "','" & PR.DrPrint("LANGUE").Replace("'", "''") & "')")
                        If IsNull(txt, "") <> "" Then Value = txt
                    End If
                End If

                Dim sf As New StringFormat(StringFormatFlags.LineLimit)
                ' For fixed-height cells the measured size equals the rectangle, so the overflow
                ' test below never fires for them.
                Dim s As SizeF = If(FixedHeight, New SizeF(r.Width, r.Height), GetSizeString(Value, GetFont(Elt, PR, Value, New SizeF(r.Width, r.Height)), r.Width, sf))
                sf.Dispose()
                ' Overflowing formulas and single-line text are deferred to DtWait with no row
                ' added. Multi-line text is converted to RTF with the element's alignment and goes
                ' through the RTF branch below.
                If s.Height > r.Height Then
                    If Value.StartsWith("=") Or (Not Value.Contains(vbCrLf) And Not Value.Contains(vbLf) And Not Value.Contains(vbCr)) Then
                        DtWait.Rows.Add(Elt, "", PR, DecalX, Value, r, r, Value, FixedHeight)
                        Return Nothing
                    End If
                    RTB.Font = GetFont(Elt, PR, Value, s)
                    RTB.Text = Value
                    RTB.SelectAll()
                    Select Case Elt.GetAttribute("text-align").ToLower
                        Case "center" : RTB.SelectionAlignment = HorizontalAlignment.Center
                        Case "right" : RTB.SelectionAlignment = HorizontalAlignment.Right
                        Case Else : RTB.SelectionAlignment = HorizontalAlignment.Left
                    End Select
                    Value = RTB.Rtf
                Else
                    r.Height = s.Height
                End If
            End If

            If Value.StartsWith("{\rtf1") Then
                ' An empty result means nothing was printed. Otherwise the second "¥"-separated
                ' field gives the height that a non-fixed cell takes.
                Dim Result As String = RTBP.PrintRTF21(Value, Nothing, r, True)
                If Result = "" Then Return Nothing
                If Not FixedHeight Then r.Height = CSng(Result.Split("¥")(1))
            End If
        Else
            If Not FixedHeight Then

                Dim mw As Decimal = GetAttribute(Elt, "maxwidth", True) * _Zoom
                Dim mh As Decimal = GetAttribute(Elt, "maxheight", True) * _Zoom

                ' Scales by the larger ratio so both limits hold. Example: a 400x200 image with
                ' maxwidth 100, no maxheight and _Zoom 1 gives ratiow 4 and ratioh 0, so the image
                ' becomes 100x50.
                If (mw > 0 And mw < Image.Width) Or (mh > 0 And mh < Image.Height) Then
                    Dim ratiow As Decimal = If(mw = 0, 0, Image.Width / mw), ratioh As Decimal = If(mh = 0, 0, Image.Height / mh)

                    Image = GetScalesImage(Image, Image.Width / If(ratiow > ratioh, ratiow, ratioh), Image.Height / If(ratiow > ratioh, ratiow, ratioh), 300)
                End If

                r.Width = Image.Width
                r.Height = Image.Height
            Else

                ' "zoom" squares the rectangle to its smaller side and cuts the image only when
                ' the rectangle exceeds it; "normal" always cuts. Any other value leaves the image
                ' untouched.
                Select Case GetAttribute(Elt, "adaptation_img", False).ToString.ToLower
                    Case "zoom"
                        If r.Width > r.Height Then r.Width = r.Height Else r.Height = r.Width
                        If r.Width > Image.Width Or r.Height > Image.Height Then Image = GetCutImage(Image, r.Width, r.Height)
                    Case "normal"
                        Image = GetCutImage(Image, r.Width, r.Height)
                End Select
            End If
        End If
        ' VALUE holds the Bitmap for images and charts and the string (plain or RTF) otherwise.
        LoadInDt21(Elt, r, Plan, If(Image Is Nothing, Value, Image), PR)

        Return r
    End Function

    Private Sub LoadInDt21(Elt As XmlElement, r As RectangleF, Plan As Short, Value As Object, PR As PolyReport)
        Dim DrNew As DataRow = Dt.NewRow
        DrNew.Item("ELT") = Elt
        DrNew.Item("X") = r.Left
        ' T keeps the element's own zoomed top, relative to its section, while Y is the absolute
        ' page position.
        DrNew.Item("T") = GetAttribute(Elt, "top", True) * _Zoom
        DrNew.Item("Y") = r.Y
        DrNew.Item("W") = r.Width
        DrNew.Item("H") = r.Height
        ' YH is the bottom edge; PrintBottomPage21 sorts on it to find each page's lowest flagged
        ' row.
        DrNew.Item("YH") = DrNew.Item("Y") + DrNew.Item("H")
        DrNew.Item("PLAN") = Plan
        DrNew.Item("PAGE") = CurrentPage
        DrNew.Item("VALUE") = Value
        DrNew.Item("FONT") = GetFont(Elt, PR, Value, New SizeF(r.Width, r.Height))
        DrNew.Item("BACKCOLOR") = GetBackColor(Elt, PR)
        DrNew.Item("FORECOLOR") = GetForeColor(Elt, PR)
        DrNew.Item("VALUE_BASE") = If(BaseValueDouble = "", Value, BaseValueDouble)
        DrNew.Item("PRINT_BOTTOM") = GetPrintBottom21(Elt, PR)
        DrNew.Item("DR") = PR.DrPrint
        DrNew.Item("PR") = PR

        Dim Hypertext As String = GetAttribute(Elt, "hypertext")
        ' Hypertext goes through the same replacement as the value, but with the last flag True.
        If Hypertext <> "" Then DrNew.Item("LIEN_HYPERTEXTE") = ReplaceAccodanceReport21(Elt, Hypertext, PR, PR.DrPrint, True, True)

        Dt.Rows.Add(DrNew)
    End Sub

    ''' <summary>
    ''' Walks up the ancestors. Page headers and footers give False. An endsection attribute
    ''' redirects the check to that section. printbottompage="true" gives True, and
    ''' sectiononcompletepage stops the walk with False. On reaching the root, the check continues
    ''' from the element that embeds this report in its parent report.
    ''' </summary>
    Private Function GetPrintBottom21(Elt As XmlElement, Pr As PolyReport) As Boolean
        If Elt Is Nothing Then Return False
        Do While Elt.Name <> "polyreport"
            If {"pagefooter", "pageheader"}.Contains(Elt.Name) Then Return False
            If Elt.GetAttribute("endsection") <> "" Then Return GetPrintBottom21(GetSectionById21(Elt.GetAttribute("endsection"), Pr), Pr)
            If Elt.GetAttribute("printbottompage") = "true" Then Return True
            If Elt.GetAttribute("sectiononcompletepage") <> "" Then Return False
            Elt = Elt.ParentNode
        Loop
        If Pr.EltParentReport IsNot Nothing Then Return GetPrintBottom21(Pr.EltParentReport, Pr.ParentReport)
        Return False
    End Function

    ''' <summary>
    ''' Looks for a footer first, then a detail, then a header with this id, and returns the first
    ''' match or Nothing.
    ''' </summary>
    Public Function GetSectionById21(Id As String, Pr As PolyReport) As XmlElement
        Dim Elt As XmlElement = Pr.Doc.ChildNodes(0).SelectSingleNode("descendant::footer[@id='" & Id & "']")
        If Elt Is Nothing Then
            Elt = Pr.Doc.ChildNodes(0).SelectSingleNode("descendant::detail[@id='" & Id & "']")
            If Elt Is Nothing Then
                Elt = Pr.Doc.ChildNodes(0).SelectSingleNode("descendant::header[@id='" & Id & "']")
                If Elt Is Nothing Then
                    Return Nothing
                Else
                    Return Elt
                End If
            Else
                Return Elt
            End If
        Else
            Return Elt
        End If
    End Function

    Private Sub PrintBottomPage21()
        Dim CurPage As Integer = 0
        Dim MargeBottom As Decimal
        Dim Elt As XmlElement
        ' Sorting by PAGE then YH DESC makes the first row of each page its lowest, and that row
        ' fixes the shift for the whole page.
        For Each DrPbp As DataRow In Dt.Select("PRINT_BOTTOM  = 1", "PAGE, YH DESC")
            If CurPage <> DrPbp("PAGE") Then
                CurPage = DrPbp("PAGE")
                ' The shift is the gap between that bottom and the top of the footer area.
                ' Example: Height 1100, MgBottom 50, HeightPgFooter 100 and YH 700 give 250.
                MargeBottom = Height - (MgBottom + HeightPgFooter) - DrPbp("YH")
            End If
            Elt = DrPbp("ELT")
            Select Case Elt.Name
                Case "line", "rectangle"
                    If Elt.GetAttribute("endsection") = "" Then
                        DrPbp("Y") = DrPbp("Y") + MargeBottom
                    Else
                        ' Lines and rectangles that end a section are stretched down to the footer
                        ' instead of being moved.
                        DrPbp("H") = DrPbp("H") + MargeBottom
                    End If
                Case Else
                    DrPbp("Y") = DrPbp("Y") + MargeBottom
            End Select
        Next
    End Sub

    Public Sub SendMail(Attachments() As String, MailTo As String, Subject As String, Body As String, MailFrom As String,
                        DirectSend As Boolean, CC As String, CCI As String, TextBrut As Boolean, SQLTrace As String,
                        Optional OriginatorDeliveryReportRequested As Boolean = False, Optional ReadReceiptRequested As Boolean = False,
                        Optional Importance As String = "")
        ' Only the first attachment is normalised and printed to; the other paths pass through
        ' unchanged.
        Dim Filename As String = GetFilename(Attachments(0))
        Attachments(0) = Filename

        ' While _StopTrace is True, Trace skips its SQL, so any Trace call made during Print runs
        ' no query; SQLTrace runs once after the mail is sent.
        _StopTrace = True
        Print(Filename, False, True)
        _StopTrace = False

        GlobalFunctions.SendMail(Pold, MailTo, Subject, Body, Attachments, CC, CCI, TextBrut)

        Trace(SQLTrace, Filename)

    End Sub

    Private Sub Trace(SQL As String, Filename As String)
        If SQL <> "" And Not _StopTrace Then Pold.ExecuteQuery(SQL)

        ' The copy happens even when the SQL is empty or was skipped.
        CopyPDF(Filename)

    End Sub

    Private Sub CopyPDF(FileName As String)
        If _DrParam Is Nothing Then Exit Sub
        Dim PathCopy As String = IsNull(_DrParam("COPY_PDF"), "")
        If PathCopy = "" Then Exit Sub
        Try
            ' The directory is the part before the last backslash and is created if missing. An
            ' existing file is overwritten, and any exception is caught and ignored, so a failed
            ' copy does not stop the caller.
            PathCopy = CompileFunction(Pold, PathCopy)

            Dim DirectoryName As String = PathCopy.Substring(0, PathCopy.LastIndexOf("\"))
            If Not Directory.Exists(DirectoryName) Then Directory.CreateDirectory(DirectoryName)

            File.Copy(FileName, PathCopy, True)
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetFilename(Filename As String) As String
        If Filename = "" Then Filename = Application.StartupPath & "\Document.PDF"
        ' The first two characters are kept so that a drive prefix like "C:" keeps its colon.
        ' Example: "Report:A?" becomes "Report-A-", has no backslash, and ends as
        ' StartupPath\Temp\Report-A-.PDF.
        Dim DriveLetter As String = Filename.Substring(0, 2)
        Filename = DriveLetter & Filename.Substring(2).Replace("/", "-").Replace("""", "-").Replace(":", "-").Replace("*", "-").Replace("?", "-").Replace("<", "-").
            Replace(">", "-").Replace("|", "-")

        If Not Filename.Contains("\") Then Filename = Application.StartupPath & "\Temp\" & Filename

        If Not Filename.ToLower.EndsWith(".pdf") Then Filename = Filename & ".PDF"

        Return Filename
    End Function

    ''' <summary>
    ''' Returns the fieldname of the nearest group at or above the element, or "" once TryCast
    ''' reaches a node that is not an element.
    ''' </summary>
    Private Function GetGroupByXmlElement(Elt As XmlElement) As String
        If Elt Is Nothing Then
            Return ""
        ElseIf Elt.Name = "group" Then
            Return Elt.GetAttribute("fieldname")
        Else
            Return GetGroupByXmlElement(TryCast(Elt.ParentNode, XmlElement))

        End If
    End Function

    ''' <summary>
    ''' Example: left 10, Pr.Left 5, top 4 and _Zoom 2 give x 30 and y 8, so the rectangle starts at
    ''' MgLeft + 30 and _y + 8.
    ''' </summary>
    Private Function GetCellRect(Elt As XmlElement, Pr As PolyReport) As RectangleF
        Dim x As Decimal = GetAttribute(Elt, "left", True) + If(Pr Is Nothing, 0, Pr.Left)
        Dim y As Decimal = GetAttribute(Elt, "top", True)
        Dim width As Decimal = GetAttribute(Elt, "width", True)
        Dim Height As Decimal = GetAttribute(Elt, "height", True)
        x *= _Zoom
        y *= _Zoom
        width *= _Zoom
        Height *= _Zoom

        Return New RectangleF(MgLeft + x, _y + y, width, Height)
    End Function

End Class
