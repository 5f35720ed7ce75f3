Imports System.Xml

Public Module PolyReportTableDefinition
    ''' <summary>
    ''' One row per element placed on a page of the rendered report.
    ''' </summary>
    Public Function GetPolyReportBuild() As DataTable
        Dim Dt As New DataTable("polyreportbuild")
        Dt.Columns.Add("ELT", GetType(XmlElement))
        Dt.Columns.Add("X", GetType(Decimal))
        Dt.Columns.Add("T", GetType(Decimal))
        Dt.Columns.Add("Y", GetType(Decimal))
        Dt.Columns.Add("W", GetType(Decimal))
        Dt.Columns.Add("H", GetType(Decimal))
        Dt.Columns.Add("YH", GetType(Decimal))
        Dt.Columns.Add("PLAN", GetType(Short))
        Dt.Columns.Add("PAGE", GetType(Integer))
        Dt.Columns.Add("VALUE", GetType(Object))
        Dt.Columns.Add("FONT", GetType(Font))
        Dt.Columns.Add("BACKCOLOR", GetType(Color))
        Dt.Columns.Add("FORECOLOR", GetType(Color))
        Dt.Columns.Add("VALUE_BASE", GetType(Object))
        Dt.Columns.Add("PRINT_BOTTOM", GetType(Boolean))
        Dt.Columns.Add("DR", GetType(DataRow))
        Dt.Columns.Add("PR", GetType(PolyReport))
        Dt.Columns.Add("LIEN_HYPERTEXTE")
        Return Dt
    End Function

    ''' <summary>
    ''' Elements waiting for room on the next page, in the order of the Rows.Add calls.
    ''' </summary>
    Public Function GetPolyReportWaitElement() As DataTable
        Dim Dt As New DataTable("polyreportwaitelement")
        Dt.Columns.Add("ELT", GetType(XmlElement))
        Dt.Columns.Add("VALUE")
        Dt.Columns.Add("PR", GetType(PolyReport))
        Dt.Columns.Add("DECALX", GetType(Decimal))
        Dt.Columns.Add("VALUE2")
        Dt.Columns.Add("RVALUE", GetType(RectangleF))
        Dt.Columns.Add("RVALUE2", GetType(RectangleF))
        Dt.Columns.Add("VALUE_BASE")
        Dt.Columns.Add("FIXE", GetType(Boolean))
        Return Dt
    End Function

    ''' <summary>
    ''' A chart cell holds a graph definition.
    ''' </summary>
    Public Function GetPolyReportPropertyCell() As DataTable
        Return GetGraph()
    End Function
End Module
