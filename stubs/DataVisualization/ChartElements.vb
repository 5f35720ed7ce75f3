' Stands in for System.Windows.Forms.DataVisualization.Charting (Mono's is not implemented):
' the chart elements, their collections and enumerations, written from PolyGraph's calls.
Imports System.Collections.ObjectModel

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Point
        FastPoint
        Bubble
        Line
        Spline
        StepLine
        FastLine
        Bar
        StackedBar
        StackedBar100
        Column
        StackedColumn
        StackedColumn100
        Area
        SplineArea
        StackedArea
        StackedArea100
        Pie
        Doughnut
        Stock
        Candlestick
        Range
        SplineRange
        RangeBar
        RangeColumn
        Radar
        Polar
        ErrorBar
        BoxPlot
        Renko
        ThreeLineBreak
        Kagi
        PointAndFigure
        Funnel
        Pyramid
    End Enum

    Public Enum ChartColorPalette
        None
        Bright
        Grayscale
        Excel
        Light
        Pastel
        EarthTones
        SemiTransparent
        Berry
        Chocolate
        Fire
        SeaGreen
        BrightPastel
    End Enum

    Public Enum GradientStyle
        None
        Center
        DiagonalLeft
    End Enum

    Public Enum ChartHatchStyle
        None
        DarkHorizontal
    End Enum

    Public Enum ChartImageFormat
        Png
        Jpeg
        Bmp
        Gif
    End Enum

    Public MustInherit Class ChartNamedElement
        Public Property Name As String = ""
    End Class

    ' Adding an element whose name is already in the collection throws, as PolyGraph expects.
    Public Class ChartNamedElementCollection(Of T As {ChartNamedElement, New})
        Inherits Collection(Of T)

        Public Overloads Function Add(Name As String) As T
            Dim E As New T
            E.Name = Name
            Add(E)
            Return E
        End Function

        Protected Overrides Sub InsertItem(Index As Integer, Item As T)
            If Me.Any(Function(X) X.Name = Item.Name) Then
                Throw New ArgumentException("A chart element named '" & Item.Name & "' already exists in the collection.")
            End If
            MyBase.InsertItem(Index, Item)
        End Sub
    End Class

    Public Class ElementPosition
        Public Property X As Single
        Public Property Y As Single
        Public Property Width As Single
        Public Property Height As Single
    End Class

    Public Class Title
        Inherits ChartNamedElement
        Public Property Text As String = ""
        Public Property Font As Font = New Font("Microsoft Sans Serif", 8)
        Public Property ForeColor As Color = Color.Black
        Public Property DockedToChartArea As String = ""
        Public Property Alignment As ContentAlignment = ContentAlignment.MiddleCenter
        ' Set in pixels to where the title was last drawn.
        Public Property Position As New ElementPosition
    End Class

    Public Class Legend
        Inherits ChartNamedElement
        Public Property DockedToChartArea As String = ""
    End Class

    Public Class Axis
        Public Property Title As String = ""
        Public Property TitleFont As Font = New Font("Microsoft Sans Serif", 8)
        Public Property TitleForeColor As Color = Color.Black
        ' Every Interval-th category gets its label (0 means every one).
        Public Property Interval As Double
    End Class

    Public Class ChartArea3DStyle
        ''' <summary>
        ''' This value is only stored: Chart's drawing never reads it, so charts stay flat where the
        ''' library renders them in 3D.
        ''' </summary>
        Public Property Enable3D As Boolean
    End Class

    Public Class ChartArea
        Inherits ChartNamedElement
        Public Property AxisX As New Axis
        Public Property AxisY As New Axis
        Public Property Area3DStyle As New ChartArea3DStyle
    End Class

    Public Class DataPoint
        Public Property AxisLabel As String = ""
        Public Property YValue As Double
    End Class

    Public Class DataPointCollection
        Inherits List(Of DataPoint)

        Public Function AddXY(XValue As Object, ParamArray YValue As Object()) As Integer
            ' Only the first Y value is kept, and X always becomes a text label. Points therefore
            ' sit by their order rather than by a numeric X value as in the library.
            Add(New DataPoint With {.AxisLabel = If(XValue Is Nothing OrElse IsDBNull(XValue), "", XValue.ToString), .YValue = ToDouble(YValue)})
            Return Count - 1
        End Function

        Public Function AddY(ParamArray YValue As Object()) As Integer
            Return AddXY("", YValue)
        End Function

        Private Function ToDouble(Y As Object()) As Double
            If Y Is Nothing OrElse Y.Length = 0 OrElse Not IsNumeric(Y(0)) Then Return 0
            Return CDbl(Y(0))
        End Function
    End Class

    Public Class Series
        Inherits ChartNamedElement
        Public Property ChartArea As String = ""
        Public Property Legend As String = ""
        Public Property ChartType As SeriesChartType = SeriesChartType.Column
        Public Property Color As Color = Color.Empty
        Public Property IsValueShownAsLabel As Boolean
        ''' <summary>
        ''' Like BackHatchStyle, this is never read by the drawing, so series are always filled with
        ''' a flat colour.
        ''' </summary>
        Public Property BackGradientStyle As GradientStyle
        Public Property BackHatchStyle As ChartHatchStyle
        Public Property Points As New DataPointCollection
    End Class

End Namespace
