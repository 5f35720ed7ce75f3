Imports System.Security.Cryptography
Imports System.Xml
Imports CrystalDecisions.Shared
Imports System.Text.RegularExpressions
Imports System.Drawing.Text
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class PolyReportBuild
    Inherits UserControl

#Region "HeaderCreation"

    Private Function GroupesIsExists(ByVal Pr As PolyReport) As Boolean
        For Each G As PolyReportGroup In Pr.Groups
            If Not Pr.Datas.Columns.Contains(G.FieldName) Then Return False
        Next
        Return True
    End Function

    Private Sub OpenGroup(ByVal Pr As PolyReport)
        Dim G As PolyReportGroup
        For I As Int16 = 0 To Pr.Groups.Count - 1 ' Je boucle dans le Nombre de groupes Total
            G = Pr.Groups(I)
            'on est trop tot pour savoir si c'est le pied de page ou pas.. donc je le check pas 
            If G.CurrentValue.ToLower <> IsNull(Pr.DrPrint(G.FieldName), "").ToString().ToLower Then
                PageBreakInElt(G.Elt, PageBreakType.Before)
                G.CurrentValue = IsNull(Pr.DrPrint(G.FieldName), "").ToString()
                'rst
                For J As Short = I + 1 To Pr.Groups.Count - 1 'Je boucle dans le Nombre de groupes Total Plus 1
                    ' A fresh GUID never equals a data value, so every inner group counts as
                    ' changed on this row and reopens with its header under the outer group.
                    Pr.Groups(J).CurrentValue = Guid.NewGuid().ToString() 'Une nouvelle valeur Si le groupe a était modifié ==> Saut de page
                Next
                SetPrintY(G.Elt) ' Je set Le Y de Toutes Les Elements 
                Dim E As XmlElement = G.Elt.SelectSingleNode("headers")
                SetPrintY(E)
                If E IsNot Nothing And Not ElementIsHidden21(E, Pr, Pr.DrPrint) Then
                    For Each El As XmlElement In E
                        ' A repeat-on-each-page header already held in RepeatSections is skipped,
                        ' so it is not printed twice on the new page.
                        If Not (SectionIsRepeatOnEachPage(El, Pr) And RepeatSections.Contains(El)) Then 'Répétition de l'entête de groupe du groupe entampé par le nouveau multi pages
                            LoadSection21(El, Pr, 0)
                        End If
                    Next
                End If

            End If
        Next
    End Sub

    Private Sub CloseGroup(ByVal Pr As PolyReport, ByVal Ip As Integer)
        ''Je Boucle Dans le Nombre total de Groupes Par Ordre décroissant 
        For I As Integer = Pr.Groups.Count - 1 To 0 Step -1
            Dim G As PolyReportGroup = Pr.Groups(I)
            'Si la valeur du Groupe a Était modifié Ou que Y = Nombre de Lignes dans la table 
            If GetGroupValueChanged(Pr, I) Or Ip = Pr.Datas.Rows.Count Then
                Pr.DrPrint = Pr.Datas.Rows(Ip - 1)
                Dim E As XmlElement = G.Elt.SelectSingleNode("footers")
                SetPrintY(E)
                If E IsNot Nothing And Not ElementIsHidden21(E, Pr, Pr.DrPrint) Then
                    For Each Ee As XmlElement In E
                        LoadSection21(Ee, Pr, 0)
                    Next
                End If
                If Not Ip > Pr.Datas.Rows.Count - 1 Then Pr.DrPrint = Pr.Datas.Rows(Ip)
                ReinitPageCount = G.ReinitTotalPageCount
                ' A GUID here makes the next OpenGroup see a change and print the group header
                ' again.
                G.CurrentValue = Guid.NewGuid().ToString()
                ' No break after the last group, so the report does not end on an empty page.
                If Ip < Pr.Datas.Rows.Count Then PageBreakInElt(G.Elt, PageBreakType.After)
            End If
        Next
    End Sub

    Private Sub RepeatGroupOnEachPage()
        Dim Lst As New List(Of PolyReportGroup)
        For Each Dr As DataRow In Dt.Select("PAGE = " & CurrentPage.ToString(), "Y")
            If Dr("ELT").Name = "repeatgroup" Then
                If Lst.Contains(Dr("VALUE")) Then
                    Lst.Remove(Dr("VALUE"))
                Else
                    Lst.Add(Dr("VALUE"))
                End If
            End If
        Next
    End Sub

