''' <summary>
''' The PolyGraph chart control, loaded from a definition string or from tables, with its SQL
''' or given data, refreshed, and printed from its menu.
''' </summary>
<Collection("Hosts")>
Public Class PolyGraphTests
    Private ReadOnly H As Hosts

    Public Sub New(H As Hosts)
        Me.H = H
    End Sub

    ''' <summary>
    ''' A row holding a definition string: graph columns, "¥", series rows (columns "¶", rows "¦").
    ''' </summary>
    Private Shared Function Definition(Graph As String, Series As String) As DataRow
        Dim T As New DataTable
        T.Columns.Add("PARAMETERS")
        Return T.Rows.Add(Graph & "¥" & Series)
    End Function

    <Fact>
    Public Sub LoadsGivenDataAndPrintsFromItsMenu()
        Dim Mark As String = Now.Ticks.ToString
        Dim Data As New DataTable
        Data.Columns.Add("MOIS")
        Data.Columns.Add("MONTANT", GetType(Decimal))
        Data.Rows.Add("Janvier", 12)
        Data.Rows.Add("Fevrier", 30)
        Dim G As New PolyGraph With {.Pold = H.Pold}
        G.LoadData(Definition("¶Line¶Ventes " & Mark & "¶¶¶Mois¶¶¶Euros¶¶¶¶¦", "MOIS¶MONTANT¶true¶true¶Red¦"), Data)
        Assert.Equal({"Ventes " & Mark, "Mois", "Euros", "Line"}, {G.Title, G.TitleX, G.TitleY, G.ChartStringType})
        Assert.Same(Data, G.Data)
        Assert.Equal({"Janvier", "Fevrier"}, G.Ch.Series(0).Points.Select(Function(p) p.AxisLabel).ToArray)
        ' The page setup and print dialogs are modal: a timer on this thread clicks their OK.
        Dim Dialogs As New List(Of String)
        Dim Tm As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler Tm.Tick, Sub()
                                For Each F As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(x) x.AcceptButton IsNot Nothing).ToList
                                    Dialogs.Add(F.Text)
                                    F.AcceptButton.PerformClick()
                                Next
                            End Sub
        Tm.Start()
        G.PolyMenu("__graph__print")
        Tm.Stop()
        Assert.Equal({"Page Setup", "Print"}, Dialogs)
        Assert.NotNull(Hosts.PrintedPdf("Ventes " & Mark))
    End Sub

    <Fact>
    Public Sub SqlRefreshAreasAndSeriesRules()
        Dim Lang As String = "graphe-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        For Each T In {"a", "b"}
            H.Exec("INSERT TRADUCTION(TEXTE, LANGUE) VALUES (@P0, @P1)", T, Lang)
        Next
        Dim G As New PolyGraph With {.Pold = H.Pold}
        ' An empty type draws bars; a series without value column is skipped; a second series on
        ' the same column stops the list.
        G.LoadData(Definition("SELECT TEXTE, COUNT(*) AS NB FROM TRADUCTION WHERE LANGUE = '" & Lang & "' GROUP BY TEXTE ORDER BY TEXTE¶¶Comptes¶¦",
                              "TEXTE¶¶true¶¶¦TEXTE¶NB¶true¶¶Blue¦TEXTE¶NB¶¶¶¦TEXTE¶TEXTE¶¶¶¦"), Nothing)
        Assert.Equal("Bar", G.ChartStringType)
        Assert.Equal({"NB"}, G.Ch.Series.Select(Function(s) s.Name).ToArray)
        Assert.Equal(Color.Blue.ToArgb, G.Ch.Series(0).Color.ToArgb)
        Assert.Equal({1.0, 1.0}, G.Ch.Series(0).Points.Select(Function(p) p.YValue).ToArray)
        ' RefreshGraph runs the SQL again.
        H.Exec("INSERT TRADUCTION(TEXTE, LANGUE) VALUES ('a', @P0)", Lang)
        G.RefreshGraph()
        Assert.Equal({2.0, 1.0}, G.Ch.Series(0).Points.Select(Function(p) p.YValue).ToArray)
        ' From tables, in a new area: the given data replaces the SQL's, points by position, a pie
        ' moves its title to the left, the axis titles go to the new area.
        Dim DtGraph As DataTable = TablesDefinition.GetGraph, DtSeries As DataTable = TablesDefinition.GetGraphSeries
        DtGraph.Rows.Add("SELECT 1 AS X, 1 AS Y", "Pie", "Part", Nothing, Nothing, "Lettres", Nothing, Nothing, "Nombre")
        DtSeries.Rows.Add("X", "Y")
        Dim Data As New DataTable
        Data.Columns.Add("X")
        Data.Columns.Add("Y", GetType(Integer))
        Data.Rows.Add("u", 3)
        Data.Rows.Add("v", 4)
        G.LoadData(DtGraph, DtSeries, True, Data)
        Assert.Equal({"0", "1"}, G.Ch.ChartAreas.Select(Function(a) a.Name).ToArray)
        Assert.Equal({"NB|0|2", "Y|1|2"}, G.Ch.Series.Select(Function(s) s.Name & "|" & s.ChartArea & "|" & s.Points.Count).ToArray)
        Assert.Equal({"", ""}, G.Ch.Series(1).Points.Select(Function(p) p.AxisLabel).ToArray)
        Assert.Equal(ContentAlignment.TopLeft, G.Ch.Titles(1).Alignment)
        Assert.Equal({"|", "Lettres|Nombre"}, G.Ch.ChartAreas.Select(Function(a) a.AxisX.Title & "|" & a.AxisY.Title).ToArray)
        ' Refreshing reloads the stored definition into the last area.
        G.RefreshGraph()
        Assert.Equal({"NB|1|2"}, G.Ch.Series.Select(Function(s) s.Name & "|" & s.ChartArea & "|" & s.Points.Count).ToArray)
        Assert.Equal("Comptes", G.Title)
    End Sub
End Class
