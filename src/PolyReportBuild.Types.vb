Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Public Class PolyReportBuild
    Inherits UserControl

    Private Enum SizeOrMove
        None
        LeftTop
        Left
        LeftBottom
        Top
        Bottom
        RightTop
        Right
        RightBottom
        Move
        RedimSection
        RedimLastSection
        RedimColumn
        RedimColumnRight
    End Enum

End Class

''' <summary>
''' Report definition loaded by Id: the constructor reads its XML from POLYREPORT, converts font
''' sizes once, builds Groups from the nested group elements and composes OrderBy. LoadData depends
''' on SQL, OrderByIndex and OrderBy, which only the constructor sets, and it fills Datas.
''' </summary>
Public Class PolyReport
    Private Pold As PolyData
    Public Property Id As String
    Public Property Doc As New XmlDocument
    Public Property FilterParams As List(Of String)
    Public Property EltSr As XmlElement
    Public Property Datas As DataTable
    Private ReadOnly SQL As String
    Public SQLFilter As String
    ''' <summary>
    ''' Start of the last "ORDER BY " in SQL, or -1 when there is none; for "SELECT A FROM T ORDER
    ''' BY A" it is 16.
    ''' </summary>
    Private OrderByIndex As Integer
    Public Property DrPrint As DataRow
    Private OrderBy As String = ""

    Public EltParentReport As XmlElement
    Public Property Groups As New List(Of PolyReportGroup)
    Public ParentReport As PolyReport
    Public Property Left As Integer
    Public Property Width As Integer
    Public PrintBottom As Boolean
    Public ZeroNoVisible As Boolean
    Public BackColor As String

    Public Sub New(Id As String, Elt As XmlElement, Pold As PolyData, FtSize As Decimal)
        EltSr = Elt
        Me.Id = Id
        Me.Pold = Pold
        Left = If(Elt Is Nothing, 0, GetAttribute(Elt, "left", True))
        Width = If(Elt Is Nothing, 0, GetAttribute(Elt, "width", True))

        Dim Cte As String = Pold.GetDataScalar("SELECT XML FROM POLYREPORT WHERE ID = '" + Id.Replace("'", "''") + "'")
        Doc.LoadXml(Cte)
        SQL = Doc.SelectSingleNode("polyreport/params/sql").InnerText
        ParamNewDim(Doc, FtSize)
        ZeroNoVisible = CType(Doc.SelectSingleNode("polyreport/params"), Xml.XmlElement).GetAttribute("zeronovisible") = "true"
        OrderByIndex = SQL.ToUpper.LastIndexOf("ORDER BY ", StringComparison.InvariantCultureIgnoreCase)
        ' The table serves only for its column names, which LoadGroup checks; if it is Nothing,
        ' the constructor stops with Groups empty and OrderBy "".
        Dim DtF As DataTable = Pold.GetDataQuery(SQL, True, False, Nothing)
        If DtF Is Nothing Then Exit Sub
        LoadGroup(Doc.SelectSingleNode("descendant::group"), DtF, Groups, OrderBy, 0)
        If OrderBy.EndsWith(", ") Then OrderBy = OrderBy.Substring(0, OrderBy.Length - 2)
        ' Index 0 and -1 both skip this. The SQL's own order goes after the group columns,
        ' upper-cased and without its keyword: "[CLIENT] desc" with SQL ending "ORDER BY name"
        ' gives "[CLIENT] desc,  NAME", then "ORDER BY [CLIENT] desc,  NAME".
        If OrderByIndex > 0 Then
            If OrderBy <> "" Then
                OrderBy &= ", " + SQL.Substring(OrderByIndex).ToUpper.Replace("ORDER BY", "")
            Else
                OrderBy = SQL.Substring(OrderByIndex).ToUpper.Replace("ORDER BY", "")
            End If
        End If
        If OrderBy <> "" Then OrderBy = "ORDER BY " & OrderBy
    End Sub

    ''' <summary>
    ''' Converts font sizes once per stored report: a size s becomes Floor(s / 5 *
    ''' 393.7007874015748) / 100, so 10 gives 7.87. The isnewdim flag marks a converted definition,
    ''' so later loads skip this block.
    ''' </summary>
    Private Sub ParamNewDim(Doc As XmlDocument, _FtSize As Decimal)
        Dim Font As String()
        If CType(Doc.SelectSingleNode("polyreport/params"), XmlElement).GetAttribute("isnewdim") <> "true" Then
            For Each Cel As XmlElement In Doc.SelectNodes("descendant::cell")
                If IsNumeric(Cel.GetAttribute("font-size")) Then
                    Cel.SetAttribute("font-size", Math.Floor((CDec(Cel.GetAttribute("font-size")) / 5) * 393.7007874015748) / 100)
                End If
                ' defaultfont is split as "family,size,style" and needs three parts with a numeric
                ' size. Its size overrides the font-size converted above: "F,10,Bold" gives
                ' defaultfont "F,7.87,Bold", font-size 7.87, font-family F and font-style Bold.
                If Cel.GetAttribute("defaultfont") <> "" Then
                    Font = Cel.GetAttribute("defaultfont").Split(",")
                    Cel.SetAttribute("defaultfont", Font(0) + "," + (Math.Floor((CDec(Font(1)) / 5) * 393.7007874015748) / 100).ToString + "," + Font(2))
                    Cel.SetAttribute("font-size", Math.Floor((CDec(Font(1)) / 5) * 393.7007874015748) / 100)
                    Cel.SetAttribute("font-family", Font(0))
                    Cel.SetAttribute("font-style", Font(2))
                End If
                If Cel.GetAttribute("font-size") = "" Then
                    Cel.SetAttribute("font-size", Math.Floor((_FtSize / 5) * 393.7007874015748) / 100)
                End If
            Next
            ' The flag is set before OuterXml is read, so the saved XML carries it; without it
            ' each load would shrink the sizes again, from 10 to 7.87 to 6.19.
            CType(Doc.SelectSingleNode("polyreport/params"), XmlElement).SetAttribute("isnewdim", "true")
            Pold.ExecuteQuery("UPDATE POLYREPORT SET XML = '" + Doc.OuterXml.Replace("'", "''") + "' WHERE ID = '" + Id.Replace("'", "''") + "'")
        End If

    End Sub

    ''' <summary>
    ''' Wraps SQL, cut before its ORDER BY, as derived table R, adds the filter as WHERE, then
    ''' OrderBy. SQL "SELECT A FROM T ORDER BY A" with filter "A &gt; 1" and no groups gives "SELECT
    ''' R.* FROM (SELECT A FROM T ) R  WHERE A &gt; 1 ORDER BY  A"; SQLFilter keeps the text before
    ''' ORDER BY.
    ''' </summary>
    Public Sub LoadData(Filter As String)
        Dim SqlText As String = "SELECT R.* FROM (" + SQL.Substring(0, If(OrderByIndex = -1, SQL.Length, OrderByIndex)) + ") R "
        If Filter <> "" Then SqlText &= " WHERE " & ReplaceFilter(Filter)
        Me.SQLFilter = SqlText
        If OrderBy <> "" Then SqlText &= " " & OrderBy
        Datas = Pold.GetDataQuery(SqlText, False, False, Nothing)
    End Sub

    Public Function ReplaceFilter(Filter As String) As String
        Return Filter
    End Function

    ''' <summary>
    ''' Walks the nested group elements outermost first, adding each to Gr in that order. A field
    ''' joins OrderBy only if the table has that column and OrderBy does not yet name it, with "
    ''' desc" when sort is desc; sort2 is appended as written. CLIENT with sort desc over DATE gives
    ''' "[CLIENT] desc, [DATE], ".
    ''' </summary>
    Private Sub LoadGroup(Elt As XmlElement, Dtt As DataTable, Gr As List(Of PolyReportGroup), ByRef OrderBy As String, Key As Short)
        If Elt Is Nothing Then Exit Sub
        Dim FieldName As String = Elt.GetAttribute("fieldname")
        If Dtt.Columns.Contains(FieldName) And Not OrderBy.Contains("[" + FieldName + "]") Then
            OrderBy &= "[" & FieldName & "]" & If(GetAttribute(Elt, "sort", False) = "desc", " desc", "") + ", "
        End If
        If GetAttribute(Elt, "sort2", False) <> "" Then OrderBy += GetAttribute(Elt, "sort2", False) + ", "
        Gr.Add(New PolyReportGroup(Elt) With {.Pr = Me})
        LoadGroup(Elt.SelectSingleNode("group"), Dtt, Gr, OrderBy, Key + 1)
    End Sub

