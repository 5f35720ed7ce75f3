' Stands in for System.Windows.Forms.DataVisualization.Charting (Mono's is not implemented):
' the Chart control and its printing, written from PolyGraph's calls. It draws plainly: titles,
' legend, axis titles, and each series as bars, lines, points or a pie.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Class Chart
        Inherits Control
        Implements ISupportInitialize

        Public Property ChartAreas As New ChartNamedElementCollection(Of ChartArea)
        Public Property Legends As New ChartNamedElementCollection(Of Legend)
        Public Property Series As New ChartNamedElementCollection(Of Series)
        Public Property Titles As New ChartNamedElementCollection(Of Title)
        Public Property Palette As ChartColorPalette = ChartColorPalette.BrightPastel
        ''' <summary>
        ''' The background is always filled flat with BackColor; BackGradientStyle is kept but never
        ''' read when drawing, whereas the library paints the gradient.
        ''' </summary>
        Public Property BackGradientStyle As GradientStyle
        Public ReadOnly Property Printing As PrintingManager

        Public Sub New()
            BackColor = Color.White
            ResizeRedraw = True
            Printing = New PrintingManager(Me)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Sub SaveImage(Stream As Stream, Format As ChartImageFormat)
            Using Bmp As New Bitmap(Math.Max(Width, 1), Math.Max(Height, 1))
                Using G As Graphics = Graphics.FromImage(Bmp)
                    Draw(G, New Rectangle(0, 0, Bmp.Width, Bmp.Height))
                End Using
                Select Case Format
                    Case ChartImageFormat.Jpeg : Bmp.Save(Stream, ImageFormat.Jpeg)
                    Case ChartImageFormat.Bmp : Bmp.Save(Stream, ImageFormat.Bmp)
                    Case ChartImageFormat.Gif : Bmp.Save(Stream, ImageFormat.Gif)
                    Case Else : Bmp.Save(Stream, ImageFormat.Png)
                End Select
            End Using
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Draw(e.Graphics, ClientRectangle)
        End Sub

        Private Function PaletteColor(Index As Integer) As Color
            Dim Names As String
            Select Case Palette
                Case ChartColorPalette.Grayscale : Names = "DimGray,DarkGray,Gray,Silver,Black,Gainsboro"
                Case ChartColorPalette.Excel : Names = "SteelBlue,Brown,OliveDrab,Indigo,Teal,Orange"
                Case ChartColorPalette.Pastel, ChartColorPalette.Light : Names = "SkyBlue,LightGreen,Plum,Khaki,LightSalmon,PaleTurquoise"
                Case ChartColorPalette.EarthTones, ChartColorPalette.Chocolate : Names = "Sienna,DarkGoldenrod,Peru,OliveDrab,Chocolate,Tan"
                Case ChartColorPalette.Berry : Names = "BlueViolet,MediumOrchid,RoyalBlue,MediumVioletRed,Purple,SlateBlue"
                Case ChartColorPalette.Fire : Names = "Gold,Red,DeepPink,Crimson,DarkOrange,Firebrick"
                Case ChartColorPalette.SeaGreen : Names = "SeaGreen,MediumAquamarine,SteelBlue,DarkCyan,CadetBlue,MediumSeaGreen"
                Case ChartColorPalette.Bright : Names = "Green,Blue,Purple,Lime,Fuchsia,Teal"
                ' SemiTransparent has no case of its own and falls here, taking these opaque
                ' default colours, while the library's SemiTransparent palette uses translucent
                ' colours.
                Case Else : Names = "DodgerBlue,Orange,Crimson,MediumSeaGreen,Gold,SlateBlue"
            End Select
            Dim A As String() = Names.Split(","c)
            Return Color.FromName(A(Index Mod A.Length))
        End Function

        Private Function IsKind(T As SeriesChartType, ParamArray Kinds As String()) As Boolean
            Return Kinds.Any(Function(K) T.ToString.Contains(K))
        End Function

        ' Draws the whole chart into R: titles on top, then one band per chart area.
        Friend Sub Draw(G As Graphics, R As Rectangle)
            Using Br As New SolidBrush(BackColor)
                G.FillRectangle(Br, R)
            End Using
            G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim Y As Single = R.Top + 4
            For Each T As Title In Titles.Where(Function(X) X.Text <> "")
                Dim TF As Font = If(T.Font, Font)
                Dim Sz As SizeF = G.MeasureString(T.Text, TF)
                Dim X As Single = R.Left + (R.Width - Sz.Width) / 2
                If T.Alignment.ToString.EndsWith("Left") Then X = R.Left + 4
                If T.Alignment.ToString.EndsWith("Right") Then X = R.Right - Sz.Width - 4
                Using B As New SolidBrush(T.ForeColor)
                    G.DrawString(T.Text, TF, B, X, Y)
                End Using
                ' The library's ElementPosition is a percentage of the chart, but here Position
                ' gets pixels and is overwritten on every draw.
                T.Position = New ElementPosition With {.X = X, .Y = Y, .Width = Sz.Width, .Height = Sz.Height}
                Y += Sz.Height + 2
            Next
            If ChartAreas.Count = 0 Then Exit Sub
            Dim BandH As Single = (R.Bottom - Y) / ChartAreas.Count
            For I As Integer = 0 To ChartAreas.Count - 1
                ' A series naming no existing area goes to the first one.
                Dim A As ChartArea = ChartAreas(I), IsFirst As Boolean = I = 0
                Dim S As List(Of Series) = Series.Where(Function(X) X.ChartArea = A.Name OrElse (IsFirst AndAlso Not ChartAreas.Any(Function(C) C.Name = X.ChartArea))).ToList
                DrawArea(G, A, S, New RectangleF(R.Left, Y + I * BandH, R.Width, BandH))
            Next
        End Sub

        Private Sub DrawArea(G As Graphics, A As ChartArea, S As List(Of Series), B As RectangleF)
            Dim F As Font = Font
            Dim Colors As New Dictionary(Of Series, Color)
            For Each Se As Series In S
                Colors(Se) = If(Se.Color.IsEmpty, PaletteColor(Series.IndexOf(Se)), Se.Color)
            Next
            ' Legend on the right: a colour box and the series name.
            If S.Count > 0 Then
                ' A legend is drawn for every area that has series, whatever the Legends
                ' collection holds and whatever Series.Legend names; the library draws legends
                ' only from Legends.
                Dim LW As Single = S.Max(Function(X) G.MeasureString(X.Name, F).Width) + 24
                For K As Integer = 0 To S.Count - 1
                    Dim LY As Single = B.Top + 8 + K * (F.Height + 4)
                    Using Br As New SolidBrush(Colors(S(K)))
                        G.FillRectangle(Br, B.Right - LW, LY + 2, 10, F.Height - 4)
                    End Using
                    G.DrawString(S(K).Name, F, Brushes.Black, B.Right - LW + 14, LY)
                Next
                B.Width -= LW
            End If
            ' Axis titles: X below, Y turned along the left side.
            Dim XF As Font = If(A.AxisX.TitleFont, F), YF As Font = If(A.AxisY.TitleFont, F)
            Dim XH As Single = If(A.AxisX.Title = "", 0, G.MeasureString(A.AxisX.Title, XF).Height)
            Dim YH As Single = If(A.AxisY.Title = "", 0, G.MeasureString(A.AxisY.Title, YF).Height)
            Using Br As New SolidBrush(A.AxisX.TitleForeColor)
                Dim W As Single = G.MeasureString(A.AxisX.Title, XF).Width
                G.DrawString(A.AxisX.Title, XF, Br, B.Left + (B.Width - W) / 2, B.Bottom - XH)
            End Using
            If YH > 0 Then
                Dim St As Drawing2D.GraphicsState = G.Save()
                G.TranslateTransform(B.Left, B.Top + (B.Height + G.MeasureString(A.AxisY.Title, YF).Width) / 2)
                G.RotateTransform(-90)
                Using Br As New SolidBrush(A.AxisY.TitleForeColor)
                    G.DrawString(A.AxisY.Title, YF, Br, 0, 0)
                End Using
                G.Restore(St)
            End If
            If S.Count = 0 Then Exit Sub

            ' Pie (and doughnut): the first series as slices, labelled with their values or their X labels.
            Dim N As Integer = S.Max(Function(X) X.Points.Count)
            ' A doughnut is filled as a full pie with no hole, and only the first series is drawn.
            ' Slices take palette colours by point index and ignore Series.Color, unlike the
            ' library.
            If IsKind(S(0).ChartType, "Pie", "Doughnut") Then
                Dim Total As Double = S(0).Points.Sum(Function(P) Math.Abs(P.YValue))
                Dim D As Single = Math.Min(B.Width - YH, B.Height - XH) - 16
                If Total = 0 OrElse D <= 0 Then Exit Sub
                Dim PR As New RectangleF(B.Left + YH + (B.Width - YH - D) / 2, B.Top + 8, D, D)
                Dim Angle As Single = -90
                For K As Integer = 0 To S(0).Points.Count - 1
                    Dim Sweep As Single = CSng(Math.Abs(S(0).Points(K).YValue) / Total * 360)
                    Using Br As New SolidBrush(PaletteColor(K))
                        G.FillPie(Br, PR.X, PR.Y, PR.Width, PR.Height, Angle, Sweep)
                    End Using
                    Dim Mid As Double = (Angle + Sweep / 2) * Math.PI / 180
                    Dim Lbl As String = If(S(0).IsValueShownAsLabel, S(0).Points(K).YValue.ToString, S(0).Points(K).AxisLabel)
                    G.DrawString(Lbl, F, Brushes.Black, CSng(PR.X + D / 2 + Math.Cos(Mid) * D / 3), CSng(PR.Y + D / 2 + Math.Sin(Mid) * D / 3))
                    Angle += Sweep
                Next
                Exit Sub
            End If

            ' Value axis from the smallest to the largest value, always through 0.
            Dim Lo As Double = Math.Min(0, S.Min(Function(X) If(X.Points.Count = 0, 0, X.Points.Min(Function(P) P.YValue))))
            Dim Hi As Double = Math.Max(0, S.Max(Function(X) If(X.Points.Count = 0, 0, X.Points.Max(Function(P) P.YValue))))
            If Hi = Lo Then Hi = Lo + 1
            Dim LblW As Single = Math.Max(G.MeasureString(Lo.ToString("G6"), F).Width, G.MeasureString(Hi.ToString("G6"), F).Width)
            Dim P0 As New RectangleF(B.Left + YH + LblW + 6, B.Top + 8, 0, 0)
            P0.Width = B.Right - 8 - P0.Left
            P0.Height = B.Bottom - XH - F.Height - 6 - P0.Top
            If P0.Width <= 0 OrElse P0.Height <= 0 Then Exit Sub
            Dim YOf = Function(V As Double) CSng(P0.Bottom - (V - Lo) / (Hi - Lo) * P0.Height)
            For K As Integer = 0 To 4
                Dim V As Double = Lo + (Hi - Lo) * K / 4
                G.DrawLine(Pens.Gainsboro, P0.Left, YOf(V), P0.Right, YOf(V))
                Dim Txt As String = V.ToString("G6")
                G.DrawString(Txt, F, Brushes.Black, P0.Left - 4 - G.MeasureString(Txt, F).Width, YOf(V) - F.Height / 2)
            Next
            G.DrawLine(Pens.Black, P0.Left, P0.Top, P0.Left, P0.Bottom)
            G.DrawLine(Pens.Black, P0.Left, YOf(0), P0.Right, YOf(0))
            If N = 0 Then Exit Sub

            ' Categories: one slot per point, labelled with the X value (or its rank).
            Dim Slot As Single = P0.Width / N
            Dim Stp As Integer = Math.Max(1, CInt(A.AxisX.Interval))
            Dim First As Series = S.First(Function(X) X.Points.Count = N)
            For I As Integer = 0 To N - 1 Step Stp
                Dim Txt As String = If(First.Points(I).AxisLabel = "", (I + 1).ToString, First.Points(I).AxisLabel)
                G.DrawString(Txt, F, Brushes.Black, P0.Left + (I + 0.5F) * Slot - G.MeasureString(Txt, F).Width / 2, P0.Bottom + 3)
            Next
            ' Bar, StackedBar and the 100% kinds all become vertical columns set side by side.
            ' Nothing is stacked, and Bar is not turned horizontal as the library turns it.
            Dim Bars As List(Of Series) = S.Where(Function(X) IsKind(X.ChartType, "Bar", "Column")).ToList
            For Each Se As Series In S
                Dim Pts As New List(Of PointF)
                Using Br As New SolidBrush(Colors(Se)), Pn As New Pen(Colors(Se), 2)
                    For I As Integer = 0 To Se.Points.Count - 1
                        Dim V As Double = Se.Points(I).YValue
                        Dim Pt As New PointF(P0.Left + (I + 0.5F) * Slot, YOf(V))
                        If Bars.Contains(Se) Then
                            Dim BW As Single = Slot * 0.8F / Bars.Count
                            Pt.X = P0.Left + I * Slot + Slot * 0.1F + Bars.IndexOf(Se) * BW
                            G.FillRectangle(Br, Pt.X, Math.Min(YOf(V), YOf(0)), BW, Math.Abs(YOf(V) - YOf(0)))
                            Pt.X += BW / 2
                        ElseIf Not IsKind(Se.ChartType, "Line", "Spline", "Area") Then
                            G.FillEllipse(Br, Pt.X - 4, Pt.Y - 4, 8, 8)
                        End If
                        Pts.Add(Pt)
                        If Se.IsValueShownAsLabel Then
                            Dim Txt As String = V.ToString("G6")
                            G.DrawString(Txt, F, Brushes.Black, Pt.X - G.MeasureString(Txt, F).Width / 2, Pt.Y - F.Height - 2)
                        End If
                    Next
                    If Pts.Count > 1 AndAlso Not Bars.Contains(Se) AndAlso IsKind(Se.ChartType, "Line", "Spline", "Area") Then
                        If IsKind(Se.ChartType, "Spline") Then G.DrawCurve(Pn, Pts.ToArray) Else G.DrawLines(Pn, Pts.ToArray)
                    End If
                End Using
            Next
        End Sub
    End Class

    Public Class PrintingManager
        Private ReadOnly Chart As Chart
        Private ReadOnly Doc As New PrintDocument

        Public Sub New(Chart As Chart)
            Me.Chart = Chart
            AddHandler Doc.PrintPage, AddressOf PrintPage
        End Sub

        Public Sub PageSetup()
            Using D As New PageSetupDialog
                D.Document = Doc
                D.ShowDialog()
            End Using
        End Sub

        Public Sub Print(ShowPrintDialog As Boolean)
            If ShowPrintDialog Then
                Using D As New PrintDialog
                    D.Document = Doc
                    If D.ShowDialog() <> DialogResult.OK Then Exit Sub
                End Using
            End If
            Doc.Print()
        End Sub

        ' The chart keeps its screen size, cut to the page margins.
        Private Sub PrintPage(sender As Object, e As PrintPageEventArgs)
            Dim M As Rectangle = e.MarginBounds
            e.Graphics.SetClip(M)
            Chart.Draw(e.Graphics, New Rectangle(M.X, M.Y, Math.Min(Chart.Width, M.Width), Math.Min(Chart.Height, M.Height)))
        End Sub
    End Class

End Namespace
