' Edits a report layout held as XML in Doc, whose placed elements are mirrored as rows of Dt that
' carry the XmlElement in column ELT along with X, Y, W and H. Selection lives on the elements as
' a "selected" attribute: "true" marks a selected element and "trueone" marks the one current
' element, which CurrentCell promotes lazily. Property edits snapshot the document through
' PushUndo before changing it, and Undo and Redo swap whole serialized documents between two
' stacks and reload Doc. The RTB control edits rich-text cells and also serves as a scratch parser
' when whole cells are restyled or when Save runs Nettoyage before writing the XML to the
' POLYREPORT table.
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Data.SqlClient
Partial Public Class PolyReportBuild
    Inherits UserControl

    ''' <summary>
    ''' Unsaved-changes flag: ApplyProperty, Undo, Redo and a changed mass modification set it, and
    ''' Save clears it.
    ''' </summary>
    Public Property DoSave As Boolean
#Region "RTB"
#End Region
#Region "Undo/Redo"
    ''' <summary>
    ''' PushUndo runs once before any change, so a single Undo restores every cell touched by this
    ''' call. Prop is lowercased so callers may pass any casing, and an empty value removes the
    ''' attribute instead of setting it.
    ''' </summary>
    Public Sub ApplyProperty(ByVal Prop As String, ByVal value As String)
        PushUndo()
        Prop = Prop.ToLower
        If RTB.Visible = True Then
            ApplyPropertyRTF(CurrentCell()("ELT"), Prop, value)
        Else
            ' Like "true*" matches both "true" and "trueone", so every selected element changes,
            ' not just the current one.
            For Each dr As System.Data.DataRow In Dt.Rows
                Dim eltcell As XmlElement = dr("ELT")
                If eltcell.GetAttribute("selected") Like "true*" Then
                    If value = "" Then
                        eltcell.RemoveAttribute(Prop)
                    Else
                        ' A border colour has no attribute of its own; it is written into each of
                        ' the four side attributes.
                        If Prop = "bordercolor" Then
                            SetForeColor(eltcell, "border-left", value)
                            SetForeColor(eltcell, "border-top", value)
                            SetForeColor(eltcell, "border-right", value)
                            SetForeColor(eltcell, "border-bottom", value)
                        Else
                            eltcell.SetAttribute(Prop, value)
                        End If
                    End If
                    ' Rich-text content is loaded into RTB, fully selected, changed and written
                    ' back, so the embedded formatting follows the attribute change. Select, not
                    ' SelectAll: Mono's SelectAll selects nothing while RTB is hidden.
                    If eltcell.InnerXml.StartsWith("{\rtf1") Then
                        RTB.Rtf = eltcell.InnerXml
                        RTB.Select(0, RTB.TextLength)
                        ApplyPropertyRTF(eltcell, Prop, value)
                        eltcell.InnerXml = RTB.Rtf
                    End If
                End If
            Next
        End If
        DoSave = True
        Me.Refresh()
        RaiseEvent ObjectSelection(CurrentElement)
    End Sub
    ''' <summary>
    ''' Keeps everything up to and including the last ";" and appends the new colour, e.g.
    ''' "1;solid;Red" with "Blue" becomes "1;solid;Blue". A value with no ";" is replaced whole,
    ''' since LastIndexOf gives -1 and the kept prefix is empty. A side with no attribute stays
    ''' absent.
    ''' </summary>
    Private Sub SetForeColor(Elt As XmlElement, Prop As String, forecolor As String)
        Dim borderValue As String = Elt.GetAttribute(Prop)
        If borderValue <> "" Then
            Elt.SetAttribute(Prop, borderValue.Substring(0, borderValue.LastIndexOf(";") + 1) + forecolor)
        End If
    End Sub
    ''' <summary>
    ''' Reads the current font state, either from the RTB selection or from the cell's attributes
    ''' with the cell defaults as fallback, then rebuilds the selection font with just the one
    ''' aspect named by Prop changed.
    ''' </summary>
    Private Sub ApplyPropertyRTF(ByVal Elt As XmlElement, ByVal Prop As String, ByVal Value As String)
        Dim FontFamily As String
        Dim FontSize As Decimal
        Dim FontBold As Boolean
        Dim FontItalic As Boolean
        Dim FontUnderline As Boolean
        If RTB.Visible = True Then
            Dim F As Font = RTB.SelectionFont
            ' SelectionFont is Nothing when the selection spans several fonts, so the control's
            ' own font is used instead.
            If F Is Nothing Then F = RTB.Font
            FontFamily = F.FontFamily.ToString
            FontSize = F.Size
            FontBold = F.Bold
            FontItalic = F.Italic
            FontUnderline = F.Underline
        Else
            FontFamily = If(Elt.GetAttribute("font-family") = "", CellDefaultFont, Elt.GetAttribute("font-family"))
            ' A "*" in the size is removed before the value becomes a Decimal, e.g. "10*" gives
            ' 10.
            FontSize = If(Elt.GetAttribute("font-size") = "", CellDefaultFontSize, Elt.GetAttribute("font-size")).ToString.Replace("*", "")
            FontBold = Elt.GetAttribute("font-weight").ToLower = "bold"
            FontItalic = Elt.GetAttribute("font-style").ToLower = "italic"
            FontUnderline = Elt.GetAttribute("text-decoration").ToLower = "underline"
        End If

        ' Bold, italic and underline toggle in the text being edited: the value passed in is
        ' replaced by the opposite of the current state. For a whole cell the attribute, already
        ' set or removed, gives the new state.
        If Prop = "font-weight" Then Value = If(RTB.Visible, Not FontBold, FontBold)
        If Prop = "font-style" Then Value = If(RTB.Visible, Not FontItalic, FontItalic)
        If Prop = "text-decoration" Then Value = If(RTB.Visible, Not FontUnderline, FontUnderline)
        Select Case Prop
            Case "font-family" : RTB.SelectionFont = GetFont(Value, FontSize, FontBold, FontItalic, FontUnderline)
            ' An empty size falls back to the size of _Ft.
            Case "font-size" : RTB.SelectionFont = GetFont(FontFamily, If(Value = "", _Ft.Size, Value), FontBold, FontItalic, FontUnderline)
            Case "font-weight" : RTB.SelectionFont = GetFont(FontFamily, FontSize, Value, FontItalic, FontUnderline)
            Case "font-style" : RTB.SelectionFont = GetFont(FontFamily, FontSize, FontBold, Value, FontUnderline)
            Case "text-decoration" : RTB.SelectionFont = GetFont(FontFamily, FontSize, FontBold, FontItalic, Value)
            ' Black and white are the fallbacks for fore and back colour; Nettoyage_Boucle
            ' likewise leaves a white background unwritten.
            Case "forecolor" : RTB.SelectionColor = GetColor(Value, Color.Black)
            Case "backcolor"
                RTB.SelectionBackColor = GetColor(Value, Color.White)
            Case "text-align"
                ' Alignment values other than these three leave the selection's alignment
                ' unchanged.
                Select Case Value
                    Case "left" : RTB.SelectionAlignment = HorizontalAlignment.Left
                    Case "right" : RTB.SelectionAlignment = HorizontalAlignment.Right
                    Case "center" : RTB.SelectionAlignment = HorizontalAlignment.Center
                End Select
        End Select
        RTB.Tag = "rtf"
    End Sub
    ''' <summary>
    ''' Does nothing when there is no undo step. The whole document is replaced, not patched; Redo
    ''' mirrors this with the stacks swapped.
    ''' </summary>
    Public Sub Undo()
        If _Undo.Count = 0 Then Exit Sub
        DoSave = True
        Dim X As String = _Undo.Pop
        ' The state being left goes onto the redo stack.
        _Redo.Push(Doc.OuterXml)
        Doc.LoadXml(X)
        Me.Refresh()
    End Sub
    Public Sub Redo()
        If _Redo.Count = 0 Then Exit Sub
        DoSave = True
        Dim X As String = _Redo.Pop()
        _Undo.Push(Doc.OuterXml)
        Doc.LoadXml(X)
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' An empty _XmlAfterMassModification means there is nothing to record. The stored XML becomes
    ''' an undo step, and DoSaveEvent is raised, only when it differs from the current document.
    ''' </summary>
    Public Sub DoSaveMassModification()
        If _XmlAfterMassModification = "" Then Exit Sub
        If _XmlAfterMassModification <> Doc.OuterXml Then
            DoSave = True
            _Undo.Push(_XmlAfterMassModification)
            RaiseEvent DoSaveEvent()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' The first pass returns the element already marked current. Otherwise the first "true"
    ''' element in Dt row order is promoted to "trueone", so calling this can change the selection
    ''' state. Returns Nothing when nothing is selected.
    ''' </summary>
    Public Function CurrentCell() As System.Data.DataRow
        For Each DR As System.Data.DataRow In Dt.Rows
            If DR("ELT").GetAttribute("selected") = "trueone" Then Return DR
        Next
        For Each DR As System.Data.DataRow In Dt.Rows
            If DR("ELT").GetAttribute("selected") = "true" Then
                DR("ELT").SetAttribute("selected", "trueone")
                Return DR
            End If
        Next
        Return Nothing
    End Function
    Public Function CurrentSelectedCells() As List(Of System.Data.DataRow)
        Dim Lst As New List(Of System.Data.DataRow)
        For Each DR As System.Data.DataRow In Dt.Rows
            If DR("ELT").GetAttribute("selected") Like "true*" Then Lst.Add(DR)
        Next
        Return Lst
    End Function
    Public Function CurrentElement() As XmlElement
        Dim DR = CurrentCell()
        If DR Is Nothing Then Return Nothing
        Return DR("ELT")
    End Function
    ''' <summary>
    ''' Dt.Select keeps rows starting at or above y, nearest first, so the first section-type row
    ''' found is the one y falls in. With OnlySection, container rows (group, headers, details,
    ''' footers) are not returned. Instead, the search repeats from y + _HeightSectionTitle; with a
    ''' title height of 20, y = 105 retries at 125.
    ''' </summary>
    Public Function GetSectionDrByY(ByVal y As Integer, ByVal OnlySection As Boolean) As System.Data.DataRow
        Dim DRR As System.Data.DataRow() = Dt.Select("Y<=" + y.ToString, "Y DESC")
        For Each Dr In DRR
            If {"group", "header", "detail", "footer", "pageheader", "pagefooter", "headers", "details", "footers"}.Contains(Dr("ELT").Name) Then
                If OnlySection Then
                    If Not {"group", "headers", "details", "footers"}.Contains(Dr("ELT").Name) Then
                        Return Dr
                    Else
                        Return GetSectionDrByY(y + _HeightSectionTitle, OnlySection)
                    End If
                Else
                    Return Dr
                End If
            End If
        Next
        Return Nothing
    End Function
    Public Function GetSectionElementByY(ByVal y As Int16, ByVal OnlySection As Boolean) As XmlElement
        Dim dr As System.Data.DataRow
        dr = GetSectionDrByY(y, OnlySection)
        If dr Is Nothing Then
            Return Nothing
        Else
            Return dr("ELT")
        End If
    End Function
    ''' <summary>
    ''' All four edges are inclusive. When rows overlap, sorting by X then Y descending picks the
    ''' one starting furthest right, then lowest. For example, a section at X=0 and a cell at X=10
    ''' both contain (15, 60), and the cell wins.
    ''' </summary>
    Public Function GetDrByPosition(ByVal x As Int16, ByVal y As Int16) As System.Data.DataRow
        Dim DRR As System.Data.DataRow() = Dt.Select("X <=" + x.ToString + " And Y <= " + y.ToString + " And X+W >= " + x.ToString + " And Y+H >= " + y.ToString, "X DESC, Y DESC")
        If DRR.Count > 0 Then Return DRR(0)
        Return Nothing
    End Function
    Public Function GetElementByPosition(ByVal x As Int16, ByVal y As Int16) As XmlElement
        Dim dr As System.Data.DataRow
        dr = GetDrByPosition(x, y)
        If dr Is Nothing Then
            Return Nothing
        Else
            Return dr("ELT")
        End If
    End Function
    Public Function GetDrByElement(ByVal Elt As XmlElement) As System.Data.DataRow
        For Each Dr As System.Data.DataRow In Dt.Rows
            ' Matches by reference, so an equal but different XmlElement instance is not found.
            If Dr("ELT") Is Elt Then Return Dr
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Removing the attribute clears both "true" and "trueone".
    ''' </summary>
    Public Sub DeselectAll()
        For Each D In Dt.Rows
            D("ELT").RemoveAttribute("selected")
        Next
    End Sub
    Public Function GetListOfField(ByVal WithLIST As Boolean, ByVal WithHidden As Boolean) As String
        'WithLIST : le liste sera préfixée par LIST:
        'WithHidden : les champs cachés (commence par __) seront inclus
        Dim R As String = If(WithLIST, "LIST:", "")
        ' Column names come from actually running the report's SQL through Pold. A Nothing result
        ' from the query makes the whole list Nothing.
        Dim ALSQL As String = Doc.SelectSingleNode("polyreport/params/sql").InnerText
        Dim Dt As DataTable = Pold.GetDataQuery(ALSQL, False, False, Nothing)
        If Dt Is Nothing Then Return Nothing
        For Each Col As DataColumn In Dt.Columns
            If Col.ColumnName.StartsWith("__") = False Or WithHidden Then
                R = R + Col.ColumnName + ";"
            End If
        Next
        ' Parameter slots and built-in values are always offered after the query's columns,
        ' whether or not WithHidden is set.
        R = R + "__par__1;__par__2;__par__3;__par__4;__par__5;__par__6;__par__7;__par__8;__par__9;pagenumber;lastrecord;lastrecordofgroup;firstrecord;firstrecordofgroup;totalpagecount;user;getdate;"
        ' Drops the trailing ";".
        If R <> "LIST:" Or R <> "" Then R = R.Substring(0, R.Length - 1)
        Return R
    End Function
    ''' <summary>
    ''' Finds the section laid out just above Elt. It walks back through siblings, descending into a
    ''' group or details to reach their last section. When no sibling qualifies, it climbs to the
    ''' parent and resolves according to the container kind. Returns Elt itself while
    ''' _RedimLastFooterPage is set.
    ''' </summary>
    Private Function GetPreviousSection(ByVal Elt As XmlElement) As XmlElement
        If _RedimLastFooterPage Then Return Elt
        Dim X As XmlElement
        X = Elt.PreviousSibling
        If Not X Is Nothing Then
            If X.Name.ToLower = "group" Then
                ' Descends through LastChild until a header, footer or detail is reached, so
                ' nested groups yield their deepest last section. It ends with Nothing if a branch
                ' runs out.
                While Not {"header", "footer", "detail"}.Contains(X.Name)
                    X = X.LastChild
                    If X Is Nothing Then Exit While
                End While
            Else
                If X.Name.ToLower = "details" Then
                    Return X.LastChild
                End If
                While Not {"pageheader", "header", "footer", "detail", "pagefooter", "details"}.Contains(X.Name)
                    X = X.PreviousSibling
                    If X Is Nothing Then Exit While
                End While
            End If
        End If
        ' No earlier section exists among the siblings, so the answer depends on the containing
        ' element.
        If X Is Nothing And Not Elt.ParentNode Is Nothing Then
            X = Elt.ParentNode
            Select Case X.Name
                Case "headers"
                    If X.ParentNode.ParentNode.Name = "group" Then
                        If X.ParentNode.ParentNode.SelectSingleNode("headers") Is Nothing Then
                            X = GetLastPageHeaderSection()
                        Else
                            X = X.ParentNode.ParentNode.SelectSingleNode("headers").LastChild
                        End If
                    Else
                        X = GetLastPageHeaderSection()
                    End If

                Case "details"
                    If X.ParentNode.SelectSingleNode("headers") Is Nothing Then
                        X = GetLastPageHeaderSection()
                    Else
                        Dim P As XmlElement = X
                        ' Climbs ancestors up to the element directly under Doc. The first
                        ' ancestor without headers gives its last pageheader; one with headers
                        ' gives the last child of those headers, or the climb continues when that
                        ' is empty.
                        While Not P.ParentNode Is Doc
                            P = P.ParentNode
                            If P Is Nothing Then Exit While
                            If P.SelectSingleNode("headers") Is Nothing Then
                                Dim XL As XmlNodeList = P.SelectNodes("pageheader")
                                If XL Is Nothing Then Exit While
                                X = XL(XL.Count - 1)
                                Exit While
                            Else
                                X = P.SelectSingleNode("headers").LastChild
                                If Not X Is Nothing Then Exit While
                            End If
                        End While
                    End If
                Case "footers"
                    X = X.PreviousSibling
                    If Not X Is Nothing Then
                        If X.Name = "group" Then
                            ' Descends nested groups, preferring an inner group and otherwise
                            ' taking details, until a non-group is reached or nothing remains.
                            While X IsNot Nothing AndAlso X.Name = "group"
                                If X.SelectSingleNode("group") Is Nothing Then
                                    X = X.SelectSingleNode("details")
                                Else
                                    X = X.SelectSingleNode("group")
                                End If
                            End While
                            If X Is Nothing Then Exit Select
                        End If
                        If X.Name = "details" Then
                            X = X.LastChild
                        Else
                            ' Scans the children from last to first and takes the last child of
                            ' the first child that has any.
                            For Z As Int32 = X.ChildNodes.Count - 1 To 0 Step -1
                                If X.ChildNodes(Z).ChildNodes.Count > 0 Then
                                    X = X.ChildNodes(Z).LastChild
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Case Else
                    X = X.PreviousSibling
            End Select
        End If
        Return X
    End Function
    ''' <summary>
    ''' Only pageheader elements directly under the polyreport root are considered.
    ''' </summary>
    Private Function GetLastPageHeaderSection() As XmlElement
        Dim XL As XmlNodeList = Doc.SelectNodes("polyreport/pageheader")
        If XL Is Nothing Then Return Nothing Else Return XL(XL.Count - 1)
    End Function
    ''' <summary>
    ''' Returns the lowest bottom edge (top + height) among the section's children, or 0 when it has
    ''' none. Lines and rectangles with an endsection attribute are skipped because they end
    ''' elsewhere. Instead, any element whose endsection names this section's id contributes its
    ''' topendsection. For example, children at 10+20 and 40+5 give 45, and a line ending here at 60
    ''' raises the result to 60.
    ''' </summary>
    Private Function GetMaxHeightInSection(ByVal Elt As XmlElement) As Decimal
        GetMaxHeightInSection = 0
        For Index As Int32 = 0 To Elt.ChildNodes.Count - 1
            If Elt.ChildNodes(Index).GetType Is GetType(XmlElement) Then
                Dim X As XmlElement = Elt.ChildNodes(Index)
                Dim yy As Decimal
                Dim bb As Boolean
                If {"line", "rectangle"}.Contains(X.Name) Then
                    bb = GetAttribute(X, "endsection", False) = ""
                Else
                    bb = True
                End If
                If bb Then
                    yy = GetAttribute(X, "top", True) + GetAttribute(X, "height", True)
                    If yy > GetMaxHeightInSection Then GetMaxHeightInSection = yy
                End If
            End If
        Next
        Dim sectionId = Elt.GetAttribute("id")
        If sectionId <> "" Then
            For Each DR As System.Data.DataRow In Dt.Rows
                If DR("ELT").GetAttribute("endsection") = sectionId Then
                    Dim yy As Decimal = GetAttribute(DR("ELT"), "topendsection", True)
                    If yy > GetMaxHeightInSection Then GetMaxHeightInSection = yy
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' True only when exactly one element is selected, counting "true" and "trueone" alike.
    ''' </summary>
    Private Function GetOneSelected() As Boolean
        Dim I As Int16
        For Each Dr As System.Data.DataRow In Dt.Rows
            If GetAttribute(Dr("ELT"), "selected", False) Like "true*" Then I += 1
        Next
        Return I = 1
    End Function
    Public Sub Save()
        ' Nettoyage runs first, so selection and print-time attributes are not stored.
        Nettoyage(Doc.ChildNodes(0))
        ' The stored XML is copied into XML_SAVE before it is overwritten, keeping the previously
        ' saved version in that row. Single quotes are doubled to fit inside the SQL literals.
        Pold.ExecuteQuery("UPDATE POLYREPORT SET XML_SAVE = XML WHERE ID = '" + Id.Replace("'", "''") + "'")
        ' An empty scalar result is taken to mean no row exists yet, so one is inserted instead of
        ' updated.
        If Pold.GetDataScalar("SELECT ID FROM POLYREPORT WHERE ID = '" + Id.Replace("'", "''") + "'") = "" Then
            Pold.ExecuteQuery("INSERT POLYREPORT(ID, XML) SELECT '" + Id.Replace("'", "''") + "','" + Doc.OuterXml.Replace("'", "''") + "'")
        Else
            Pold.ExecuteQuery("UPDATE POLYREPORT SET XML = '" + Doc.OuterXml.Replace("'", "''") + "' WHERE ID = '" + Id.Replace("'", "''") + "'")
        End If
        DoSave = False
        Me.Refresh()
    End Sub
    Public Sub Nettoyage(ByVal Elt As XmlElement)
        ' Wrapping the list in ";" lets Contains(";name;") match whole names only. With ";A;AB;",
        ' ";A;" is found but ";B;" is not. Hidden "__" columns are excluded here, though the fixed
        ' __par__ names remain.
        LNettoyage = ";" + GetListOfField(False, False) + ";"
        Nettoyage_Boucle(Elt)
        Dim CN As XmlNodeList = Doc.ChildNodes(0).SelectNodes("descendant::subreport")
        If CN.Count > 100 Then CN = Doc.ChildNodes(0).SelectNodes("descendant::subreport")
        For Each N As XmlNode In CN
            ' AppendChild on an existing child moves it, so each subreport ends up last among its
            ' siblings.
            If N.GetType Is GetType(XmlElement) Then N.ParentNode.AppendChild(N)
        Next
    End Sub
    ''' <summary>
    ''' Strips transient attributes and every attribute whose value is "false" or empty. Container
    ''' heights are dropped as well. Then it recurses into child elements.
    ''' </summary>
    Private Sub Nettoyage_Boucle(ByVal Elt As XmlElement)
        Elt.RemoveAttribute("printy")
        Elt.RemoveAttribute("selected")
        If {"headers", "footers", "details"}.Contains(Elt.Name) Then Elt.RemoveAttribute("height")
        ' Iterates backwards so RemoveAttributeAt does not shift attributes that are not yet
        ' checked.
        For I As Int16 = Elt.Attributes.Count - 1 To 0 Step -1
            If {"false", ""}.Contains(Elt.Attributes(I).Value) Then Elt.RemoveAttributeAt(I)
        Next
        For I As Int32 = 0 To Elt.ChildNodes.Count - 1
            If Elt.ChildNodes(I).GetType Is GetType(XmlElement) Then Nettoyage_Boucle(Elt.ChildNodes(I))
        Next

        ' A rich-text cell whose whole text is "{name}" for a known field, e.g. "{Amount}", is
        ' turned into plain text. Its formatting is carried over into cell attributes.
        If Elt.Name = "cell" Then
            If Elt.InnerXml.StartsWith("{\rtf1") Then
                RTB.Rtf = Elt.InnerXml
                If RTB.Text.StartsWith("{") And RTB.Text.EndsWith("}") Then
                    Dim F As String = RTB.Text.Substring(1, RTB.Text.Length - 2)
                    If LNettoyage.Contains(";" + F + ";") Then
                        Elt.InnerXml = RTB.Text
                        RTB.SelectAll()
                        Elt.SetAttribute("font-size", RTB.SelectionFont.Size)
                        Elt.SetAttribute("forecolor", RTB.SelectionColor.ToArgb)
                        Elt.SetAttribute("font-family", RTB.SelectionFont.Name)
                        If RTB.SelectionFont.Bold Then Elt.SetAttribute("font-weight", "bold")
                        If RTB.SelectionFont.Italic Then Elt.SetAttribute("font-style", "italic")
                        If RTB.SelectionFont.Underline Then Elt.SetAttribute("text-decoration", "underline")
                        ' A white background is not written.
                        If RTB.SelectionBackColor.ToArgb <> Color.White.ToArgb Then Elt.SetAttribute("backcolor", RTB.SelectionBackColor.ToArgb)
                        ' Left alignment is not written, only center and right.
                        If RTB.SelectionAlignment = HorizontalAlignment.Center Then
                            Elt.SetAttribute("text-align", "center")
                        ElseIf RTB.SelectionAlignment = HorizontalAlignment.Right Then
                            Elt.SetAttribute("text-align", "right")
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' True when the current element's text is "{name}" and the name is a field, hidden ones
    ''' included. Calling CurrentElement can promote a selected element to current.
    ''' </summary>
    Public Function CurrentCellIsField() As Boolean
        Dim X As XmlElement
        X = CurrentElement()
        If X Is Nothing Then Return False
        If X.InnerText.StartsWith("{") And X.InnerText.EndsWith("}") Then
            Dim F As String = X.InnerText.Substring(1, X.InnerText.Length - 2)
            Dim S As String = GetListOfField(False, True)
            S = ";" + S + ";"
            If S.Contains(";" + F + ";") Then Return True
        End If
        Return False
    End Function
End Class
