' Works out the fonts, colours and text alignment used to draw report elements, and carries out
' the designer's layout commands on the selected elements. Structural sections such as groups,
' headers and footers get fixed fonts and colours so they stand apart. Cells build their look from
' XML attributes, and the current data row can override it through columns named "__Font__",
' "__BackColor__" or "__ForeColor__" followed by the cell's field name. Each layout command calls
' PushUndo before it changes anything, so the undo stack keeps the XML as it was. It then edits
' attributes on the selected rows of Dt, sets DoSave and refreshes the control.
Imports System.Xml
Partial Public Class PolyReportBuild
    Inherits UserControl

    ''' <summary>
    ''' The style values are held as Integer FontStyle flags (Bold 1, Italic 2, Underline 4), and
    ''' any non-zero value becomes True when passed to the Boolean overload. Element names not
    ''' listed below keep the family and size of _Ft with no style.
    ''' </summary>
    Private Function GetFont(Elt As XmlElement, Pr As PolyReport, Value As Object, Sz As SizeF) As Object

        Dim FontFamilly As String = _Ft.Name
        Dim FontSize As Decimal = _Ft.Size
        Dim FontStyleBold As Integer = 0
        Dim FontStyleItalic As Integer = 0
        Dim FontStyleUnderline As Integer = 0

        ' A "*" in font-size asks for the size to be fitted to Sz. For example, "12*" is read as
        ' size 12 and the result is then shrunk to fit.
        Dim MagicFont As Boolean = Elt.GetAttribute("font-size").Contains("*")

        Select Case Elt.Name
            Case "group"
                Return New Font("Arial", 9, FontStyle.Bold)
            Case "header", "detail", "footer", "pageheader", "pagefooter", "headers", "details", "footers"
                Return New Font("Arial", 7)
            Case "cell"
                '------------------------------------
                'Police par défaut                                        
                If Elt.GetAttribute("defaultfont") <> "" Then
                    ' A usable defaultfont replaces everything else. Exit Select skips both the
                    ' separate font attributes and the data-row overrides.
                    Dim FontDef As Font = GetFontFromString(Elt.GetAttribute("defaultfont"))
                    If FontDef IsNot Nothing Then
                        FontFamilly = FontDef.Name
                        FontSize = FontDef.Size
                        FontStyleBold = If(FontDef.Bold = True, FontStyle.Bold, 0)
                        FontStyleItalic = If(FontDef.Italic = True, FontStyle.Italic, 0)
                        FontStyleUnderline = If(FontDef.Underline = True, FontStyle.Underline, 0)
                        Exit Select
                    End If
                End If

                FontFamilly = If(Elt.GetAttribute("font-family") = "", _Ft.FontFamily.Name, Elt.GetAttribute("font-family"))
                If Elt.GetAttribute("font-size") <> "" And IsNumeric(Elt.GetAttribute("font-size").Replace("*", "")) Then
                    FontSize = CDec(Elt.GetAttribute("font-size").Replace("*", ""))
                Else
                    FontSize = _Ft.Size
                End If
                FontStyleBold = If(Elt.GetAttribute("font-weight").ToLower = "bold", FontStyle.Bold, 0)
                FontStyleItalic = If(Elt.GetAttribute("font-style").ToLower = "italic", FontStyle.Italic, 0)
                FontStyleUnderline = If(Elt.GetAttribute("text-decoration").ToLower = "underline", FontStyle.Underline, 0)

                If Pr.Datas IsNot Nothing Then
                    ' A column for this cell's field is used ahead of "__Font__All". A cell whose
                    ' text is not a single {field} looks up the bare "__Font__" column.
                    If Pr.Datas.Columns.Contains("__Font__" & GetFieldName(Elt)) Or Pr.Datas.Columns.Contains("__Font__All") Then
                        Dim NewFont As String() = Nothing
                        If Pr.Datas.Columns.Contains("__Font__" & GetFieldName(Elt)) Then
                            NewFont = IsNull(Pr.DrPrint("__Font__" & GetFieldName(Elt)), "").ToString.Replace(";", ",").Split(",")
                        ElseIf Pr.Datas.Columns.Contains("__Font__All") Then
                            NewFont = IsNull(Pr.DrPrint("__Font__All"), "").ToString.Replace(";", ",").Split(",")
                        End If
                        If NewFont IsNot Nothing Then
                            ' Tokens can only switch styles on, never off. For example,
                            ' "Verdana;10;bold" sets the family to Verdana, the size to 10 and
                            ' adds bold to whatever the attributes gave.
                            For Each ft As String In NewFont
                                Select Case ft.ToLower
                                    Case "bold"
                                        FontStyleBold = FontStyle.Bold
                                    Case "italic"
                                        FontStyleItalic = FontStyle.Italic
                                    Case "underline"
                                        FontStyleUnderline = FontStyle.Underline
                                    Case Else
                                        If IsNumeric(ft) Then
                                            FontSize = CDec(ft)
                                        Else
                                            FontFamilly = ft
                                        End If
                                End Select
                            Next
                        End If
                    End If
                End If
        End Select

        Return GetFont(FontFamilly, FontSize, FontStyleBold, FontStyleItalic, FontStyleUnderline, Value, If(MagicFont = False, Nothing, Sz))

    End Function

    ''' <summary>
    ''' The caller owns the returned Font. Any failure, such as an unknown family or a size of zero,
    ''' gives Arial 10 instead of an exception.
    ''' </summary>
    Public Function GetFont(FontFamily As String, FontSize As Decimal, Bold As Boolean, Italic As Boolean, Underline As Boolean, Optional Value As Object = Nothing, Optional SzMagicFont As SizeF = Nothing) As Object
        Try
            Dim Style As FontStyle
            ' The chain yields the same result as OR-ing the flag of each True argument together.
            If Bold And Italic And Underline Then
                Style = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline
            ElseIf Bold And Italic Then
                Style = FontStyle.Bold Or FontStyle.Italic
            ElseIf Italic And Underline Then
                Style = FontStyle.Italic Or FontStyle.Underline
            ElseIf Bold And Underline Then
                Style = FontStyle.Bold Or FontStyle.Underline
            ElseIf Underline Then
                Style = FontStyle.Underline
            ElseIf Italic Then
                Style = FontStyle.Italic
            ElseIf Bold Then
                Style = FontStyle.Bold
            Else
                Style = FontStyle.Regular
            End If
            ' A default (empty) SizeF means no fitting. A zero size therefore turns the magic
            ' sizing off.
            If SzMagicFont = Nothing Then
                Return New Font(FontFamily, CType(FontSize, Single), Style)
            Else
                ' The Graphics, the probe font and the fitted font are all disposed here. Only the
                ' fitted size is kept and used to build a fresh font that the caller can own.
                Using G As Graphics = Me.CreateGraphics, Ft As New Font(FontFamily, CType(FontSize, Single), Style), Fitted As Font = GetMagicSizeFont(G, Value, Ft, SzMagicFont, 4)
                    FontSize = CDec(Fitted.Size)
                End Using
            End If

            Return New Font(FontFamily, CType(FontSize, Single), Style)
        Catch
            Return New Font("Arial", 10)
        End Try
    End Function

    Private Function GetFieldName(Elt As XmlElement) As String
        'récupère le nom du champ sans les { }
        Dim LabelTxt As String = Elt.InnerText
        ' Only text that is wholly one placeholder counts. "{Amount}" gives "Amount", while
        ' "{A}{B}" gives "" because its last "{" is at index 3.
        If LabelTxt.StartsWith("{") And LabelTxt.EndsWith("}") And LabelTxt.LastIndexOf("{") = 0 Then
            Return LabelTxt.Substring(1, LabelTxt.Length - 2)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Fixed greys mark the section elements on the design surface. Only cells take their colour
    ''' from attributes or data.
    ''' </summary>
    Private Function GetBackColor(Elt As XmlElement, Pr As PolyReport) As Color
        Select Case Elt.Name
            Case "group"
                Return Color.Gray
            Case "headers", "details", "footers"
                Return Color.DarkGray
            Case "header", "pageheader", "detail", "footer", "pagefooter"
                Return Color.LightGray
            Case "cell"
                Dim BackColor As Color = GetColor(GetAttribute(Elt, "backcolor", False), Color.Transparent)
                If Pr.Datas IsNot Nothing Then
                    ' Once the column exists, it wins over the backcolor attribute even when its
                    ' value is null, because a null falls back to "Transparent".
                    If Pr.Datas.Columns.Contains("__BackColor__" & GetFieldName(Elt)) Then
                        Return GetColor(IsNull(Pr.DrPrint("__BackColor__" & GetFieldName(Elt)), "Transparent"), Color.Transparent)
                    End If
                End If
                Return BackColor
            Case Else
                Return Color.White
        End Select
    End Function

    Private Function GetForeColor(Elt As XmlElement, Pr As PolyReport) As Color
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
                Dim ForeColor As Color = GetColor(GetAttribute(Elt, "forecolor", False), Color.Black)
                If Pr.Datas IsNot Nothing Then
                    ' As with the back colour, the data column overrides the attribute, and a null
                    ' value is read as "Black".
                    If Pr.Datas.Columns.Contains("__ForeColor__" & GetFieldName(Elt)) Then
                        Return GetColor(IsNull(Pr.DrPrint("__ForeColor__" & GetFieldName(Elt)), "Black"), Color.White)
                    End If
                End If
                Return ForeColor
            Case Else
                Return Color.Black
        End Select
    End Function

    ''' <summary>
    ''' The passed StringFormat is changed in place. A missing or unknown value on either axis gives
    ''' Near, meaning left or top.
    ''' </summary>
    Public Sub SetCellAlignment(Elt As XmlElement, StFormat As StringFormat)
        ' alignement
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

    Friend Sub Align(Prop As String)
        PushUndo()

        Dim Elt As XmlElement
        Dim RefProp As String = ""
        For Each dr As DataRow In Dt.Rows
            Elt = dr("ELT")
            ' The reference is the first row marked "trueone". It is located first, and its edge
            ' or centre becomes the target for the others.
            If Elt.GetAttribute("selected") = "trueone" Then
                Select Case Prop
                    Case "top", "left"
                        RefProp = GetAttribute(Elt, Prop, True)
                    Case "right"
                        ' The right edge is left plus width. For example, left 10 and width 40
                        ' give 50, so another element 20 wide gets left 30.
                        RefProp = GetAttribute(Elt, "left", True) + GetAttribute(Elt, "width", True)
                    Case "bottom"
                        RefProp = GetAttribute(Elt, "top", True) + GetAttribute(Elt, "height", True)
                    Case "center"
                        RefProp = GetAttribute(Elt, "left", True) + (GetAttribute(Elt, "width", True) / 2)
                    Case "middle"
                        RefProp = GetAttribute(Elt, "top", True) + (GetAttribute(Elt, "height", True) / 2)
                End Select
                Exit For
            End If
        Next
        ' With no "trueone" element, or a Prop not handled above, nothing is moved.
        If RefProp = "" Then Exit Sub
        For Each dr As DataRow In Dt.Rows
            Elt = CType(dr("ELT"), XmlElement)
            ' Only "true" rows move, so the reference element itself stays in place.
            If Elt.GetAttribute("selected") = "true" Then
                Select Case Prop
                    Case "top", "left"
                        Elt.SetAttribute(Prop, RefProp)
                    Case "right"
                        Elt.SetAttribute("left", RefProp - GetAttribute(Elt, "width", True))
                    Case "bottom"
                        Elt.SetAttribute("top", RefProp - GetAttribute(Elt, "height", True))
                    Case "center"
                        Elt.SetAttribute("left", RefProp - (GetAttribute(Elt, "width", True) / 2))
                    Case "middle"
                        Elt.SetAttribute("top", RefProp - (GetAttribute(Elt, "height", True) / 2))
                End Select
            End If
        Next
        DoSave = True
        Me.Refresh()
        Me.Focus()
    End Sub

    Friend Sub Uniform(Prop As String)
        If CurrentCell() Is Nothing Then Exit Sub
        PushUndo()

        Dim Elt As XmlElement
        Dim RefProp As String = ""
        Dim RefPropH As String = ""
        ' The reference size comes from the current cell rather than from the "trueone" marker
        ' that Align uses.
        Dim CurElt As XmlElement = CType(CurrentCell()("ELT"), XmlElement)
        Select Case Prop
            Case "width", "height"
                RefProp = GetAttribute(CurElt, Prop, True)
            Case "all"
                RefProp = GetAttribute(CurElt, "width", True)
                ' With "all", both the width and the height are copied.
                RefPropH = GetAttribute(CurElt, "height", True)
        End Select
        If RefProp = "" Then Exit Sub
        For Each dr As DataRow In Dt.Rows
            Elt = CType(dr("ELT"), XmlElement)
            If Elt.GetAttribute("selected") = "true" Then
                '-----------------------------------------------------------------------
                'si on modifie la hauteur des footer
                '-----------------------------------------------------------------------
                If {"line", "rectangle"}.Contains(CurElt.Name) And
                            {"line", "rectangle"}.Contains(Elt.Name) And
                            CurElt.GetAttribute("endsection") <> "" And
                            Prop = "height" Then
                    '.................no change for footer
                    Elt.SetAttribute("endsection", CurElt.GetAttribute("endsection"))
                    Elt.SetAttribute("topendsection", CurElt.GetAttribute("topendsection"))
                    '.........end no change for footer
                Else
                    Select Case Prop
                        Case "width", "height"
                            Elt.SetAttribute(Prop, RefProp)
                        Case "all"
                            Elt.SetAttribute("width", RefProp)
                            If RefPropH <> "" Then Elt.SetAttribute("height", RefPropH)
                    End Select
                End If
            End If
        Next
        DoSave = True
        Me.Refresh()
        Me.Focus()
    End Sub

    Friend Sub Plan(After As Boolean)
        If CurrentCell() Is Nothing Then Exit Sub
        PushUndo()

        Dim Elt As XmlElement
        For Each dr As Object In Dt.Rows
            Elt = CType(dr("ELT"), XmlElement)
            ' Like "true*" matches both "true" and "trueone", so the reference element is changed
            ' as well.
            If Elt.GetAttribute("selected") Like "true*" Then
                Dim NumPlan As Integer = GetAttribute(Elt, "plan", True)
                ' A missing or zero plan is treated as 1. Plans stay within 1 to 9, so a plan of 9
                ' is left unchanged when moving forward.
                If NumPlan = 0 Then NumPlan = 1
                If After And NumPlan < 9 Then NumPlan += 1
                If Not After And NumPlan > 1 Then NumPlan -= 1
                Elt.SetAttribute("plan", NumPlan)
            End If
        Next
        DoSave = True
        Me.Refresh()
        ' Raising ObjectSelection with the current cell passes the element to listeners after its
        ' plan has changed.
        RaiseEvent ObjectSelection(CType(CurrentCell()("ELT"), XmlElement))
        Me.Focus()
    End Sub

    Friend Sub Border(Type As String)
        If CurrentCell() Is Nothing Then Exit Sub
        PushUndo()

        Dim Elt As XmlElement
        For Each dr As DataRow In Dt.Rows
            Elt = CType(dr("ELT"), XmlElement)
            ' All four borders are cleared first. A Type outside all, left, top, right and bottom
            ' therefore leaves the selection with no border at all.
            If GetAttribute(Elt, "selected", False) Like "true*" Then
                Elt.RemoveAttribute("border-left")
                Elt.RemoveAttribute("border-top")
                Elt.RemoveAttribute("border-right")
                Elt.RemoveAttribute("border-bottom")
                ' Element types not in this list, such as line, only have their borders removed.
                If {"cell", "rectangle", "subreport", "chart", "polygrid", "image"}.Contains(Elt.Name.ToLower) Then
                    If {"all", "left"}.Contains(Type) Then Elt.SetAttribute("border-left", "solid;1;black")
                    If {"all", "top"}.Contains(Type) Then Elt.SetAttribute("border-top", "solid;1;black")
                    If {"all", "right"}.Contains(Type) Then Elt.SetAttribute("border-right", "solid;1;black")
                    If {"all", "bottom"}.Contains(Type) Then Elt.SetAttribute("border-bottom", "solid;1;black")
                End If
            End If
        Next
        DoSave = True
        Me.Refresh()
        RaiseEvent ObjectSelection(CType(CurrentCell()("ELT"), XmlElement))
        Me.Focus()
    End Sub

    Friend Sub PushUndo()
        DoSave = True
        ' The whole document is saved as an XML string. This must run before any change so that
        ' the snapshot holds the earlier state.
        _Undo.Push(Doc.OuterXml)
        RaiseEvent DoSaveEvent()
    End Sub

End Class