#Region "Fonctions Du Saut de page"
    Private Sub PageBreakInQuery(ByVal Dr As DataRow, ByVal T As PageBreakType, ByVal Elt As XmlElement) ' Procedure de saut de page dans la requete 
        Dim Value As String = ""

        ' __linefeed wins over SAUT_PAGE; a failed read leaves Value empty, which means no page
        ' break.
        If Dr.Table.Columns.Contains("__linefeed") Then 'On vérifie si la table de donnees contient le champs __LINEFEED
            Try
                Value = Dr("__linefeed") ' linefeed Représente le saut de page 
            Catch
            End Try
        ElseIf Dr.Table.Columns.Contains("SAUT_PAGE") Then ' On vérifie si la table de donnees contient le champs SAUT_PAGE
            Try
                Value = Dr("SAUT_PAGE")
            Catch
            End Try
        End If
        ' A boolean SAUT_PAGE column gives "True", which means a break after the row.
        If Value = "True" Then Value = "after"

        InsertPageBreak(T, Value, Elt)
    End Sub

    Private Sub PageBreakInElt(ByVal Elt As XmlElement, ByVal T As PageBreakType) 'Veirification Des coondition pour effectuer un saut de page
        ' Page headers and footers never force a break, and nothing breaks while a new page is
        ' already being built.
        If {"pageheader", "pagefooter"}.Contains(Elt.Name) Or BuildNewPage Then Return
        InsertPageBreak(T, Elt.GetAttribute("linefeed"), Elt)
    End Sub

    Private Sub InsertPageBreak(ByVal T As PageBreakType, ByVal Value As String, ByVal Elt As XmlElement) ' Effectue effectivement Le saut de page [Liste des valeur de Linefeed]
        If Value = "" Then Return
        If (T = PageBreakType.Before And LineFeedValuesBefore.Contains(Value.ToLower)) Or (T = PageBreakType.After And LineFeedValuesAfter.Contains(Value.ToLower)) Then 'On verifie les valeurs de la balise Linefeed Sur base de la liste des valeurs Dans une Variable 
            NewPage21("")
            If Elt.Name <> "group" Then NewPageRepeatGroup(New List(Of XmlElement)) 'si il y a répétion de groupe de l'élément Entete
        End If
    End Sub

