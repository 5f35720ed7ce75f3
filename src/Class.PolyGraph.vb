' Draws a chart in Ch from a stored definition. A row's PARAMETERS text holds a graph part and a
' series part separated by "¥", and LoadData turns them into two tables. The graph table's first
' row sets the palette, the titles, the axis titles, the chart type and 3D, and it may supply an
' SQL query that is run through Pold. RefreshGraph then adds one series per series row and fills
' its points from _Data. _Data, _DtSeries, _Dr and Ct are shared between calls, so LoadData must
' run before RefreshGraph has anything to draw, and the chart type must be set before series are
' added.
Imports System.Data.OleDb
Imports System.Drawing.Color
Imports System.Windows.Forms.DataVisualization.Charting

Public Class PolyGraph

    ''' <summary>
    ''' Runs the graph's SQL query and receives the error messages written to the event log.
    ''' </summary>
    Public Pold As PolyData
    ''' <summary>
    ''' Rows plotted by RefreshGraph. They are kept between loads, so a definition with no SQL and
    ''' no passed table plots the previous data again.
    ''' </summary>
    Dim _Data As DataTable
    ''' <summary>
    ''' Definition row remembered so that RefreshGraph() can rebuild the chart from it.
    ''' </summary>
    Dim _Dr As DataRow
    ''' <summary>
    ''' One row per series: VALEUR names the series and its Y column, COLONNE names the X column,
    ''' and TITRE, INFO and COULEUR hold its flags and color.
    ''' </summary>
    Dim _DtSeries As DataTable
    ''' <summary>
    ''' Chart type given to every series that RefreshGraph adds; it is set through ChartStringType
    ''' or ChartType.
    ''' </summary>
    Dim Ct As SeriesChartType

    ''' <summary>
    ''' An empty or null PARAMETERS, or text without a "¥", leaves the chart untouched, and only the
    ''' first two split parts are read. The chart is rebuilt in its last existing area, and a
    ''' non-Nothing Data replaces whatever the SQL returns.
    ''' </summary>
    Public Sub LoadData(Dr As DataRow, Data As DataTable)
        _Dr = Dr
        If IsNull(Dr("PARAMETERS"), "") <> "" Then
            Dim DtGraph As DataTable = TablesDefinition.GetGraph
            Dim DtSeries As DataTable = TablesDefinition.GetGraphSeries
            Dim S As String() = IsNull(Dr("PARAMETERS"), "").ToString.Split("¥")
            If S.Length >= 2 Then
                GlobalFunctions.LoadDatatableWithStringValue(DtGraph, S(0), "¦", "¶")
                GlobalFunctions.LoadDatatableWithStringValue(DtSeries, S(1), "¦", "¶")
                LoadData(DtGraph, DtSeries, False, Data)
            End If
        End If
    End Sub

    Public Sub LoadData(DtGraph As DataTable, DtSeries As DataTable, NewChartArea As Boolean, Data As DataTable)

        ' With NewChartArea the index is the current count, which is the position of the area
        ' about to be added (1 area gives index 1). Otherwise it is the last area (1 area gives
        ' index 0). The area, legend and title are all named by this index so that series can find
        ' them by name.
        Dim IndexChart As Int16 = Ch.ChartAreas.Count - If(NewChartArea, 0, 1)
        If NewChartArea Then
            Ch.ChartAreas.Add(IndexChart.ToString)
            Ch.Legends.Add(IndexChart.ToString)
        Else
            ' Reusing an area drops every series and title, so the chart ends up with only this
            ' definition's series and title.
            Ch.Series.Clear()
            Ch.Titles.Clear()
            Ch.ChartAreas(IndexChart).Name = IndexChart.ToString
            Ch.Legends(IndexChart).Name = IndexChart.ToString
        End If
        Ch.Legends(IndexChart).DockedToChartArea = IndexChart.ToString

        ' Only the first graph row is read.
        Dim Query As String = IsNull(DtGraph.Rows(0)("SQL"), "")
        If Query <> "" Then _Data = Pold.GetDataQuery(Query, False, False, Nothing)

        ' A passed table wins over the query result; when neither is given, _Data keeps its old
        ' value.
        If Data IsNot Nothing Then
            _Data = Data
        End If
        _DtSeries = DtSeries

        With DtGraph.Rows(0)
            Ch.Palette = GetIndexPalette(IsNull(.Item("PALETTE"), 0))
            ' A missing font is written back into the definition row so that GetFontFromString
            ' always gets a value; the same is done for both axis fonts.
            If IsDBNull(.Item("TITRE_POLICE")) Then .Item("TITRE_POLICE") = "[Font: Name=Arial, Size=14]"
            ' The title just added is the last one: a reused area has had all titles cleared.
            Ch.Titles.Add(IndexChart.ToString)
            Ch.Titles(Ch.Titles.Count - 1).Text = IsNull(.Item("TITRE"), "")
            Ch.Titles(Ch.Titles.Count - 1).Font = GetFontFromString(.Item("TITRE_POLICE"))
            Ch.Titles(Ch.Titles.Count - 1).ForeColor = GetColor(IsNull(.Item("TITRE_POLICE_COULEUR"), ""), Color.Black)
            Ch.Titles(Ch.Titles.Count - 1).DockedToChartArea = IndexChart.ToString
            Ch.ChartAreas(IndexChart).AxisX.Title = IsNull(.Item("TITRE_X"), "")
            If IsDBNull(.Item("TITRE_X_POLICE")) Then .Item("TITRE_X_POLICE") = "[Font: Name=Arial, Size=14]"
            Ch.ChartAreas(IndexChart).AxisX.TitleFont = GetFontFromString(.Item("TITRE_X_POLICE"))
            Ch.ChartAreas(IndexChart).AxisX.TitleForeColor = GetColor(IsNull(.Item("TITRE_X_POLICE_COULEUR"), ""), Color.Black)
            ' An interval of 1 puts a label on every X value.
            Ch.ChartAreas(IndexChart).AxisX.Interval = 1
            Ch.ChartAreas(IndexChart).AxisY.Title = IsNull(.Item("TITRE_Y"), "")
            If IsDBNull(.Item("TITRE_Y_POLICE")) Then .Item("TITRE_Y_POLICE") = "[Font: Name=Arial, Size=14]"
            Ch.ChartAreas(IndexChart).AxisY.TitleFont = GetFontFromString(.Item("TITRE_Y_POLICE"))
            Ch.ChartAreas(IndexChart).AxisY.TitleForeColor = GetColor(IsNull(.Item("TITRE_Y_POLICE_COULEUR"), ""), Color.Black)
            ' Goes through the property setter, which updates Ct before RefreshGraph assigns types
            ' to the new series.
            ChartStringType = IsNull(.Item("TYPE_GRAPHIQUE"), "")
            Ch.ChartAreas(IndexChart).Area3DStyle.Enable3D = IsNull(.Item("3D"), False)

        End With
        RefreshGraph(IndexChart)

    End Sub
    ''' <summary>
    ''' Rebuilds from the remembered row with no table passed, so fresh data can come only from the
    ''' definition's SQL.
    ''' </summary>
    Public Sub RefreshGraph()

       LoadData(_Dr, Nothing)

    End Sub
    ''' <summary>
    ''' Maps a palette name to the enum, matching case exactly. Any other text, including the "0"
    ''' default used when PALETTE is null, gives None.
    ''' </summary>
    Private Function GetIndexPalette(S As String) As Int16
        Select Case S
            Case "Bright"
                Return ChartColorPalette.Bright
            Case "Grayscale"
                Return ChartColorPalette.Grayscale
            Case "Excel"
                Return ChartColorPalette.Excel
            Case "Light"
                Return ChartColorPalette.Light
            Case "Pastel"
                Return ChartColorPalette.Pastel
            Case "EarthTones"
                Return ChartColorPalette.EarthTones
            Case "SemiTransparent"
                Return ChartColorPalette.SemiTransparent
            Case "Berry"
                Return ChartColorPalette.Berry
            Case "Chocolate"
                Return ChartColorPalette.Chocolate
            Case "Fire"
                Return ChartColorPalette.Fire
            Case "SeaGreen"
                Return ChartColorPalette.SeaGreen
            Case "BrightPastel"
                Return ChartColorPalette.BrightPastel
            Case Else
                Return ChartColorPalette.None
        End Select
    End Function
    ''' <summary>
    ''' Adds series to the named area without clearing the existing ones. It stops at the first
    ''' series that fails, leaving earlier series drawn and later ones skipped.
    ''' </summary>
    Public Sub RefreshGraph(ChartAreaIndex As Short)
        If _Data Is Nothing Then
            Exit Sub
        End If

        For Each Dr As DataRow In _DtSeries.Rows
            If IsNull(Dr("VALEUR"), "") <> "" Then


                Dim Serie As Series
                Try
                    ' The series is named by VALEUR. Adding a name already in the collection
                    ' throws, which is logged and ends the whole refresh.
                    Serie = Ch.Series.Add(Dr("VALEUR"))
                Catch ex As Exception
                    WriteErrorInEventLog(Pold, "Graph:" & ex.Message)
                    Exit Sub
                End Try
                Serie.ChartArea = ChartAreaIndex.ToString
                Serie.IsValueShownAsLabel = IsNull(Dr("INFO"), False)
                Serie.Legend = ChartAreaIndex.ToString
                Try
                    Serie.ChartType = Ct
                    Select Case Serie.ChartType
                        Case SeriesChartType.Bubble, SeriesChartType.Pie, SeriesChartType.Pyramid, SeriesChartType.Radar
                            ' For bubble, pie, pyramid and radar charts, the title docked to this
                            ' area is moved to the top left. First throws if no such title exists,
                            ' and that is caught below.
                            Ch.Titles.First(Function(T) T.DockedToChartArea = ChartAreaIndex.ToString).Alignment = ContentAlignment.TopLeft

                    End Select
                Catch ex As Exception
                    WriteErrorInEventLog(Pold, "Graph2:" & ex.Message)
                    Exit Sub
                End Try
                If Not IsDBNull(Dr("COULEUR")) Then
                    ' AliceBlue is passed to GetColor as the default color.
                    Serie.Color = GetColor(Dr("COULEUR"), Color.AliceBlue)
                End If

                ' Points are added only when both named columns exist in _Data; otherwise the
                ' series stays empty.
                If _Data.Columns.Contains(IsNull(Dr("COLONNE"), "")) And _Data.Columns.Contains(IsNull(Dr("VALEUR"), "")) Then
                    For Each DrData As DataRow In _Data.Rows

                        ' With TITRE set, each row gives an X from COLONNE (null becomes "") and a
                        ' Y from VALEUR (null becomes 0), so a row {X="Jan", Y=null} becomes point
                        ' ("Jan", 0). Otherwise only Y is added, and points are placed by
                        ' position.
                        If IsNull(Dr("TITRE"), False) Then

                            Serie.Points.AddXY(IsNull(DrData(Dr("COLONNE")), ""), New Object() {IsNull(DrData(Dr("VALEUR")), 0)})
                        Else
                            Serie.Points.AddY(New Object() {IsNull(DrData(Dr("VALEUR")), 0)})
                        End If
                    Next
                End If
            End If
        Next

    End Sub
    Private Sub Ch_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Ch.MouseDoubleClick
        ' With no titles, Titles(0) would throw.
        If Ch.Titles.Count = 0 Then Exit Sub
        Dim P As ElementPosition = Ch.Titles(0).Position
        If P.X <= e.X And P.X + P.Width >= e.X And P.Y <= e.Y And P.Y + P.Height >= e.Y Then
            MsgBox("")
        End If
    End Sub
    ''' <summary>
    ''' Action is compared in lower case, and only the print action is handled: it shows page setup,
    ''' then prints with the print dialog. Other actions do nothing.
    ''' </summary>
    Public Sub PolyMenu(Action As String)
        If Ch Is Nothing Then
            Exit Sub
        End If
        Select Case Action.ToLower
            Case "__graph__print"

                Ch.Printing.PageSetup()
                Ch.Printing.Print(True)

            Case Else

        End Select
    End Sub
    ''' <summary>
    ''' Setting Data or Series does not redraw; RefreshGraph must be called afterwards.
    ''' </summary>
    Public Property Data As DataTable
        Get
            Return _Data
        End Get
        Set(value As DataTable)
            _Data = value
        End Set
    End Property
    Public Property Series As DataTable
        Get
            Return _DtSeries
        End Get
        Set(value As DataTable)
            _DtSeries = value
        End Set
    End Property
    ''' <summary>
    ''' Works on the first title only, which after LoadData is the current definition's title. The
    ''' setter creates a title when there is none.
    ''' </summary>
    Public Property Title As String
        Get
            If Ch.Titles.Count > 0 Then
                Return Ch.Titles(0).Text
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            If Ch.Titles.Count = 0 Then
                Ch.Titles.Add("Title1")
            End If
            Ch.Titles(0).Text = value
        End Set
    End Property
    ''' <summary>
    ''' Applies to the first chart area only; setting it with no area does nothing.
    ''' </summary>
    Public Property TitleX As String
        Get
            If Ch.ChartAreas.Count > 0 Then
                Return Ch.ChartAreas(0).AxisX.Title
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            If Ch.ChartAreas.Count > 0 Then
                Ch.ChartAreas(0).AxisX.Title = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same rules as TitleX, applied to the Y axis of the first area.
    ''' </summary>
    Public Property TitleY As String
        Get
            If Ch.ChartAreas.Count > 0 Then
                Return Ch.ChartAreas(0).AxisY.Title
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            If Ch.ChartAreas.Count > 0 Then
                Ch.ChartAreas(0).AxisY.Title = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter reports the type of the first series actually drawn, not Ct, so it returns ""
    ''' before any series exists.
    ''' </summary>
    Public Property ChartStringType As String
        Get
            If Ch.Series.Count > 0 Then
                Return Ch.Series(0).ChartType.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)

            ' An empty name means Bar. Names are matched case-insensitively, and an unknown name
            ' leaves the current type unchanged.
            If value = "" Then value = "Bar"
            Select Case value.ToLower
                Case "point"
                    ChartType = SeriesChartType.Point
                Case "fastpoint"
                    ChartType = SeriesChartType.FastPoint

                Case "bubble"
                    ChartType = SeriesChartType.Bubble

                Case "line"
                    ChartType = SeriesChartType.Line
                Case "spline"
                    ChartType = SeriesChartType.Spline
                Case "stepline"
                    ChartType = SeriesChartType.StepLine
                Case "fastline"
                    ChartType = SeriesChartType.FastLine

                Case "bar"
                    ChartType = SeriesChartType.Bar
                Case "stackedbar"
                    ChartType = SeriesChartType.StackedBar
                Case "stackedbar100"
                    ChartType = SeriesChartType.StackedBar100

                Case "column"
                    ChartType = SeriesChartType.Column
                Case "stackedcolumn"
                    ChartType = SeriesChartType.StackedColumn
                Case "stackedcolumn100"
                    ChartType = SeriesChartType.StackedColumn100

                Case "area"
                    ChartType = SeriesChartType.Area
                Case "splinearea"
                    ChartType = SeriesChartType.SplineArea
                Case "stackedarea"
                    ChartType = SeriesChartType.StackedArea
                Case "stackedarea100"
                    ChartType = SeriesChartType.StackedArea100

                Case "pie"
                    ChartType = SeriesChartType.Pie
                Case "doughnut"
                    ChartType = SeriesChartType.Doughnut

                Case "stock"
                    ChartType = SeriesChartType.Stock
                Case "candlestick"
                    ChartType = SeriesChartType.Candlestick
                Case "range"
                    ChartType = SeriesChartType.Range
                Case "splinerange"
                    ChartType = SeriesChartType.SplineRange
                Case "rangebar"
                    ChartType = SeriesChartType.RangeBar
                Case "rangecolumn"
                    ChartType = SeriesChartType.RangeColumn

                Case "radar"
                    ChartType = SeriesChartType.Radar
                Case "polar"
                    ChartType = SeriesChartType.Polar

                Case "errorbar"
                    ChartType = SeriesChartType.ErrorBar
                Case "boxplot"
                    ChartType = SeriesChartType.BoxPlot

                Case "renko"
                    ChartType = SeriesChartType.Renko

                Case "threelinebreak"
                    ChartType = SeriesChartType.ThreeLineBreak

                Case "kagi"
                    ChartType = SeriesChartType.Kagi

                Case "pointandfigure"
                    ChartType = SeriesChartType.PointAndFigure
                Case "funnel"
                    ChartType = SeriesChartType.Funnel
                Case "pyramid"
                    ChartType = SeriesChartType.Pyramid

            End Select


        End Set
    End Property
    ''' <summary>
    ''' The value is only stored; it reaches series the next time RefreshGraph adds them.
    ''' </summary>
    Public Property ChartType As SeriesChartType
        Get
            Return Ct
        End Get
        Set(value As SeriesChartType)
            Ct = value


        End Set
    End Property


End Class