End Class

Public Class PolyReportGroup
    Public Property Elt As XmlElement
    Public Property FieldName As String
    Public Property CurrentValue As String = Guid.NewGuid().ToString()
    Public Property RepeatOnEachPage As Boolean = False
    Public Property ReinitTotalPageCount As Boolean = False
    Public Property HeightHeader As Short
    Public Property Pr As PolyReport

    Public Sub New(Elt As XmlElement)
        Me.Elt = Elt
        FieldName = Elt.GetAttribute("fieldname")
        ' Lower-casing accepts "True" or "TRUE", unlike the zeronovisible test;
        ' ReinitTotalPageCount is read from the attribute reinitpagenumber.
        RepeatOnEachPage = Elt.GetAttribute("repeatoneachpage").ToLower = "true"
        ReinitTotalPageCount = Elt.GetAttribute("reinitpagenumber").ToLower = "true"
    End Sub
End Class

Public Class PolyReportRTB
    Inherits RichTextBox
    Public Event Tab()
    Public Event Escape()


    ''' <summary>
    ''' Returning True consumes Tab, so no tab is typed and focus stays; Escape is raised and still
    ''' passed to the base. Keys are matched whole, so Shift+Tab gets the default handling.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData

            Case Keys.Tab
                RaiseEvent Tab()
                Return True
            Case Keys.Escape
                RaiseEvent Escape()
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Public Sub New()
        HideSelection = False
        WordWrap = True
        Multiline = True
        ScrollBars = RichTextBoxScrollBars.Both
        Enabled = True
        DetectUrls = True
        Me.ReadOnly = False
        Visible = False
        AutoWordSelection = False
    End Sub

    ''' <summary>
    ''' Moves the start back to the nearest "{", space or line break and the end forward to the
    ''' nearest "}", space or line break; braces and a leading space stay selected, line breaks and
    ''' a trailing space do not. In "Total {AMOUNT} due" the stops are 6 and 13, so the length is 13
    ''' - 6 + 1 = 8, giving "{AMOUNT}".
    ''' </summary>
    Private Sub PolyReportRTB_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        Dim S As String
        For I = SelectionStart - 1 To 0 Step -1
            S = Text.Substring(I, 1)
            If {"{", " ", vbCr, vbLf}.Contains(S) Then
                SelectionStart = I + If(S = vbCr Or S = vbLf, 1, 0)
                Exit For
            End If
        Next
        For I = SelectionStart + 1 To Text.Length - 1
            S = Text.Substring(I, 1)
            If {"}", " ", vbCr, vbLf}.Contains(S) Then
                SelectionLength = I - SelectionStart + If(S = "}", 1, 0)
                Exit For
            End If
        Next
    End Sub

End Class
''' <summary>
''' Lays RTF out to measure or draw it. With Calcul the result is "¥"-separated: "0¥height¥rtf¥" if
''' it fits, "1¥¥first¥rest" if split, "1¥¥¥rtf" if no split is possible. Without Calcul it draws
''' through EM_FORMATRANGE and returns Nothing; an exception gives "0¥0¥text¥".
''' </summary>
Public Class PolyRtbPrint
    Inherits RichTextBox
