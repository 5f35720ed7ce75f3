Imports System.Net
Imports System.Xml
Imports System.Text
Imports System.Data.SqlClient
Imports System.IO

Public Class DatabaseConnect
    Public Pold As PolyData
    ''' <summary>
    ''' Cached list of the parent elements of every progaction node that holds a DocumentElement;
    ''' Nothing means ScrutActions must rebuild it from POLYMENU3 on its next call.
    ''' </summary>
    Public Elts As List(Of XmlElement)
    Public Event PolyMenuChanged()
    Dim Action As Actions
    ''' <summary>
    ''' Earliest next run time seen across the scheduled actions; D31() is the reset value and means
    ''' that no run time is known yet.
    ''' </summary>
    Dim NextExecution As Date = D31()
    Dim ListenString As String


    Public Sub New(Server As String, DataBase As String, UserName As String, Password As String, WindowsConnexion As Boolean)
        Pold = New PolyData(Server, DataBase, UserName, Password, WindowsConnexion)
        Action = New Actions(Pold)
        ' An empty parameter means no HTTP listener is started at all.
        ListenString = Pold.GetParameter("API:HttpListen")
        If ListenString <> "" Then
            ' The listener loop runs on a pool task, so the constructor returns while StartAPI
            ' keeps blocking on requests.
            Task.Run(Sub() StartAPI())
        End If
    End Sub

    Public Sub ScrutActions()
        'Recherche les actions de programmation et les exécute
        Dim Dt As DataTable
        Dim Doc As XmlDocument
        Try
            If Elts Is Nothing Then
                NextExecution = D31()
                Elts = New List(Of XmlElement)
                Dt = Pold.GetDataQuery("SELECT XML FROM POLYMENU3 WHERE ID = 'Programmation'", False, False, Nothing)
                If Dt Is Nothing Then Exit Sub
                For Each r As DataRow In Dt.Rows
                    Doc = New XmlDocument
                    Doc.LoadXml(r(0))
                    For Each Elt As XmlElement In Doc.SelectNodes("descendant::progaction")
                        If Elt.SelectSingleNode("DocumentElement") IsNot Nothing Then
                            ' The parent is stored, not the progaction node itself, because
                            ' ExecProgAction selects "progaction/DocumentElement" from it.
                            Elts.Add(Elt.ParentNode)
                        End If
                    Next
                Next
            End If


            ' Only a pending known time skips the scan: if NextExecution is still D31() or has
            ' passed, every cached action is checked again.
            If NextExecution > Now And NextExecution < D31() Then
                Exit Sub
            End If
            For Each Elt As XmlElement In Elts
                ExecProgAction(Elt)
            Next
        Catch ex As Exception
            ' The list is built again at the next call. The error goes to the event log alone,
            ' since the database may be what failed.
            Elts = Nothing
            WriteErrorInEventLog(Nothing, "ScrutActions-" & ex.Message)
        End Try
    End Sub

    Private Sub ExecProgAction(Elt As XmlElement)
        Dim Dt = GetProgAction()
        ' GetProgAction supplies the table layout, which is filled from the action's XML; an
        ' action whose XML gives no row is skipped.
        FillDataTableWithXml(Elt.SelectSingleNode("progaction/DocumentElement"), Dt)
        If Dt.Rows.Count = 0 Then Exit Sub
        With Dt.Rows(0)
            ' contrôle de validité
            If IsNull(.Item("DATE_APPLICATION"), "01/01/2000") > Now Or IsNull(.Item("DATE_EXPIRATION"), D31) < Now Then Exit Sub

            'Contrôle de lancement
            Dim Dx As Date
            ' The stored next run time defaults to 01/01/2000, which counts as never run, so an
            ' action with no stored time runs at once.
            Dx = IsNull(Pold.GetConfig("ProgAction_" & .Item("ID").ToString), "01/01/2000")
            ' Only real stored dates pull NextExecution earlier. Example: NextExecution = D31()
            ' and Dx = tomorrow 08:00 gives NextExecution = tomorrow 08:00, and ScrutActions then
            ' skips until that time.
            If Dx < NextExecution And Dx > "01/01/2000" Then
                NextExecution = Dx
            End If
            If Dx > Now Then Exit Sub

            'Lancement
            Action.Action(Elt)

            'mise à jour
            Dx = NextProgExecution(Dt.Rows(0))
            ' When NextProgExecution yields 01/01/2000 or earlier, nothing is stored and the old
            ' config value stays.
            If Dx > "01/01/2000" Then
                Pold.SetConfig("ProgAction_" & .Item("ID").ToString, Dx.ToShortDateString & " " & Dx.ToShortTimeString)
                If Dx < NextExecution Then NextExecution = Dx
            End If
        End With
    End Sub

    Public Sub ScrutMessage()
        'MESSAGES (On appelle un délégué si certains messages sont destinés à être traités par la page et les supprime systématiquement
        Dim Dt As DataTable
        Try
            ' Messages addressed to MiriNix are handled in ID order, so they run in the order they
            ' were queued.
            Dt = Pold.GetDataQuery("SELECT * FROM MESSAGE WHERE UTILISATEUR = 'MiriNix' ORDER BY ID", False, False, Nothing)
            If Dt Is Nothing Then Exit Sub
            For Each Row As DataRow In Dt.Rows
                Try
                    If Row("MESSAGE") = "PolyMenuChanged" Then
                        ' Clearing the cache makes the next ScrutActions reload the schedule.
                        Elts = Nothing 'force la constitution d'une nouvelle liste d'actions
                        RaiseEvent PolyMenuChanged()
                    ElseIf Row("MESSAGE").ToString.ToUpper.StartsWith("ACTION:") Then
                        ' Substring(7) drops the seven characters of "ACTION:", leaving the action
                        ' ID.
                        Dim Ids As String = Row("MESSAGE").ToString.Substring(7)
                        ' The LIKE query only narrows the search to the menu rows; the exact ID
                        ' match is done below, ignoring case.
                        Dim Sx As String = Pold.GetDataScalar("SELECT XML fROM POLYMENU3 WHERE CONVERT(Nvarchar(MAX), XML) LIKE '%<ID>" & Ids.Replace("'", "''") & "</ID>%'")
                        If Sx <> "" Then
                            Dim D As New XmlDocument
                            D.LoadXml(Sx)
                            For Each E As XmlElement In D.SelectNodes("polymenus/actions/params/DocumentElement/actionparams/ID")
                                If E.InnerXml.ToLower = Ids.ToLower Then
                                    ' Four ParentNode steps climb from ID through actionparams,
                                    ' DocumentElement and params to the actions element, which
                                    ' Action.Action receives.
                                    Action.Action(E.ParentNode.ParentNode.ParentNode.ParentNode)
                                    Exit For
                                End If
                            Next
                        End If
                    ElseIf Row("MESSAGE").ToString.ToUpper.StartsWith("QUERY:") Then
                        Pold.ExecuteQuery(Row("MESSAGE").ToString.Substring(6))
                    ElseIf Row("MESSAGE").ToString.ToUpper.StartsWith("MAIL:") Then
                        ' Fields are separated by "Ð"; at least six are needed, and the sixth
                        ' holds comma-separated recipients. With fewer fields the indexing throws,
                        ' and the inner Catch logs it.
                        Dim X() As String = Row("MESSAGE").ToString.Substring(5).Split("Ð")
                        SendMail(Pold, X(0), X(3), X(4), X(5).Split(","), X(1), X(2), False)
                    ElseIf Row("MESSAGE").ToString.ToUpper.StartsWith("REPORT:") Then
                        Action.DirectReport(Row("MESSAGE").ToString.Substring(7))
                    ElseIf Row("MESSAGE").ToString.ToUpper.StartsWith("POLYREPORT:") Then
                        ' A one-column table gives the row the PARAMETERS column; Substring(11)
                        ' removes "POLYREPORT:".
                        Dim Dt2 As New DataTable
                        Dt2.Columns.Add("PARAMETERS")
                        Dim Rx As DataRow = Dt2.NewRow
                        Rx("PARAMETERS") = Row("MESSAGE").ToString.Substring(11)
                        Dt2.Rows.Add(Rx)
                        Action.ActionPolyReport(Rx)
                    ElseIf Row("MESSAGE").ToString.ToUpper.StartsWith("IMAGE:") Then
                        Action.Image()
                    End If
                Catch ex As Exception
                    WriteErrorInEventLog(Pold, "ScrutMessage-" & ex.Message)
                End Try
                ' The delete sits outside the inner Try, so a message that failed is still removed
                ' and is not tried again.
                Pold.ExecuteQuery("DELETE MESSAGE WHERE ID = " & Row("ID").ToString)
            Next
        Catch ex As Exception
            WriteErrorInEventLog(Pold, "ScrutMessage-" & ex.Message)
        End Try
    End Sub


    Sub StartAPI()
        'Ecoute les requêtes API
        Try
            Do
                ' A new listener is created, started and closed for each request, so requests are
                ' served one at a time.
                Dim Listener As New HttpListener
                Dim S As String
                Listener.Prefixes.Add(ListenString)
                Listener.Start()
                Dim Ctx = Listener.GetContext()
                Try
                    Dim Request = Ctx.Request
                    ' A bare "/" is rejected; otherwise the path without its leading slash is
                    ' passed to the API procedure.
                    If Request.RawUrl.Length > 1 Then
                        S = Pold.GetDataScalar("EXEC API '" & Request.RawUrl.Substring(1).Replace("'", "''") & "'")
                    Else
                        S = "Demande non valide"
                    End If
                    If S = "" Then
                        S = "Non trouvé"
                    End If
                    Dim data As Byte() = Text.Encoding.UTF8.GetBytes(S)
                    Dim OutPutStream As Stream = Ctx.Response.OutputStream
                    OutPutStream.Write(data, 0, data.Length)
                    OutPutStream.Close()
                Catch ex As Exception
                    ' A failed request is dropped and the next one is served. The error goes to
                    ' the event log alone, since the database may be what failed.
                    WriteErrorInEventLog(Nothing, "Ecoute API-" & ex.Message)
                    Ctx.Response.Abort()
                End Try
                Listener.Stop()
                Listener.Close()
            Loop
        Catch ex As Exception
            ' Reaching this outer Catch, for example when Start fails, ends the loop, and the API
            ' stops listening until the object is built again.
            WriteErrorInEventLog(Pold, "Ecoute API-" & ex.Message)
        End Try
    End Sub

End Class
