' Stands in for the Crystal Reports engine, namespace CrystalDecisions.CrystalReports.Engine: only
' the members PolyPrint calls, written from those calls.
' A report file here is a plain text definition, one item a line, fields separated by "|",
' trailing fields optional, empty lines and lines starting with # skipped:
'   PARAMETER|Name|ValueType|default1;default2|current1;current2
'   TABLE|Name|server|database|user
'   SUBREPORT|Name
' ValueType is a FieldValueType name (StringField, NumberField, BooleanField, DateField...).
' Lines after a SUBREPORT line belong to that subreport: its TABLE lines, and its linked
' PARAMETER lines, which the main report's ParameterFields lists with ReportName = its name.
' SaveAs writes these lines back (no password); ExportToDisk writes "EXPORT|<format>" and the same
' lines, so each parameter's current values and each table's logon can be read back;
' PrintToPrinter prints the same lines on PrintOptions.PrinterName.
Imports System.IO
Imports System.Drawing.Printing
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Public ReadOnly DataDefinition As New DataDefinition
        Public ReadOnly Database As New Database
        Public ReadOnly Subreports As New List(Of ReportDocument)
        Public ReadOnly PrintOptions As New PrintOptions
        Private _FileName As String = ""
        Private SubName As String = ""

        Public ReadOnly Property FileName As String
            Get
                Return _FileName
            End Get
        End Property

        Public Sub Load(ByVal Filename As String, ByVal Method As OpenReportMethod)
            'The file is read whole and never held open, which is what OpenReportByTempCopy is for
            Parse(File.ReadAllLines(Filename))
            _FileName = "rassdk://" & Filename
        End Sub

        Private Sub Parse(ByVal Lines() As String)
            Dim Target As ReportDocument = Me
            For Each Line As String In Lines
                Dim F() As String = (Line & "|||||").Split("|"c)
                Select Case F(0).Trim.ToUpper
                    Case "PARAMETER"
                        Dim Pf As New ParameterFieldDefinition(F(1), Target.SubName, [Enum].Parse(GetType(FieldValueType), F(2), True))
                        AddValues(Pf.DefaultValues, F(3))
                        AddValues(Pf.CurrentValues, F(4))
                        Pf.ApplyCurrentValues(Pf.CurrentValues)
                        DataDefinition.ParameterFields.Add(Pf)
                    Case "TABLE"
                        Dim T As New Table(F(1))
                        Dim Li As New TableLogOnInfo
                        With Li.ConnectionInfo
                            .ServerName = F(2) : .DatabaseName = F(3) : .UserID = F(4) : .Password = F(5)
                        End With
                        T.ApplyLogOnInfo(Li)
                        Target.Database.Tables.Add(T)
                    Case "SUBREPORT"
                        Target = New ReportDocument
                        Target.SubName = F(1)
                        Subreports.Add(Target)
                End Select
            Next
        End Sub

        Private Sub AddValues(ByVal Pvs As ParameterValues, ByVal Text As String)
            If Text = "" Then Exit Sub
            For Each S As String In Text.Split(";"c)
                Pvs.Add(New ParameterDiscreteValue With {.Value = S})
            Next
        End Sub

        Private Function Joined(ByVal Pvs As ParameterValues) As String
            Return String.Join(";", Pvs.Select(Function(V) Convert.ToString(V.Value, Globalization.CultureInfo.InvariantCulture)))
        End Function

        Private Function ToLines(ByVal WithPassword As Boolean) As List(Of String)
            Dim L As New List(Of String)
            For Each Rp As ReportDocument In {Me}.Concat(Subreports)
                If Rp IsNot Me Then L.Add("SUBREPORT|" & Rp.SubName)
                For Each Pf As ParameterFieldDefinition In DataDefinition.ParameterFields
                    If Pf.ReportName = Rp.SubName Then L.Add(String.Join("|", "PARAMETER", Pf.Name, Pf.ValueType.ToString, Joined(Pf.DefaultValues), Joined(Pf.Applied)).TrimEnd("|"c))
                Next
                For Each T As Table In Rp.Database.Tables
                    With T.LogOnInfo.ConnectionInfo
                        L.Add(String.Join("|", "TABLE", T.Name, .ServerName, .DatabaseName, .UserID, If(WithPassword, .Password, "")).TrimEnd("|"c))
                    End With
                Next
            Next
            Return L
        End Function

        Public Function Clone() As ReportDocument
            Dim Rp As New ReportDocument
            Rp.Parse(ToLines(True).ToArray)
            Rp._FileName = _FileName
            Return Rp
        End Function

        ''' <summary>
        ''' Crystal's VerifyDatabase checks the tables against the database and can raise an error;
        ''' this stub makes no check, so a wrong logon is not found here.
        ''' </summary>
        Public Sub VerifyDatabase()
            'Nothing to check against: the tables are names only
        End Sub

        Public Sub SaveAs(ByVal Filename As String)
            If Filename.ToLower.StartsWith("rassdk://") Then Filename = Filename.Substring(9)
            File.WriteAllLines(Filename, ToLines(False))
        End Sub

        ''' <summary>
        ''' Crystal writes a file of the given format, such as PDF; this stub writes text lines
        ''' whatever FormatType is.
        ''' </summary>
        Public Sub ExportToDisk(ByVal FormatType As ExportFormatType, ByVal Filename As String)
            Dim L As List(Of String) = ToLines(False)
            L.Insert(0, "EXPORT|" & FormatType.ToString)
            File.WriteAllLines(Filename, L)
        End Sub

        ''' <summary>
        ''' Crystal prints only pages StartPageN to EndPageN, with 0 and 0 meaning all; this stub
        ''' prints every line whatever range is given.
        ''' </summary>
        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal Collated As Boolean, ByVal StartPageN As Integer, ByVal EndPageN As Integer)
            'The page range is not used: PolyPrint always asks for all pages (0, 0)
            Dim Ps As PrinterSettings = If(PrintOptions.Settings, New PrinterSettings)
            Ps.PrinterName = PrintOptions.PrinterName
            Ps.Copies = nCopies
            Ps.Collate = Collated
            Print(Ps, If(PrintOptions.PageSettings, New PageSettings(Ps)))
        End Sub

        Public Sub PrintToPrinter(ByVal Ps As PrinterSettings, ByVal PgS As PageSettings, ByVal ReformatReportPageSettings As Boolean)
            Print(Ps, PgS)
        End Sub

        Private Sub Print(ByVal Ps As PrinterSettings, ByVal PgS As PageSettings)
            Dim Lines As List(Of String) = ToLines(False)
            Dim N As Integer = 0
            Dim M As PageMargins = PrintOptions.PageMargins
            Using Doc As New PrintDocument
                Doc.DocumentName = FileName
                Doc.PrinterSettings = Ps
                Doc.DefaultPageSettings = PgS
                Doc.DefaultPageSettings.Margins = New Margins(M.Left, M.Right, M.Top, M.Bottom)
                AddHandler Doc.BeginPrint, Sub() N = 0
                AddHandler Doc.PrintPage, Sub(sender As Object, e As PrintPageEventArgs)
                                              Using Fnt As New Font(FontFamily.GenericMonospace, 10)
                                                  Dim Y As Single = e.MarginBounds.Top
                                                  Do
                                                      e.Graphics.DrawString(Lines(N), Fnt, Brushes.Black, e.MarginBounds.Left, Y)
                                                      Y += Fnt.GetHeight(e.Graphics)
                                                      N += 1
                                                  Loop While N < Lines.Count AndAlso Y + Fnt.GetHeight(e.Graphics) <= e.MarginBounds.Bottom
                                              End Using
                                              e.HasMorePages = N < Lines.Count
                                          End Sub
                Doc.Print()
            End Using
        End Sub

        Public Sub Close()
            'Nothing is held open (see Load)
        End Sub

        ''' <summary>
        ''' Empty here, while Crystal's Dispose releases the resources the engine holds for the
        ''' report.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

    Public Class DataDefinition
        Public ReadOnly ParameterFields As New ParameterFieldDefinitions
    End Class

    Public Class ParameterFieldDefinitions
        Inherits List(Of ParameterFieldDefinition)

        Default Public Overloads ReadOnly Property Item(ByVal Name As String) As ParameterFieldDefinition
            Get
                Return Me.First(Function(Pf) Pf.Name.ToLower = Name.ToLower)
            End Get
        End Property
    End Class

    Public Class ParameterFieldDefinition
        Public ReadOnly Name As String
        Public ReadOnly ReportName As String
        Public ReadOnly ValueType As FieldValueType
        Public ReadOnly DiscreteOrRangeKind As DiscreteOrRangeKind = DiscreteOrRangeKind.DiscreteValue
        Public ReadOnly DefaultValues As New ParameterValues
        Public ReadOnly CurrentValues As New ParameterValues
        Friend Applied As New ParameterValues

        Friend Sub New(ByVal Name As String, ByVal ReportName As String, ByVal ValueType As FieldValueType)
            Me.Name = Name
            Me.ReportName = ReportName
            Me.ValueType = ValueType
        End Sub

        'What the report uses (exports, prints, saves) is what was last applied
        Public Sub ApplyCurrentValues(ByVal Values As ParameterValues)
            Applied = New ParameterValues
            Applied.AddRange(Values)
            If Values IsNot CurrentValues Then
                CurrentValues.Clear()
                CurrentValues.AddRange(Applied)
            End If
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Tables As New List(Of Table)
    End Class

    Public Class Table
        Public ReadOnly Name As String
        Private LogOn As New TableLogOnInfo

        Friend Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub

        Public ReadOnly Property LogOnInfo As TableLogOnInfo
            Get
                Return New TableLogOnInfo With {.ConnectionInfo = LogOn.ConnectionInfo}
            End Get
        End Property

        Public Sub ApplyLogOnInfo(ByVal Info As TableLogOnInfo)
            LogOn = Info
        End Sub
    End Class

    Public Class PrintOptions
        Public PrinterName As String = ""
        Friend Settings As PrinterSettings
        Friend PageSettings As PageSettings
        Private Margins As New PageMargins(100, 100, 100, 100)

        Public ReadOnly Property PageMargins As PageMargins
            Get
                Return Margins
            End Get
        End Property

        Public Sub CopyFrom(ByVal Ps As PrinterSettings, ByVal PgS As PageSettings)
            PrinterName = Ps.PrinterName
            Settings = Ps
            PageSettings = PgS
            Margins = New PageMargins(PgS.Margins.Left, PgS.Margins.Top, PgS.Margins.Right, PgS.Margins.Bottom)
        End Sub

        Public Sub ApplyPageMargins(ByVal Pm As PageMargins)
            Margins = Pm
        End Sub
    End Class

End Namespace