#Region " Imports et variables "

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
    End Function
    Const WM_USER As Integer = &H400
    Const EM_FORMATRANGE As Integer = WM_USER + 57


    ''' <summary>
    ''' These are copied to native memory by StructureToPtr, so field order and 32-bit widths must
    ''' match the Win32 CHARRANGE, RECT and FORMATRANGE layouts.
    ''' </summary>
    Private Structure St_CharRange
        Dim cpMin As Int32
        Dim cpMax As Int32
    End Structure

    Private Structure St_Rect
        Dim left As Int32
        Dim top As Int32
        Dim right As Int32
        Dim bottom As Int32
    End Structure

    Private Structure St_FormatRange
        Dim hdc As IntPtr
        Dim hdcTarget As IntPtr
        Dim rc As St_Rect
        Dim rcPage As St_Rect
        Dim chrg As St_CharRange
    End Structure
#End Region

    Public Sub New()
        WordWrap = True
    End Sub

    Public Function PrintRTF(ByVal RTF As String, g As Graphics, R As RectangleF, Calcul As Boolean) As String
        Try
            If Not RTF.StartsWith("{\rtf1") Then
                Text = RTF
                RTF = Me.Rtf
            Else
                Me.Rtf = RTF
            End If
            'Si il n'y a pas de texte, c'est fini
            If Text = "" Then Return ""

            Width = R.Width
            Height = R.Height

            'Le RichTextBox ne peut pas log du texte qui depasse la largeur donnée
            WordWrap = True

            'Il s'agit de trouver le nombre de caracteres qui peuvent trouver place 
            'dans l'espace graphique donné par ses dimensions 

            Dim S As String = RTF
            ' Replaces the final "}" with "\par}", adding a line after the text; the top of that
            ' line, read at index Text.Length, is taken as the text height. RTF with no "}" trims
            ' to "", and Substring(0, -1) then throws, giving the "0¥0¥" result.
            Do Until S.EndsWith("}")
                S = S.Substring(0, S.Length - 1)
            Loop
            Me.Rtf = S.Substring(0, S.Length - 1) + "\par}"
            Dim ip As Integer, ch As String
            'JE PENSE QUE LE NOM DES VARIABLES EST ASSEZ EXPLICITE
            If Calcul Then

                ip = GetPositionFromCharIndex(Text.Length).Y
                If ip <= Height Then Return "0¥" + ip.ToString + "¥" + RTF + "¥"
                Try
                    ip = GetFirstCharIndexFromLine(GetLineFromCharIndex(GetCharIndexFromPosition(New Point(Width, Height))) - 1)

                Catch ex As Exception
                    Return "1¥¥¥" + RTF
                End Try
                If ip = 0 Then Return "1¥¥¥" + RTF

                Me.Rtf = RTF

                ' The parts are 0 to ip - 2 and ip to the end, so the character at ip - 1 is in
                ' neither; ip = 40 gives 0–38 and 40 onward.
                SelectionStart = 0
                SelectionLength = ip - 1
                ch = SelectedRtf
                SelectionStart = ip
                SelectionLength = TextLength - SelectionStart
                Return "1¥¥" + ch + "¥" + SelectedRtf
            End If

            'Calcul des marges 
            'Conversion en Twips 
            Dim Resolution As Short = If(g.DpiX = 96, 96, 200)
            'Fmt.chrg.cpMin ets le caractère de debut 
            'Fmt.chrg.cpMax et la fin (-1 signifit tout le texte) 

            'initialisation du texte à imprimer 
            Dim Fmt As New St_CharRange
            Fmt.cpMin = 0
            Fmt.cpMax = TextLength

            'initialisation de l'espace graphique 
            'It define the area to where the text is to be moved in the DrawingArea 

            Dim RcPage As New St_Rect
            Dim Rc As St_Rect

            ' FORMATRANGE takes twips; each coordinate is rounded to Int32 for PixelToTwip, so a
            ' top of 10 gives 150 at 96 DPI and 144 otherwise.
            Rc.top = PixelToTwip(R.Top, Resolution)
            Rc.bottom = PixelToTwip(R.Bottom, Resolution)
            Rc.left = PixelToTwip(R.Left, Resolution)
            Rc.right = PixelToTwip(R.Right, Resolution)

            RcPage.top = Rc.top
            RcPage.bottom = Rc.bottom
            RcPage.left = Rc.left
            RcPage.right = Rc.right

            'It gets the DrawingArea's HDC (handle to device context) 
            Dim hdc As IntPtr

            hdc = g.GetHdc

            'The rest is quasi automatic and has not to be changed 
            'An instance of St_FormatRange is loaded with the parameters you intialized in 
            'the first place 

            Dim Fr As New St_FormatRange
            Fr.chrg = Fmt
            Fr.hdc = hdc
            Fr.hdcTarget = hdc

            Fr.rc = Rc
            Fr.rcPage = RcPage

            Dim ToPrinter As Integer = If(Calcul, 0, 1)

            Dim lParam As IntPtr
            lParam = Marshal.AllocCoTaskMem(Marshal.SizeOf(Fr))

            Marshal.StructureToPtr(Fr, lParam, False)

            'The EM_FORMATRANGE message is sent 
            SendMessage(Handle, EM_FORMATRANGE, ToPrinter, lParam)

            Marshal.FreeCoTaskMem(lParam)

            'Since lParam is a pointer and must point to a structure no longer needed 
            'it is freed 
            'the HDC is given free since it is no longer needed 
            g.ReleaseHdc(hdc)
            'If it fits in, it is over! 
            Return Nothing

        Catch ex As Exception
        End Try
        Return "0¥0¥" + RTF + "¥"

    End Function

    ''' <summary>
    ''' Like PrintRTF, but the control is made very tall, a line break is appended instead of
    ''' "\par", and the split falls at the line crossing R's bottom edge, not the one above. The
    ''' fitting height is the measured Y plus 1.
    ''' </summary>
    Public Function PrintRTF21(ByVal Value As String, g As Graphics, R As RectangleF, Calcul As Boolean) As String
        Try
            If Not Value.StartsWith("{\rtf1") Then
                Text = Value
            Else
                Rtf = Value
            End If

            Width = Math.Floor(R.Width)
            Height = 999999999

            SelectionStart = TextLength
            SelectedText = SelectedText + vbCrLf
            If Calcul Then
                Dim ip As Integer = GetPositionFromCharIndex(Text.Length).Y
                If ip <= R.Height Then Return "0¥" + (ip + 1).ToString + "¥" + Value + "¥" 'Il n'y a pas eu de dépacement
                Try
                    ip = GetCharIndexFromPosition(New Point(0, R.Height))
                Catch ex As Exception
                    Return "1¥¥¥" + Value
                End Try
                If ip <= 0 Then Return "1¥¥¥" + Value
                Me.Select(0, ip - 1)
                Dim ch = SelectedRtf
                Me.Select(ip, TextLength - ip)
                Return "1¥¥" + ch + "¥" + SelectedRtf
            End If

            'Calcul des marges 
            'Conversion en Twips 
            Dim Resolution As Short = If(g.DpiX = 96, 96, 200)
            'Fmt.chrg.cpMin ets le caractère de debut 
            'Fmt.chrg.cpMax et la fin (-1 signifit tout le texte) 

            'initialisation du texte à imprimer 
            Dim Fmt As New St_CharRange
            Fmt.cpMin = 0
            Fmt.cpMax = TextLength


            'initialisation de l'espace graphique 
            'It define the area to where the text is to be moved in the DrawingArea 

            Dim RcPage As New St_Rect
            Dim Rc As St_Rect

            Rc.top = PixelToTwip(R.Top, Resolution)
            Rc.bottom = PixelToTwip(R.Bottom, Resolution)
            Rc.left = PixelToTwip(R.Left, Resolution)
            Rc.right = PixelToTwip(R.Right, Resolution)

            RcPage.top = Rc.top
            RcPage.bottom = Rc.bottom
            RcPage.left = Rc.left
            RcPage.right = Rc.right

            'It gets the DrawingArea's HDC (handle to device context) 
            Dim hdc As IntPtr

            hdc = g.GetHdc

            'The rest is quasi automatic and has not to be changed 
            'An instance of St_FormatRange is loaded with the parameters you intialized in 
            'the first place 

            Dim Fr As New St_FormatRange
            Fr.chrg = Fmt
            Fr.hdc = hdc
            Fr.hdcTarget = hdc

            Fr.rc = Rc
            Fr.rcPage = RcPage

            Dim ToPrinter As Integer
            ToPrinter = If(Calcul, 0, 1)

            Dim lParam As IntPtr
            lParam = Marshal.AllocCoTaskMem(Marshal.SizeOf(Fr))

            Marshal.StructureToPtr(Fr, lParam, False)

            'The EM_FORMATRANGE message is sent 
            SendMessage(Handle, EM_FORMATRANGE, ToPrinter, lParam)

            Marshal.FreeCoTaskMem(lParam)
            g.ReleaseHdc(hdc)

            Return Nothing


        Catch ex As Exception
        End Try
        Return "0¥0¥" + Value + "¥"
    End Function

    ''' <summary>
    ''' Uses 15 twips per pixel at 96 DPI or less and 14.4 otherwise; the product is rounded to
    ''' Int32, so 7 pixels give 105 or 101.
    ''' </summary>
    Public Function PixelToTwip(ByVal Value As Int32, ByVal Resolution As Int32) As Int32

        Select Case Resolution
            Case Is <= 96
                Return Value * 15
            Case Else
                Return Value * 14.4
        End Select
    End Function

    'Convert un texte rtf d'une zone à l'ecran (ZoomWin) en texte Rtf à l'echelle de l'imprimante
    Friend Function GetRTFZoom(Value As String, Zoom As Decimal) As String
        Dim I_id As Integer
        If Zoom = 1 Then Return Value
        ' Scales each "\fs" number by Zoom, rounding down: "\fs24 " at 0.5 becomes "\fs12 ".
        ' Spaces are turned into "x" before IsNumeric so that a space ends the number; "\fswiss",
        ' with no digit after "\fs", is left unchanged.
        Do While Value.IndexOf("\fs", I_id) >= 0
            I_id = Value.IndexOf("\fs", I_id) + 3
            Dim I As Integer = 1
            Do While IsNumeric(Value.Substring(I_id, I).Replace(" ", "x"))
                I += 1
            Loop
            If I > 1 Then Value = Value.Substring(0, I_id) + Math.Floor(CDbl(Value.Substring(I_id, I - 1)) * Zoom).ToString + Value.Substring(I_id + I - 1)
        Loop
        Return Value
    End Function

End Class

Public Enum PageBreakType
    Before
    After
End Enum

Public Class PolyReportScreen
End Class
