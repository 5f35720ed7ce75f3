''' <summary>
''' PolyData against the SQL Server stand-in, as the program joins it.
''' </summary>
<Collection("Hosts")>
Public Class PolyDataTests
    Private ReadOnly H As Hosts

    Public Sub New(H As Hosts)
        Me.H = H
    End Sub

    <Fact>
    Public Sub QueriesReadWriteAndJournal()
        Dim P = H.Pold
        ' Joined as sa, the program's user is dbo.
        Assert.Equal("dbo", P.User)
        Assert.Equal(2, P.ExecuteQuery("INSERT TRADUCTION(TEXTE, LANGUE, TRADUCTION) SELECT 'Bonjour', 'Anglais', 'Hello' UNION ALL SELECT 'Merci', 'Anglais', 'Thanks'"))
        Dim Dt = P.GetDataQuery("SELECT TEXTE, TRADUCTION FROM TRADUCTION ORDER BY TEXTE")
        Assert.Equal("Thanks", Dt.Rows(1)("TRADUCTION"))
        ' With True only the schema is read: columns and no rows.
        Dim Schema = P.GetDataQuery("SELECT TEXTE, TRADUCTION FROM TRADUCTION", True)
        Assert.Equal(0, Schema.Rows.Count)
        Assert.Equal(2, Schema.Columns.Count)
        ' A failing query gives Nothing.
        Assert.Null(P.GetDataQuery("SELECT * FROM NOWHERE"))
        ' The third argument makes an empty result Nothing too.
        Assert.Null(P.GetDataQuery("SELECT * FROM TRADUCTION WHERE 1 = 0", False, True))
        Assert.Equal("Hello", P.GetDataScalar("SELECT dbo.TRAD('Bonjour', 'Anglais')"))
        Assert.Equal(H.ReportDir, P.GetParameter("Répertoire Etats"))
        ' A failing command returns -2 and is journaled with its text.
        Assert.Equal(-2, P.ExecuteQuery("UPDATE NOWHERE SET X = 1"))
        Assert.Contains("NOWHERE", H.Journal())
    End Sub

    <Fact>
    Public Sub ConfigIsPerUser()
        H.Pold.SetConfig("Couleur", "Bleu")
        ' A second SetConfig replaces the first value.
        H.Pold.SetConfig("Couleur", "Vert")
        Assert.Equal("Vert", H.Pold.GetConfig("Couleur"))
        Dim Other As New PolyData(H.Server, "MiriNix", "paul", "", False)
        Assert.Equal("paul", Other.User)
        ' Config rows are per user, so another login sees none.
        Assert.Null(Other.GetConfig("Couleur"))
        ' Setting Nothing removes the value.
        H.Pold.SetConfig("Couleur", Nothing)
        Assert.Null(H.Pold.GetConfig("Couleur"))
    End Sub

    <Fact>
    Public Sub ConditionsAndTests()
        Dim P = H.Pold
        ' "vrai" is true as it stands, the empty string is false, other text is evaluated as SQL,
        ' and "SELECT 0" is false.
        Assert.True(P.GetSQLCondition("vrai"))
        Assert.False(P.GetSQLCondition(""))
        Assert.True(P.GetSQLCondition("2 > 1"))
        Assert.False(P.GetSQLCondition("SELECT 0"))
        Assert.True(P.GetSQLCondition("IIF(1 = 1, 1, 0)"))
        Assert.Equal("7", P.GetResultTestSQL("SELECT 3 + 4").ToString)
        ' Text that does not run as SQL comes back unchanged.
        Assert.Equal("pas du SQL", P.GetResultTestSQL("pas du SQL"))
        Assert.True(Math.Abs((P.GetDate() - Now).TotalMinutes) < 2)
    End Sub
End Class
