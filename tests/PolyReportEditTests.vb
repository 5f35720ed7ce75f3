''' <summary>
''' A host editing a report's layout through the public members of PolyReportBuild, the
''' control built as Actions.LoadPolyReport builds it, elements marked selected = "true".
''' </summary>
<Collection("Hosts")>
Public Class PolyReportEditTests
    Private ReadOnly H As Hosts

    Public Sub New(H As Hosts)
        Me.H = H
    End Sub

    ' Page header: a bordered title, a rich-text cell holding {NOM}, a field cell; one detail row
    ' holding {__CACHE}. Both sections have a backcolor, so they are rows of Dt too.
    Private Function Load(Id As String) As PolyReportBuild
        ' Removes every ID with this prefix, so the copy that EditAndSave makes goes too, and each
        ' test starts from this XML.
        H.Exec("DELETE FROM POLYREPORT WHERE ID LIKE @P0", Id & "%")
        H.Exec("INSERT INTO POLYREPORT (ID, XML) VALUES (@P0, @P1)", Id,
               "<polyreport><params><sql>SELECT 'Alpha' AS NOM, 2 AS QTE, 1 AS __CACHE</sql><printersetting><marge left=""10"" top=""10"" right=""10"" bottom=""10"" /></printersetting></params>" &
               "<pageheader height=""20"" backcolor=""White""><cell left=""0"" top=""0"" width=""60"" height=""8"" border-left=""solid;1;Red"" hidden="""">Titre</cell>" &
               "<cell left=""100"" top=""0"" width=""60"" height=""8"">{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\f0\fs20 \{NOM\}\par}</cell>" &
               "<cell left=""100"" top=""10"" width=""60"" height=""8"">{pagenumber}</cell></pageheader>" &
               "<details height=""10""><detail height=""10"" backcolor=""White"" keepunit=""false""><cell left=""0"" top=""0"" width=""50"" height=""8"">{__CACHE}</cell></detail></details></polyreport>")
        Dim Drp = New Actions(H.Pold).GetPolyReportParams().NewRow
        Drp("ID") = Id
        ' FILTER is null on a new row, so an empty filter is passed.
        Return New PolyReportBuild(Drp("ID"), IsNull(Drp("FILTER"), ""), H.Pold, Drp, Nothing, Nothing, 0)
    End Function

    Private Function Cell(P As PolyReportBuild, Text As String) As XmlElement
        ' InnerText of the rich-text cell includes its RTF, so searching for "NOM" finds it.
        ' Throws when no cell matches.
        Return P.Dt.Select().Select(Function(r) CType(r("ELT"), XmlElement)).First(Function(e) e.Name = "cell" And e.InnerText.Contains(Text))
    End Function

    <Fact>
    Public Sub EditAndSave()
        Dim P = Load("EDIT-SAVE")
        Dim Saves As Integer, Shown As XmlElement = Nothing
        AddHandler P.DoSaveEvent, Sub() Saves += 1
        AddHandler P.ObjectSelection, Sub(E) Shown = E
        Cell(P, "Titre").SetAttribute("selected", "true")
        ' ApplyProperty on the selected cell sets DoSave, raises DoSaveEvent once and reports the
        ' edited element through ObjectSelection.
        P.ApplyProperty("BorderColor", "Blue")
        Assert.True(P.DoSave)
        Assert.Equal(1, Saves)
        Assert.Same(Cell(P, "Titre"), Shown)
        ' Save clears DoSave and writes the document without editing and layout attributes such as
        ' selected, printy, keepunit and hidden.
        P.Save()
        Assert.False(P.DoSave)
        Dim Xml As String = H.Scalar("SELECT XML FROM POLYREPORT WHERE ID = 'EDIT-SAVE'")
        Assert.Contains("border-left=""solid;1;Blue""", Xml)
        For Each Gone In {"selected=", "printy=", "keepunit=", "hidden=", "<details height"}
            Assert.DoesNotContain(Gone, Xml)
        Next
        ' The previous XML is kept in XML_SAVE.
        Assert.Contains("solid;1;Red", H.Scalar("SELECT XML_SAVE FROM POLYREPORT WHERE ID = 'EDIT-SAVE'"))
        P.Id = "EDIT-SAVE-COPY"
        ' Changing Id and saving writes the same XML under the new ID.
        P.Save()
        Assert.Equal(Xml, H.Scalar("SELECT XML FROM POLYREPORT WHERE ID = 'EDIT-SAVE-COPY'"))
    End Sub

    <Fact>
    Public Sub ApplyPropertyOnSelectionAndRichText()
        Dim P = Load("EDIT-APPLY")
        Dim Rtf = Cell(P, "NOM")
        For Each E In {Cell(P, "Titre"), Rtf}
            E.SetAttribute("selected", "true")
        Next
        P.ApplyProperty("bordercolor", "Blue")
        ' bordercolor recolours the existing border and keeps its style and width.
        Assert.Equal("solid;1;Blue", Cell(P, "Titre").GetAttribute("border-left"))
        ' The rich-text cell had no border and is given none.
        Assert.False(Rtf.HasAttribute("border-left"))
        P.ApplyProperty("forecolor", "Green")
        P.ApplyProperty("font-weight", "bold")
        Assert.Equal("Green", Cell(P, "Titre").GetAttribute("forecolor"))
        ' Cells that are not selected stay untouched.
        Assert.False(Cell(P, "pagenumber").HasAttribute("forecolor"))
        ' the rich text follows: bold and green with the attribute, plain again once it is removed
        Dim R As New PolyReportRTB
        ' The attribute is also written into the cell's RTF, so it is read back through a
        ' rich-text box.
        R.Rtf = Rtf.InnerXml
        R.Select(1, 1)
        Assert.True(R.SelectionFont.Bold)
        Assert.Equal(Color.Green.ToArgb, R.SelectionColor.ToArgb)
        ' An empty value removes the attribute and reverts the RTF.
        P.ApplyProperty("font-weight", "")
        Assert.False(Cell(P, "Titre").HasAttribute("font-weight"))
        R.Rtf = Rtf.InnerXml
        R.Select(1, 1)
        Assert.False(R.SelectionFont.Bold)
        ' Each of the four ApplyProperty calls stored one undo state.
        Assert.Equal(4, P._Undo.Count)
    End Sub

    <Fact>
    Public Sub UndoRedo()
        Dim P = Load("EDIT-UNDO")
        ' With no current cell, Uniform changes nothing and stores no undo state.
        P.Uniform("width")
        Cell(P, "Titre").SetAttribute("selected", "true")
        Dim S0 = P.Doc.OuterXml
        P.ApplyProperty("forecolor", "Red")
        Dim S1 = P.Doc.OuterXml
        P.ApplyProperty("forecolor", "")
        Dim S2 = P.Doc.OuterXml
        ' DoSaveMassModification adds no undo state here.
        P.DoSaveMassModification()
        Assert.Equal(2, P._Undo.Count)
        P.Undo()
        Assert.Equal(S1, P.Doc.OuterXml)
        P.Undo()
        Assert.Equal(S0, P.Doc.OuterXml)
        P.Undo()
        ' Undo past the oldest state leaves the document as it is, and Redo past the newest does
        ' the same.
        Assert.Equal(S0, P.Doc.OuterXml)
        P.Redo()
        Assert.Equal(S1, P.Doc.OuterXml)
        P.Redo()
        Assert.Equal(S2, P.Doc.OuterXml)
        P.Redo()
        Assert.Equal(S2, P.Doc.OuterXml)
        ' Undo after Redo goes back one state again.
        P.Undo()
        Assert.Equal(S1, P.Doc.OuterXml)
    End Sub

    <Fact>
    Public Sub FieldsSelectionAndHitTests()
        Dim P = Load("EDIT-FIND")
        ' With True, True the list starts with "LIST:" and includes __CACHE. Only the first 29
        ' characters are compared.
        Assert.Equal("LIST:NOM;QTE;__CACHE;__par__1", P.GetListOfField(True, True).Substring(0, 29))
        Dim L = P.GetListOfField(False, False)
        Assert.StartsWith("NOM;QTE;__par__1;", L)
        ' With False, False, __CACHE is left out and the list ends with user and getdate.
        Assert.EndsWith(";user;getdate", L)
        Assert.False(P.CurrentCellIsField())
        ' the first "true" becomes the reference element
        For Each T In {"Titre", "pagenumber", "__CACHE"}
            Cell(P, T).SetAttribute("selected", "true")
        Next
        Assert.Same(Cell(P, "Titre"), P.CurrentElement())
        ' The first "true" found becomes "trueone", marking it as the current element.
        Assert.Equal("trueone", Cell(P, "Titre").GetAttribute("selected"))
        Assert.False(P.CurrentCellIsField())
        Assert.Equal(3, P.CurrentSelectedCells().Count)
        Cell(P, "Titre").SetAttribute("selected", "true")
        ' Moving "trueone" to the __CACHE cell makes it current, and its text is a field.
        Cell(P, "__CACHE").SetAttribute("selected", "trueone")
        Assert.True(P.CurrentCellIsField())
        Assert.Same(P.GetDrByElement(Cell(P, "__CACHE")), P.CurrentCell())
        P.DeselectAll()
        Assert.Empty(P.CurrentSelectedCells())
        Assert.Null(P.CurrentElement())
        ' hit tests: inside a cell of the page header the cell wins over its section, the one
        ' further right over the one at the left; a section holds the Y below its top
        Dim Pg = P.GetDrByElement(Cell(P, "pagenumber"))
        ' The detail row of page 1.
        Dim Dh = P.Dt.Select("PAGE = 1").First(Function(r) r("ELT").Name = "detail")
        Assert.Same(Pg, P.GetDrByPosition(Pg("X") + 2, Pg("Y") + 2))
        Assert.Same(Cell(P, "pagenumber"), P.GetElementByPosition(Pg("X") + 2, Pg("Y") + 2))
        ' To the right of the cell, the point falls back to the page header section.
        Assert.Equal("pageheader", P.GetElementByPosition(Pg("X") + Pg("W") + 20, Pg("Y") + 2).Name)
        ' A point near the origin hits no row.
        Assert.Null(P.GetDrByPosition(5, 5))
        ' Just above the detail, the page header holds the Y.
        Assert.Equal("pageheader", P.GetSectionElementByY(Dh("Y") - 2, True).Name)
        Assert.Same(Dh, P.GetSectionDrByY(Dh("Y") + 2, False))
        ' No section holds Y 5.
        Assert.Null(P.GetSectionElementByY(5, False))
    End Sub
End Class
