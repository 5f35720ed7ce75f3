' Lays out report sections as positioned rows in the shared DataTable Dt, whose PAGE, X, Y, W, H,
' YH, ELT, VALUE and PR columns are read back and rewritten as pages fill. LoadSection21 measures
' a section from the running position _y, records its background, and when the main report crosses
' LimitHDispo it either moves a keep-unit block to the next page (MoveObjectInNewPage) or splits
' straddling rows across the break (SeparateObjectBetweenTwoPage). Rows with H = -1 stay open
' until FinishDrawRectangleAndLine21, LoadSubReport21 or a page split gives them a height. _y,
' HDispo, LimitHDispo, CurrentPage, PageNumber and TotalPageCount are shared across these methods
' and changed in place.
Imports System.Xml

Partial Public Class PolyReportBuild


    Inherits System.Windows.Forms.UserControl


    Private Sub AddPageFooter21(Optional OnCompletePage As String = "")
        ' A dropped page gets no footer.
        If AnalyseLastPage() Then 'Les footer ne s'imprime que si il y a une page precedente imprimée en hidden
            ' The footer is laid out only when OnCompletePage is empty, exactly "A3" or "A4", or
            ' starts with "B"; any other value skips it.
            If OnCompletePage = "" Or OnCompletePage = "A3" Or OnCompletePage = "A4" Or OnCompletePage Like "B*" Then
                ' Footers start at the body limit, and HDispo is raised for their layout and
                ' restored afterwards, so footer sections sit below the body.
                _y = LimitHDispo
                SaveHDispo = HDispo
                HDispo = 1000000000
                Dim SectionPageFooter As XmlElement
                For Each SectionPageFooter In Doc.SelectNodes("polyreport/pagefooter")
                    LoadSection21(SectionPageFooter, PolyReports(0))
                Next
                HDispo = SaveHDispo
            End If
        End If
        ' When ReinitPageCount is set, the total-page placeholders are filled and numbering
        ' restarts at zero for the next run of pages.
        If ReinitPageCount Then
            ReplaceTotalPageCount()
            TotalPageCount = 0
            PageNumber = 0
            ReinitPageCount = False
        End If
    End Sub


    ''' <summary>
    ''' Returns True as soon as one row on the current page belongs to an element whose parent is
    ''' neither a page header nor a page footer.
    ''' </summary>
    Private Function AnalyseLastPage() As Boolean
        Dim r() As DataRow

        r = Dt.Select("PAGE = " & CurrentPage.ToString)

        For Each dr As DataRow In r
            If Not {"pageheader", "pagefooter"}.Contains(CType(dr("ELT"), XmlElement).ParentNode.Name) Then Return True
        Next

        ' A page holding only header and footer rows, or none, is dropped: its rows removed and
        ' its number given back.
        CurrentPage -= 1
        PageNumber -= 1
        TotalPageCount -= 1
        For i As Integer = r.Length - 1 To 0 Step -1
            Dt.Rows.Remove(r(i))
        Next
        Return False
    End Function

    ''' <summary>
    ''' On pages after the first, each group marked RepeatOnEachPage and not in Except has its
    ''' header sections laid out again. A header already held in RepeatSections is skipped, so it is
    ''' not laid out twice.
    ''' </summary>
    Private Sub NewPageRepeatGroup(ByVal Except As List(Of XmlElement))
        If CurrentPage = 1 Then Exit Sub
        For Each PG As PolyReportGroup In PrMain.Groups
            If PG.RepeatOnEachPage And Not Except.Contains(PG.Elt) Then
                Dim SectionHeader As XmlElement

                For Each SectionHeader In PG.Elt.SelectNodes("headers/header")
                    If Not RepeatSections.Contains(SectionHeader) Then
                        RepeatSections.Add(SectionHeader)
                        LoadSection21(SectionHeader, PrMain)
                    End If
                Next
            End If
        Next
    End Sub

    Private Sub LoadSection21(ByVal Section As XmlElement, ByVal Pr As PolyReport, Optional ByVal DecalX As Decimal = 0)
        SetPrintY(Section)
        FinishDrawRectangleAndLine21(Section)
        Dim yStart As Decimal = _y
        Dim RecEmpty As Boolean = True
        Dim r As RectangleF
        ' HNeed starts at the declared height and grows to the deepest child bottom measured from
        ' yStart. Example: height 50 at ImpZoom 1 and a cell 40 below yStart that is 30 high gives
        ' HNeed 70.
        Dim HNeed As Decimal = GetAttribute(Section, "height", True) * ImpZoom
        Dim hs As Decimal
        Dim sSCP As String = CStr(GetAttribute(Section, "sectiononcompletepage", False))
        If ElementIsHidden21(Section, Pr, Pr.DrPrint) Then
            HNeed = 0
        Else
            ' A sectiononcompletepage value forces a "B"-prefixed page break first. Otherwise a
            ' break-before is applied, and if it opened a page, yStart follows _y to the new page.
            If sSCP <> "" Then
                NewPage21("B" & sSCP)
                yStart = _y
            Else
                Dim nb As Integer = CurrentPage
                PageBreakInElt(Section, PageBreakType.Before)
                If nb < CurrentPage Then yStart = _y
            End If
            For Each Child As XmlElement In Section.ChildNodes
                If Not ElementIsHidden21(Child, Pr, Pr.DrPrint) Then
                    If {"cell", "line", "rectangle", "image", "chart", "polygrid"}.Contains(Child.Name) Then
                        r = GetCellRectPrint21(Child, Pr, DecalX, Nothing)
                        If r.Height + (r.Y - yStart) > HNeed Then HNeed = r.Height + (r.Y - yStart)
                        ' Comparing against Nothing tests for an empty RectangleF, so only a child
                        ' that produced a real rectangle marks the section as not empty.
                        If r <> Nothing Then RecEmpty = False
                    ElseIf Child.Name = "subreport" Then
                        Dim ttTop As Decimal = GetAttribute(Child, "top", True) * ImpZoom
                        hs = LoadSubReport21(Child, Pr, PrintBottom:=GetPrintBottom(Section))
                        If hs + ttTop > HNeed Then HNeed = hs + ttTop
                        If hs > 0 Then RecEmpty = False
                        ' LoadSubReport21 advances _y, so _y is reset after each subreport and its
                        ' extent counts only through HNeed.
                        _y = yStart
                    End If
                End If
            Next
            ' With deleteemptysection set and no visible content, the height becomes zero, so the
            ' section adds no background and does not move _y.
            If GetAttribute(Section, "deleteemptysection", False) = "true" And RecEmpty Then
                HNeed = 0
            Else

                If Pr.BackColor <> "" Then Section.SetAttribute("backcolor", Pr.BackColor)
                If Section.GetAttribute("backcolor") <> "" Then
                    ' The background spans the full usable width in the main report, and the
                    ' subreport's own offset and width otherwise.
                    If Pr Is PrMain Then
                        r = New RectangleF(MgLeft, yStart, WDispo, HNeed)
                    Else
                        'Specificité d'un subreport décaller sur la page
                        r = New RectangleF(MgLeft + Pr.Left * _Zoom, yStart, Pr.Width * _Zoom, HNeed)
                    End If
                    LoadInDt21(Section, r, 99, Nothing, Pr)
                End If
            End If
        End If

        ' Overflow is handled only for the main report; sections inside a subreport are measured
        ' as part of the parent's section.
        If yStart + HNeed > LimitHDispo And Pr Is PrMain Then
            If Not ContinueOverPage(Section, Pr) Then
                Dim ykeepunit As Decimal
                ykeepunit = GetyKeepUnit(Section, Pr)
                OnRepeatGroup = True
                NewPage21(If(sSCP = "", "", "B" & sSCP))
                ' The keep-unit block is moved whole only if it fits in 80% of HDispo on the new
                ' page. Example: HDispo 1000, HNeed 100, yStart 700, ykeepunit 600, _y 50 gives
                ' 250, under 800, so it moves.
                If ykeepunit > 0 And CDbl(HDispo) * 0.8 > (HNeed + (yStart - ykeepunit) + _y) Then
                    If sSCP = "" Then NewPageRepeatGroup(GetExceptRepeatGroup(Section, GetEltKeepUnit21(Section, Pr)))
                    _y = MoveObjectInNewPage(ykeepunit, HNeed + yStart - ykeepunit)
                Else
                    ' Otherwise straddling rows are split, with a new page after each failed pass;
                    ' after 21 failed passes an exception stops the loop.
                    Dim iloop As Int16 = 0
                    Do
                        If sSCP = "" Then NewPageRepeatGroup(New List(Of XmlElement))
                        If SeparateObjectBetweenTwoPage(Pr) Then Exit Do
                        NewPage21(If(sSCP = "", "", "B" & sSCP))
                        iloop += 1
                        If iloop > 20 Then Throw New ApplicationException("Polyreport_Error")
                    Loop
                End If
                ' _y was already set by the move or the split, so the normal advance below is
                ' skipped.
                OnRepeatGroup = False
                Exit Sub
            End If
        End If

        ' A zero-height section neither breaks the page afterwards nor moves _y.
        If HNeed = 0 Then Exit Sub
        Dim SavePage As Integer
        SavePage = CurrentPage
        If sSCP <> "" Then
            NewPage21("A" & sSCP)
        Else
            PageBreakInElt(Section, PageBreakType.After)
        End If
        ' If a break-after opened a page, _y is left at the new page's start.
        If SavePage <> CurrentPage Then Exit Sub
        ' backplaninaftersection keeps _y at the section's top, so the next section is laid out
        ' over it.
        If GetAttribute(Section, "backplaninaftersection", False) = "true" Then
            _y = yStart
        Else
            _y += HNeed
        End If
    End Sub


    ''' <summary>
    ''' True leaves an overflowing section where it is. Inside a keep-unit, overflow is tolerated
    ''' until the unit's last section is reached, and that section triggers the move or split.
    ''' </summary>
    Private Function ContinueOverPage(ByVal Section As XmlElement, ByVal Pr As PolyReport) As Boolean
        Dim EltKeepUnit As XmlElement
        Dim LastSection As XmlElement

        If BuildNewPage Or OnRepeatGroup Or {"pageheader", "pagefooter"}.Contains(Section.Name) Then Return True
        If Not LastMultiColumn Then Return True
        EltKeepUnit = GetEltKeepUnit21(Section, Pr)
        If EltKeepUnit Is Nothing Then Return False
        If EltKeepUnit.Name = "group" Then
            ' For a group keep-unit, the innermost nested group decides which section is last.
            While Not EltKeepUnit.SelectSingleNode("group") Is Nothing
                EltKeepUnit = EltKeepUnit.SelectSingleNode("group")
            End While
            LastSection = GetLastSectionOfGroup(EltKeepUnit)
            Return Section IsNot LastSection
        Else
            If EltKeepUnit Is Section Then Return False
            LastSection = GetLastChildWithoutCompletePage(EltKeepUnit)
            Return Section IsNot LastSection
        End If
    End Function


    ''' <summary>
    ''' Looks for the last section in footers, then details, then headers, and recurses into the
    ''' nested group when all three are empty.
    ''' </summary>
    Private Function GetLastSectionOfGroup(ByVal Group As XmlElement) As XmlElement
        Dim LastSection As XmlElement
        If Group Is Nothing Then Return Nothing
        LastSection = GetLastChildWithoutCompletePage(Group.SelectSingleNode("footers"))
        If Not LastSection Is Nothing Then Return LastSection
        LastSection = GetLastChildWithoutCompletePage(Group.SelectSingleNode("details"))
        If Not LastSection Is Nothing Then Return LastSection
        LastSection = GetLastChildWithoutCompletePage(Group.SelectSingleNode("headers"))
        If Not LastSection Is Nothing Then Return LastSection
        Return GetLastSectionOfGroup(Group.SelectSingleNode("group"))
    End Function


    ''' <summary>
    ''' Scans children from the end and returns the first one without sectiononcompletepage. Returns
    ''' Nothing for a null element or when every child has that attribute.
    ''' </summary>
    Private Function GetLastChildWithoutCompletePage(Elt As XmlElement) As XmlElement
        Dim i As Integer
        If Elt Is Nothing Then Return Nothing
        For i = Elt.ChildNodes.Count - 1 To 0 Step -1
            If CType(Elt.ChildNodes(i), XmlElement).GetAttribute("sectiononcompletepage") = "" Then Return Elt.ChildNodes(i)
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Climbing toward the root, each keepunit ancestor found overwrites the earlier one, so the
    ''' outermost one wins. For a subreport, the search continues from its element in the parent
    ''' report, and that result replaces the local one.
    ''' </summary>
    Private Function GetEltKeepUnit21(ByVal Elt As XmlElement, ByVal Pr As PolyReport) As XmlElement
        Dim EltKeepUnit As XmlElement

        EltKeepUnit = Nothing

        While Elt.Name <> "polyreport"
            If Elt.GetAttribute("keepunit") = "true" Then EltKeepUnit = Elt
            Elt = Elt.ParentNode
        End While

        If Pr.EltParentReport Is Nothing Then
            Return EltKeepUnit
        Else
            Return GetEltKeepUnit21(Pr.EltParentReport, Pr.ParentReport)
        End If
    End Function

    ''' <summary>
    ''' Collects every element from EltStart up to and including EltStop that has repeatoneachpage
    ''' set, so their headers are not repeated above the moved block.
    ''' </summary>
    Private Function GetExceptRepeatGroup(ByVal EltStart As XmlElement, ByVal EltStop As XmlElement)
        Dim EltGroup As New List(Of XmlElement)
        While EltStart IsNot EltStop
            If GetAttribute(EltStart, "repeatoneachpage", False) = "true" Then EltGroup.Add(EltStart)
            EltStart = EltStart.ParentNode
        End While
        If GetAttribute(EltStop, "repeatoneachpage", False) = "true" Then EltGroup.Add(EltStop)
        Return EltGroup
    End Function


    ''' <summary>
    ''' Runs right after a new page, so CurrentPage - 1 is the overflowing page. Returns True when
    ''' nothing on the new page passes LimitHDispo.
    ''' </summary>
    Private Function SeparateObjectBetweenTwoPage(ByVal Pr As PolyReport) As Boolean
        Dim Elt As XmlElement
        Dim Value As String
        Dim v() As String
        Dim r() As DataRow
        Dim rct As RectangleF
        Dim Decal As Decimal
        Dim Drt As DataRow
        Dim RectLineHeight As Decimal = 0  'Hauteur de la plus grande ligne qui peut passer de page en page
        Dim YTMinMaxPage0() As DataRow
        Dim YmaxPage0 As Decimal

        ' DataTable expressions need a dot decimal separator, hence the comma replacement.
        ' YmaxPage0 is the lowest bottom that still fits, or LimitHDispo when no row fits.
        YTMinMaxPage0 = Dt.Select("PAGE = " & (CurrentPage - 1).ToString.Replace(",", ".") & " AND YH <= " & LimitHDispo.ToString.Replace(",", "."), "YH DESC") 'YH inf LimitHDispo on ne caclule que le depassement
        If YTMinMaxPage0.Length > 0 Then YmaxPage0 = YTMinMaxPage0(0)("YH") Else YmaxPage0 = LimitHDispo

        'LIMITE DES LINES ET RECTANGLES
        r = Dt.Select("PAGE = " & (CurrentPage - 1).ToString & " AND Y < " & LimitHDispo.ToString.Replace(",", ".") & " AND YH > " & LimitHDispo.ToString.Replace(",", "."))
        For Each dr As DataRow In r
            Elt = CType(dr("ELT"), XmlElement)
            ' A text cell is split unless it is keepunit and fits within HDispo below _y.
            If (Elt.Name = "cell" And IsNull(dr("VALUE"), "").ToString <> "") And Not (GetAttribute(Elt, "keepunit", False) = "true" And HDispo > (dr("H") + _y)) Then
                Value = dr("VALUE")
                'Size
                If Not TestOneLine(Value, dr("W")) Then
                    If Not (Value.StartsWith("{\rtf1")) Then
                        RTB.Text = CStr(dr("VALUE"))
                        Value = RTB.Rtf
                    End If
                    ' Field 2 of the result replaces the value for the clipped height. Field 3 is
                    ' laid out as a new row, which is appended last and read back below.
                    v = RTBP.PrintRTF21(Value, Nothing, New RectangleF(CSng(dr("X")), CSng(dr("Y")), CSng(dr("W")), CSng(LimitHDispo - dr("Y"))), True).Split("¥")
                    dr("VALUE") = v(2)
                    dr("H") = LimitHDispo - dr("Y")
                    dr("YH") = dr("Y") + dr("H")
                    'GET ACTUALYSIZE
                    rct = GetCellRectPrint21(Elt, PrMain, 0, v(3))
                    ' GetCellRectPrint21 appends the overflow row last, so the last table row is
                    ' that new row.
                    Drt = Dt.Rows(Dt.Rows.Count - 1)
                    Drt("X") = dr("X")
                    Decal = -99999999
                    ' Rows below the limit that overlap the split cell horizontally move to the
                    ' new page, with the first one placed at the new row's bottom. Example: new
                    ' row YH 120 and first Y 1050 give Decal 930.
                    Dim SR() As DataRow = Dt.Select("PAGE = " & (CurrentPage - 1).ToString & " AND Y >= " & LimitHDispo.ToString.Replace(",", ".") & " AND X <=" & (dr("X") + dr("W")).ToString.Replace(",", ".") & " AND X + W >= " & dr("X").ToString.Replace(",", "."), "Y")
                    For Each sr2 As DataRow In SR
                        If CType(sr2("ELT"), XmlElement).ParentNode.Name <> "pagefooter" Then
                            If Decal = -99999999 Then Decal = (sr2("Y") - Drt("YH"))
                            sr2("PAGE") = CurrentPage
                            sr2("Y") -= Decal
                            sr2("YH") = sr2("Y") + sr2("H")
                        End If
                    Next
                Else
                    ' A single-line cell is not split. RectLineHeight records its part above the
                    ' limit, so the later pass moves the whole line: with a limit of 1000 and Y
                    ' 985, rows from 985 down move.
                    If (LimitHDispo - dr("Y")) > RectLineHeight Then
                        RectLineHeight = LimitHDispo - dr("Y")
                    End If
                End If
            Else
                ' Rectangles, lines and subreports are cut one unit above YmaxPage0, and the
                ' remaining height is added as a new row at _y on the new page.
                If {"rectangle", "line", "subreport"}.Contains(Elt.Name) Then
                    Decal = dr("YH") - YmaxPage0
                    dr("H") = YmaxPage0 - dr("Y") - 1
                    dr("YH") = dr("Y") + dr("H")
                    LoadInDt21(Elt, New RectangleF(dr("X"), _y, dr("W"), Decal), 9, Nothing, dr("PR"))
                End If
            End If
        Next

        ' -99999999 means no offset has been taken yet; the first row moved fixes the shift that
        ' places it at _y.
        Decal = -99999999
        r = Dt.Select("PAGE = " & (CurrentPage - 1).ToString & " AND Y >= " & (LimitHDispo - RectLineHeight).ToString.Replace(",", "."), "Y")
        For Each dr In r
            If CType(dr("ELT"), XmlElement).ParentNode.Name <> "pagefooter" Then
                If Decal = -99999999 Then Decal = dr("Y") - _y
                dr("PAGE") = CurrentPage
                dr("Y") -= Decal
                dr("YH") = dr("Y") + dr("H")
            End If
        Next

        Dim ty As Decimal = _y
        ' An empty new page makes the index fail, and _y then keeps its value.
        Try
            _y = Dt.Select("PAGE = " & CurrentPage.ToString, "YH DESC")(0)("YH")
        Catch
        End Try

        ' Open rows on the old page are closed at the limit and reopened at the top of the new
        ' page, unless their section already repeats on each page.
        r = Dt.Select("PAGE = " & (CurrentPage - 1).ToString & " AND H = -1")
        For Each dr In r
            dr("H") = LimitHDispo - dr("Y")
            dr("YH") = dr("Y") + dr("H")
            If Not SectionIsRepeatOnEachPage(dr("ELT"), Pr) Then
                LoadInDt21(dr("ELT"), New RectangleF(dr("X"), ty, dr("W"), -1), 9, Nothing, dr("PR"))
            End If
        Next
        Return Dt.Select("PAGE = " & CurrentPage.ToString & " AND YH > " & LimitHDispo.ToString.Replace(",", ".")).Length = 0
    End Function


    ''' <summary>
    ''' Text counts as one line if the box shows one line, or if its rendered height equals that of
    ''' only its first character. Field 1 of the print result is the height compared. Any failure
    ''' counts as not one line.
    ''' </summary>
    Private Function TestOneLine(ByVal Value As String, ByVal Width As Decimal) As Boolean
        If Not (Value.StartsWith("{\rtf1")) Then
            RTB.Text = Value
        Else
            RTB.Rtf = Value
        End If
        If RTB.Lines.Count = 1 Then
            Return True
        Else
            Try
                Dim g As String
                Dim h As Decimal

                h = RTBP.PrintRTF(RTB.Rtf, Nothing, New RectangleF(0, 0, Width, 1000000000), True).Split("¥")(1)
                RTB.SelectionStart = 1
                RTB.SelectionLength = RTB.TextLength
                RTB.SelectedText = ""
                g = RTBP.PrintRTF(RTB.Rtf, Nothing, New RectangleF(0, 0, Width, 1000000000), True)
                Dim H0 As Decimal = 0
                If g <> "" Then H0 = g.Split("¥")(1)
                Return h = H0
            Catch
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Rows on the previous page at or below Starty shift up by Starty - _y. Example: Starty 600,
    ''' _y 50 and a row at Y 650, H 40 become Y 100, YH 140. Returns the greater of _y + HMin and
    ''' the deepest moved bottom.
    ''' </summary>
    Private Function MoveObjectInNewPage(ByVal Starty As Decimal, ByVal HMin As Decimal) As Decimal
        Dim Ynew As Decimal = _y + HMin
        Dim r() As DataRow
        r = Dt.Select("PAGE = " & (CurrentPage - 1).ToString & " AND Y >= " & Starty.ToString.Replace(",", "."))
        For Each dr As DataRow In r
            If CType(dr("ELT"), XmlElement).ParentNode.Name <> "pagefooter" Then
                dr("PAGE") = CurrentPage
                dr("Y") -= (Starty - _y)
                dr("YH") = dr("Y") + dr("H")
                If dr("YH") > Ynew Then Ynew = dr("YH")
            End If
        Next
        Return Ynew
    End Function


    ''' <summary>
    ''' Runs before a section is laid out and closes open rows whose endsection names this section's
    ''' id. Example: Y 200, _y 500, topendsection 10 at zoom 1 gives H 309.
    ''' </summary>
    Private Sub FinishDrawRectangleAndLine21(ByVal Elt As XmlElement)
        Dim row() As DataRow
        Dim IDSect As String = Elt.GetAttribute("id")

        If IDSect = "" Then Exit Sub
        row = Dt.Select("H = -1")
        For Each r As DataRow In row
            If r("ELT").GetAttribute("endsection") = IDSect Then
                r("H") = _y + (GetAttribute(CType(r("ELT"), XmlElement), "topendsection", True) * _Zoom) - r("Y") - 1
                r("YH") = r("Y") + r("H")
            End If
        Next
    End Sub


    Private Function LoadSubReport21(ByVal Elt As XmlElement, ByVal PrParent As PolyReport, ByVal PrintBottom As Boolean) As Decimal
        Dim SR As System.Data.DataRow = Nothing
        Dim FilterDatas As String = ""
        Dim ReEmpty As Boolean
        Dim PrChild As PolyReport

        If ElementIsHidden21(Elt, PrParent, PrParent.DrPrint) Then Return 0

        Dim Rec As RectangleF = GetCellRectPrint21(Elt, PrParent, 0, Nothing)

        If Rec <> Nothing Then
            ' GetCellRectPrint21 has just appended the subreport's frame row, and that row gets
            ' the fixed or pending height.
            SR = Dt.Rows(Dt.Rows.Count - 1)
            If GetAttribute(Elt, "fixedsize", False) = "true" Then
                SR("H") = GetAttribute(Elt, "height", True) * _Zoom
            Else
                ' -1 is a placeholder until the child report is laid out below.
                SR("H") = -1
            End If
            SR("YH") = SR("Y") + SR("H")
        End If

        Try
            ' The link filter quotes the parent value with single quotes doubled. A failure
            ' building the filter removes the frame row and counts as zero height.
            If Elt.GetAttribute("linkparent") <> "" Then FilterDatas = Elt.GetAttribute("linkchild") & " = '" & PrParent.DrPrint(Elt.GetAttribute("linkparent")).ToString.Replace("'", "''") & "'"
            If Elt.GetAttribute("filter") <> "" Then FilterDatas += If(FilterDatas = "", "", " AND ") + ReplaceAccodanceReport21(Elt, Elt.GetAttribute("filter"), PrParent, PrParent.DrPrint, False, True, False)
        Catch
            If SR IsNot Nothing Then Dt.Rows.Remove(SR)
            Return 0
        End Try

        PrChild = GetSr(CStr(GetAttribute(Elt, "reportname", False)), Elt)
        ' Linking the child to its parent element lets the keep-unit search and subreport offsets
        ' reach the enclosing report.
        PrChild.ParentReport = PrParent
        PrChild.EltParentReport = Elt
        PrChild.PrintBottom = PrintBottom
        PrChild.LoadData(FilterDatas)

        If Elt.GetAttribute("backcolor") <> "" Then PrChild.BackColor = Elt.GetAttribute("backcolor")

        If PrChild.Datas Is Nothing Then
            ReEmpty = True
        ElseIf PrChild.Datas.Rows.Count = 0 Then
            ReEmpty = True
        End If

        If ReEmpty Then
            Dt.Rows.RemoveAt(Dt.Rows.Count - 1)
            Return 0
        Else
            ' The top offset is applied before layout but left out of the returned height, which
            ' is why the caller adds it back.
            _y += (GetAttribute(Elt, "top", True) * _Zoom)           'Zoom aplliqué en page
            Dim tty As Decimal = _y
            LoadDataWithPR21(PrChild)
            If SR Is Nothing Then
                'Pas d'image et non d'ecart de page par exemple
            Else
                If SR("H") = -1 Then
                    SR("H") = _y - SR("Y")
                    SR("YH") = SR("Y") + SR("H")
                End If
            End If
            Return _y - tty
        End If
    End Function

End Class
