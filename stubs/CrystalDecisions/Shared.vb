' Stands in for the Crystal Reports engine, namespace CrystalDecisions.Shared: only the members
' PolyPrint calls, written from those calls. The report file format is described in Engine.vb.

Namespace CrystalDecisions.Shared

    Public Enum FieldValueType
        StringField
        NumberField
        CurrencyField
        BooleanField
        DateField
        TimeField
        DateTimeField
    End Enum

    Public Enum DiscreteOrRangeKind
        DiscreteValue
    End Enum

    Public Enum ExportFormatType
        PortableDocFormat
        Excel
        WordForWindows
    End Enum

    Public Enum OpenReportMethod
        OpenReportByTempCopy
    End Enum

    Public Class ParameterDiscreteValue
        Public Value As Object
    End Class

    Public Class ParameterValues
        Inherits List(Of ParameterDiscreteValue)
    End Class

    Public Class ConnectionInfo
        Public ServerName As String = ""
        Public DatabaseName As String = ""
        Public UserID As String = ""
        Public Password As String = ""
    End Class

    Public Class TableLogOnInfo
        Public ConnectionInfo As New ConnectionInfo
    End Class

    'In hundredths of an inch, as System.Drawing.Printing.Margins
    Public Structure PageMargins
        Public Left, Top, Right, Bottom As Integer
        Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer)
            Me.Left = Left : Me.Top = Top : Me.Right = Right : Me.Bottom = Bottom
        End Sub
    End Structure

End Namespace
