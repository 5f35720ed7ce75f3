''' <summary>
''' The rules the service jobs rest on (GlobalFunctions).
''' </summary>
<Collection("Hosts")>
Public Class RulesTests
    Private ReadOnly H As Hosts

    Public Sub New(H As Hosts)
        Me.H = H
    End Sub

    Private Shared Function Prog(Type As String, Optional Frequence As Object = Nothing, Optional Application As Object = Nothing, Optional Heure As Object = Nothing, Optional Jour As String = "") As DataRow
        ' Frequence, Application and Heure left as Nothing become DBNull. Jour names a day column
        ' to check, such as "LUNDI".
        Dim Dt = TablesDefinition.GetProgAction()
        Dim Dr = Dt.NewRow
        Dr("TYPE_FREQUENCE") = Type
        Dr("FREQUENCE") = If(Frequence, DBNull.Value)
        Dr("DATE_APPLICATION") = If(Application, DBNull.Value)
        Dr("HEURE") = If(Heure, DBNull.Value)
        If Jour <> "" Then Dr(Jour) = True
        Dt.Rows.Add(Dr)
        Return Dr
    End Function

    <Fact>
    Public Sub NextExecutionByFrequency()
        Dim Today As Date = Now.Date
        Dim M As Date = NextProgExecution(Prog("Minute", 5, Today))
        ' A five-minute frequency gives a run within 300 seconds, on a minute that is a multiple
        ' of 5.
        Assert.InRange((M - Now).TotalSeconds, 0, 300)
        Assert.Equal(0, M.Minute Mod 5)
        ' A daily run applied three days ago at 06:00 is next due tomorrow at 06:00.
        Assert.Equal(Today.AddDays(1).AddHours(6), NextProgExecution(Prog("Jour", Nothing, Today.AddDays(-3).AddHours(6))))
        ' Fourteen days after a weekly start falls on today at midnight, which is already past, so
        ' the next run is a week on.
        Assert.Equal(Today.AddDays(7), NextProgExecution(Prog("Semaine", 1, Today.AddDays(-14))))
        ' The expected date is counted from the application date, so month ends clamp as the code
        ' does. On 30 April, two months back is 28 February, plus three months is 28 May, not 30
        ' May.
        Assert.Equal(Today.AddMonths(-2).AddMonths(3), NextProgExecution(Prog("Mois", 3, Today.AddMonths(-2))))
        Assert.Equal(Today.AddYears(2), NextProgExecution(Prog("Année", 2, Today)))
        ' "Jamais" yields the D31() value.
        Assert.Equal(D31(), NextProgExecution(Prog("Jamais", 1, Today)))
    End Sub

    <Fact>
    Public Sub NextExecutionOnCheckedDays()
        ' The array follows DayOfWeek order, Sunday being 0, so Days(Today.DayOfWeek) is today's
        ' column.
        Dim Days = {"DIMANCHE", "LUNDI", "MARDI", "MERCREDI", "JEUDI", "VENDREDI", "SAMEDI"}
        Dim Today As Date = Now.Date
        ' Only the time of day of HEURE counts: tomorrow's column checked at 08:30 gives tomorrow
        ' at 08:30.
        Assert.Equal(Today.AddDays(1).AddHours(8).AddMinutes(30), NextProgExecution(Prog("Aucune", Nothing, Nothing, New Date(2000, 1, 1, 8, 30, 0), Days((Today.DayOfWeek + 1) Mod 7))))
        ' Today's time is past, so the run is a week later.
        Assert.Equal(Today.AddDays(7), NextProgExecution(Prog("Aucune", Nothing, Nothing, New Date(2000, 1, 1), Days(Today.DayOfWeek))))
        ' With no day checked, the result is D31().
        Assert.Equal(D31(), NextProgExecution(Prog("Aucune", Nothing, Nothing, New Date(2000, 1, 1))))
    End Sub

    <Fact>
    Public Sub StringValuesFillColumnsByPosition()
        Dim Dt As New DataTable
        Dt.Columns.Add("A")
        Dt.Columns.Add("B", GetType(Boolean))
        Dt.Columns.Add("C", GetType(Byte()))
        ' The bytes come from space-separated numbers, and the fourth field, with no column, is
        ' ignored. "peut-être" is not a Boolean, so B stays DBNull. Four ¦ segments yield three
        ' rows, and the third has no A value.
        LoadDatatableWithStringValue(Dt, "x¶true¶1 2 255¶ignoré¦y¶peut-être¦sans séparateur¦¶¶")
        Assert.Equal(3, Dt.Rows.Count)
        Assert.Equal({"x", "True"}, {Dt.Rows(0)("A").ToString, Dt.Rows(0)("B").ToString})
        Assert.Equal(New Byte() {1, 2, 255}, Dt.Rows(0)("C"))
        Assert.Equal("y", Dt.Rows(1)("A"))
        Assert.True(IsDBNull(Dt.Rows(1)("B")))
        Assert.True(IsDBNull(Dt.Rows(2)("A")))
    End Sub

    <Fact>
    Public Sub TableToTextFile()
        Dim Dt As New DataTable
        Dt.Columns.Add("NOM")
        Dt.Columns.Add("CACHE")
        Dt.Columns.Add("AGE", GetType(Integer))
        Dt.Rows.Add("Ana", "x", 30)
        Dt.Rows.Add("Bo", "y", DBNull.Value)
        Dim F As String = H.Folder & "\texte\table.txt"
        ' The tab separator is spelled "VBTAB", CACHE is left out, and a null AGE writes nothing
        ' after the separator.
        SaveDataTableToFile(Dt, F, False, True, "VBTAB", False, Nothing, New List(Of String) From {"CACHE"})
        Assert.Equal({"NOM" & vbTab & "AGE", "Ana" & vbTab & "30", "Bo" & vbTab}, File.ReadAllLines(Path.Combine(H.Folder, "texte", "table.txt")))
        Assert.True(SaveDataTableToFile(Dt, F, False, False, ";"))
        Assert.Equal("Bo;y;", File.ReadAllLines(Path.Combine(H.Folder, "texte", "table.txt"))(1))
        ' The third argument appends, so the two rows are written again after the ones already
        ' there.
        Assert.True(SaveDataTableToFile(Dt, F, True, False, ";"))
        Assert.Equal({"Ana;x;30", "Bo;y;", "Ana;x;30", "Bo;y;"}, File.ReadAllLines(Path.Combine(H.Folder, "texte", "table.txt")))
        ' A null table counts as success, while an empty path fails.
        Assert.True(SaveDataTableToFile(CType(Nothing, DataTable), F))
        Assert.False(SaveDataTableToFile(Dt, ""))
    End Sub

    <Fact>
    Public Sub NumericColumns()
        Assert.True(ColumnIsNumeric(New DataColumn("D", GetType(Double))))
        Assert.True(ColumnIsNumeric(New DataColumn("S", GetType(Short))))
        Assert.False(ColumnIsNumeric(New DataColumn("T", GetType(String))))
        Dim Dt As New DataTable
        Dt.Columns.Add("M", GetType(Decimal))
        Dt.Rows.Add(0D)
        Dt.Rows.Add(12.5D)
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
            ' The values 0 and 12.5 need one decimal, giving "N1" under fr-FR too.
            Assert.Equal("N1", GetStandardFormatDecimal(Dt, "M"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub ConditionsAndFunctions()
        ' "Vrai" and "" become literal True and False. IIF and CASE get a SELECT, and any other
        ' comparison is wrapped in CONVERT(Bit, CASE … END).
        Assert.Equal("True", GetSQLStringCondition("Vrai", False))
        Assert.Equal("False", GetSQLStringCondition("", False))
        Assert.Equal("SELECT IIF(A > 1, 1, 0)", GetSQLStringCondition("IIF(A > 1, 1, 0)", False))
        Assert.Equal("SELECT CASE A WHEN 1 THEN 1 END", GetSQLStringCondition("CASE A WHEN 1 THEN 1 END", False))
        Assert.Equal("SELECT CONVERT(Bit, CASE WHEN A > 1 THEN 1 ELSE 0 END)", GetSQLStringCondition("A > 1", False))
        Assert.True(GetSQLCondition(H.Pold, "not false"))
        Assert.False(GetSQLCondition(H.Pold, "NOT YES"))
        ' The comparison is evaluated by the database, whose collation here treats 'a' and 'A' as
        ' equal.
        Assert.True(GetSQLCondition(H.Pold, "'a' = 'A'"))
        ' An expression is computed, a SELECT runs, and text that is neither comes back unchanged.
        Assert.Equal(1.5D, CDec(CompileFunction(H.Pold, "(3/2)")))
        Assert.Equal("abc", CompileFunction(H.Pold, "SELECT 'abc'"))
        Assert.Equal("texte libre", CompileFunction(H.Pold, "texte libre"))
        ' Only the outermost braces are taken, keeping any nested braces in the result, and "x",
        ' found twice, is returned once.
        Assert.Equal({"x", "y{z}"}, GetAccodance("a{x}b{y{z}}{x}").ToArray)
        Assert.Empty(GetAccodance("rien"))
    End Sub
End Class