#End Region

    Private Function ElementIsHidden21(ByVal Elt As XmlElement, ByVal Pr As PolyReport, ByVal Dr As DataRow) As Boolean
        Dim st As String = GetAttribute(Elt, "hidden", False)

        If st = "" Then 'Si St Est Vide  
            Return False
        ElseIf {"true", "1", "oui", "vrai"}.Contains(st.ToLower) Then
            Return True
        ElseIf {"false", "0", "non", "faux"}.Contains(st.ToLower) Then
            Return False
        Else
            ' Placeholders are filled raw, with no format, and quotes are doubled so text values
            ' stay valid inside the SQL condition.
            st = ReplaceAccodanceReport21(Elt, st, Pr, Dr, False, True, True) 'Si St N'est pas égal à '' Et ne contient pas des(vrai,1,oui,true)
            Return GetSQLCondition(Pold, st) 'Gere la condition si st est une operation 
        End If
    End Function

    Friend Function ReplaceAccodanceReport21(ByVal Elt As XmlElement, ByVal Value As String, ByVal Pr As PolyReport, ByVal Dr As DataRow, ByVal NothingIfNullValue As Boolean, ByVal ReplaceApostrophe As Boolean, Optional ByVal WithoutFormat As Boolean = False)
        ' Gères Les dates Et les Chiffres 
        If Value.StartsWith("=") Then Return Value

        Dim L As List(Of String)
        Dim S As String
        Dim V As String
        Dim IsSQL As Boolean = False 'Verifié si c'est des reules SQL Que Ça géres 
        ' Only in SQL text are quotes in text values doubled and the result passed to
        ' CompileFunction; polygrid values are never treated as SQL.
        If (Value.ToUpper.StartsWith("SELECT ") Or Value.ToUpper.StartsWith("IIF") Or Value.ToUpper().StartsWith("CASE ")) And Elt.Name <> "polygrid" Then IsSQL = True
        If Value.StartsWith("{\rtf1") Then 'Verifie Que Value commence par {\rtf1 0 in comme tel
            ' RTF escapes braces, so placeholders appear as \{NAME\}.
            Dim MC As MatchCollection = GetRegexMatchCollection(Value, "\\\{[^}]+\\\}")
            If MC.Count = 0 Then Return Value

            L = New List(Of String)()
            For Each M In MC 'Pour chaque valeur dans MC
                ' "\{EMETTEUR\}" is 12 characters, so Substring(2, 8) gives "EMETTEUR".
                L.Add(M.ToString.Substring(2, M.ToString.Length - 4)) ' Récupère Les caractere Se Trouvant très à gauche et très à droite ex : \\\{EMETTEUR\\\} [L'Élement X.ToString commence par {EMETTEUR} ] 
            Next
        Else 'S'indexof "{" on fait un retour 
            If Value.IndexOf("{") < 0 Then Return Value
            L = GetAccodance(Value) 'Récupere le Contenue entre <{}>
        End If

        'EMPTY ACCODANCE
        EmptyAccodances = True
        For I = 0 To L.Count - 1 'Pour Chaque Valeur dans L 
            S = L(I) ' Retourne la valeurs qui se trouvent à l'indexe I 
            V = S
            Dim Format As String
            Dim Separate As Boolean
            ' "{MONTANT;0.00}" gives S = "MONTANT" and Format = "0.00"; Separate is kept so the
            ' full token can be rebuilt for the replace.
            If S.IndexOf(";") = -1 Then
                Format = Elt.GetAttribute("format")
                Separate = False
            Else
                Format = S.Split(";")(1)
                S = S.Split(";")(0) ' L'indexe 0 des caracteres se trouvant avant le (;)
                Separate = True
            End If

            If WithoutFormat Then Format = ""

            Select Case S.ToUpper
                Case "GETDATE", "GETDATE()" ' Renvoi la date du jour au format dd/MM/yy HH:mm:ss
                    V = Pold.GetDate.ToString("dd/MM/yy HH:mm:ss")
                Case "USER", "USER()" ' Renvoi Le Nom D'userd 
                    V = Pold.User
                Case "PAGENUMBER" ' Renvoi Le Numero de la Page 
                    V = PageNumber
                Case "FIRSTRECORD"
                    ' The test is by reference, so Dr must be a row of its own table.
                    V = (Dr Is Dr.Table.Rows(0)) ' Si L'enregistrement Dr Est Egale À La premiere ligne  Retourne True Sinon False 
                Case "LASTRECORD"
                    V = (Dr Is Dr.Table.Rows(Dr.Table.Rows.Count - 1))
                Case "LASTRECORDOFGROUP", "FIRSTRECORDOFGROUP"
                    Dim Field As String = GetFieldNameGroup(Elt)
                    ' Outside any group both flags are False; the first and last rows of the table
                    ' always count as group limits.
                    If Field <> "" Then
                        If S.ToUpper = "LASTRECORDOFGROUP" Then
                            If Dr.Table.Rows.IndexOf(Dr) = Dr.Table.Rows.Count - 1 Then ' Si le nombre d'enregistrements EST Egale À la derniere ligne 
                                V = True
                            Else
                                V = (IsNull(Dr(Field), "").ToString.ToUpper <> IsNull(Dr.Table.Rows(Dr.Table.Rows.IndexOf(Dr) + 1)(Field), "").ToString.ToUpper)
                            End If
                        Else
                            If Dr.Table.Rows.IndexOf(Dr) = 0 Then
                                V = True
                            Else
                                V = (IsNull(Dr(Field), "").ToString.ToUpper <> IsNull(Dr.Table.Rows(Dr.Table.Rows.IndexOf(Dr) - 1)(Field), "").ToString.ToUpper)
                            End If
                        End If
                    Else
                        V = False
                    End If
            End Select

            If S.ToLower.StartsWith("__par__") Then
                ' "__par__2" reads FilterParams(1); the text after "Ð" is used, and a date range
                ' "a;b" becomes "a au b". Any error gives "".
                If IsNumeric(S.Substring(7)) Then
                    Try
                        V = Pr.FilterParams(S.Substring(7) - 1)
                        If V.ToLower.StartsWith("{dates") Then
                            V = V.Split("Ð")(1).Replace(";", " au ")
                        Else
                            V = V.Split("Ð")(1)
                        End If
                    Catch
                        V = ""
                    End Try
                End If
            Else
                If Dr IsNot Nothing Then 'Si DR n'est pas null
                    If Dr.Table.Columns.Contains(S) Then 'Et contient Les colonnes S 
                        If Dr.Table.Columns(S).DataType Is GetType(Boolean) Then 'Colonnes se trouvant a la colonnes S Est du type Boolean
                            ' Booleans become 1 or 0 so they work in SQL; null counts as 0.
                            If IsNull(Dr(S), False) Then 'Si il Renvoi True
                                V = 1 'V est  = 1
                            Else
                                V = 0      'Si il Renvoi False
                            End If
                        ElseIf ColumnIsNumeric(Dr.Table.Columns(S)) Then 'Si La Colonne est kindda un Chiffre
                            ' A null number gives "" only when NothingIfNullValue is set,
                            ' otherwise it is formatted as 0.
                            If IsDBNull(Dr(S)) And NothingIfNullValue Then 'Retourne L'element de la Colonnes se trouvant a (S) ou Retourne '' S'il est Null 
                                V = ""
                            Else 'Si Non 
                                V = SetFormat(S, IsNull(Dr(S), 0).ToString, Format, Pr)
                            End If
                        Else
                            V = SetFormat(S, IsNull(Dr(S), "").ToString, Format, Pr)
                            If IsSQL Then V = V.Replace("'", "''") ' Remplace Les ' en ''
                        End If
                    End If
                End If
            End If

            ' EmptyAccodances stays True only when every placeholder gave "".
            If V <> "" And EmptyAccodances Then EmptyAccodances = False
            ' An unknown name leaves S equal to V, so its placeholder stays in the text unchanged.
            If S <> V Then 'Si S différent de V 
                If Value.StartsWith("{\rtf1") Then
                    ' Line breaks become \par, and a value that starts with a digit gets a leading
                    ' space.
                    Value = Value.Replace("\{" & S & If(Separate, ";" & Format, "") & "\}", If(V = "", "", If(IsNumeric(V(0)), " ", "")) & IsNull(V, "").ToString.Replace(vbCrLf, "\par ").Replace(vbLf, "\par ").Replace(vbCr, "\par "))
                Else
                    If ReplaceApostrophe Then V = V.Replace("'", "''")
                    Value = Value.Replace("{" & S & If(Separate, ";" & Format, "") & "}", IsNull(V, "").ToString)
                End If
            End If
        Next
        If IsSQL Then
            Dim C As String = CompileFunction(Pold, Value)
            If C IsNot Nothing Then Value = C
        End If
        Return Value
    End Function

    Private Function GetFieldNameGroup(ByVal Elt As XmlElement) As String ' Gere les noms des groupes
        While Elt.Name <> "group"
            ' The search stops at the polyreport root, so an element outside any group gives "".
            If Elt.ParentNode.Name = "polyreport" Then Return ""
            Elt = Elt.ParentNode
        End While
        Return GetAttribute(Elt, "fieldname", False)
    End Function
#End Region

#Region "Parames"

#End Region

End Class
