''' <summary>
''' Column order is part of the contract: LoadDatatableWithStringValue fills the columns by
''' position.
''' </summary>
Public Module TablesDefinition
    ''' <summary>
    ''' GetPolyReportPropertyCell returns this same schema for a chart cell, so adding, removing or
    ''' reordering a column here changes that table as well.
    ''' </summary>
    Public Function GetGraph() As DataTable
        Dim Dt As New DataTable("graph")
        Dt.Columns.Add("SQL")
        Dt.Columns.Add("TYPE_GRAPHIQUE")
        Dt.Columns.Add("TITRE")
        Dt.Columns.Add("TITRE_POLICE")
        Dt.Columns.Add("TITRE_POLICE_COULEUR")
        Dt.Columns.Add("TITRE_X")
        Dt.Columns.Add("TITRE_X_POLICE")
        Dt.Columns.Add("TITRE_X_POLICE_COULEUR")
        Dt.Columns.Add("TITRE_Y")
        Dt.Columns.Add("TITRE_Y_POLICE")
        Dt.Columns.Add("TITRE_Y_POLICE_COULEUR")
        Dt.Columns.Add("PALETTE")
        ' This is the only typed column, and it comes last, so a positional fill must give it a
        ' value the DataTable can convert to Boolean, such as "True" or "False".
        Dt.Columns.Add("3D", GetType(Boolean))
        Return Dt
    End Function

    Public Function GetGraphSeries() As DataTable
        Dim Dt As New DataTable("graphseries")
        Dt.Columns.Add("COLONNE")
        Dt.Columns.Add("VALEUR")
        ' TITRE and INFO are Boolean here, while TITRE in the graph table is text.
        Dt.Columns.Add("TITRE", GetType(Boolean))
        Dt.Columns.Add("INFO", GetType(Boolean))
        Dt.Columns.Add("COULEUR")
        Return Dt
    End Function

    Public Function GetPrintsUser() As DataTable
        Dim Dt As New DataTable("printsuser")
        Dt.Columns.Add("UTILISATEUR")
        Dt.Columns.Add("IMP")
        ' A byte array, third of three columns here and sixteenth in reportparams.
        Dt.Columns.Add("PRINTER_SETTINGS", GetType(Byte()))
        Return Dt
    End Function

    ''' <summary>
    ''' The first fourteen columns follow the order of the fields of a REPORT: message.
    ''' </summary>
    Public Function GetReportParams() As DataTable
        Dim Dt As New DataTable("reportparams")
        Dt.Columns.Add("IMP")
        Dt.Columns.Add("TYPE")
        Dt.Columns.Add("COPY")
        ' ASSCOPY is the only typed column among the fourteen message fields, so the matching
        ' field must convert to Boolean.
        Dt.Columns.Add("ASSCOPY", GetType(Boolean))
        Dt.Columns.Add("TRACE")
        Dt.Columns.Add("IMG")
        Dt.Columns.Add("DOC")
        Dt.Columns.Add("EMAIL")
        Dt.Columns.Add("CC")
        Dt.Columns.Add("CCI")
        Dt.Columns.Add("PDFNAME")
        Dt.Columns.Add("SUBJECT")
        Dt.Columns.Add("BODY")
        Dt.Columns.Add("COPY_PDF")
        ' MAILFROM and PRINTER_SETTINGS come after the fourteen message fields, so the message's
        ' field order does not reach them.
        Dt.Columns.Add("MAILFROM")
        Dt.Columns.Add("PRINTER_SETTINGS", GetType(Byte()))
        Return Dt
    End Function

    Public Function GetReportLinks() As DataTable
        Dim Dt As New DataTable("reportlinks")
        Dt.Columns.Add("PARAMETER")
        Dt.Columns.Add("VALUE")
        Dt.Columns.Add("DISPATCH", GetType(Boolean))
        Return Dt
    End Function

    ''' <summary>
    ''' There are nineteen columns: FILE_APPEND, FILE_HEADER, FILE_OPEN, FILE_WITHSCHEMA,
    ''' MAIL_DISPATCH, MAIL_DIRECTSEND and TEXTBRUT are Boolean, and the rest are text.
    ''' </summary>
    Public Function GetQueryParams() As DataTable
        Dim Dt As New DataTable("queryparams")
        Dt.Columns.Add("TYPE")
        Dt.Columns.Add("SQL")
        Dt.Columns.Add("FILENAME")
        Dt.Columns.Add("FILE_APPEND", GetType(Boolean))
        Dt.Columns.Add("FILE_HEADER", GetType(Boolean))
        Dt.Columns.Add("FILE_SEPARATOR")
        Dt.Columns.Add("FILE_OPEN", GetType(Boolean))
        Dt.Columns.Add("FILE_ENCODING")
        Dt.Columns.Add("FILE_WITHSCHEMA", GetType(Boolean))
        Dt.Columns.Add("FILE_ROOTXML")
        Dt.Columns.Add("FILE_CHILDXML")
        Dt.Columns.Add("MAIL_AD")
        Dt.Columns.Add("MAIL_CC")
        Dt.Columns.Add("MAIL_CCI")
        Dt.Columns.Add("MAIL_SUBJECT")
        Dt.Columns.Add("MAIL_BODY")
        Dt.Columns.Add("MAIL_DISPATCH", GetType(Boolean))
        Dt.Columns.Add("MAIL_DIRECTSEND", GetType(Boolean))
        Dt.Columns.Add("TEXTBRUT", GetType(Boolean))
        Return Dt
    End Function

    ''' <summary>
    ''' Holds three Date columns, an Integer FREQUENCE and seven Boolean columns from LUNDI to
    ''' DIMANCHE; only ID and TYPE_FREQUENCE are text.
    ''' </summary>
    Public Function GetProgAction() As DataTable
        Dim Dt As New DataTable("progaction")
        Dt.Columns.Add("ID")
        Dt.Columns.Add("DATE_APPLICATION", GetType(Date))
        Dt.Columns.Add("DATE_EXPIRATION", GetType(Date))
        Dt.Columns.Add("TYPE_FREQUENCE")
        Dt.Columns.Add("FREQUENCE", GetType(Integer))
        Dt.Columns.Add("HEURE", GetType(Date))
        Dt.Columns.Add("LUNDI", GetType(Boolean))
        Dt.Columns.Add("MARDI", GetType(Boolean))
        Dt.Columns.Add("MERCREDI", GetType(Boolean))
        Dt.Columns.Add("JEUDI", GetType(Boolean))
        Dt.Columns.Add("VENDREDI", GetType(Boolean))
        Dt.Columns.Add("SAMEDI", GetType(Boolean))
        Dt.Columns.Add("DIMANCHE", GetType(Boolean))
        Return Dt
    End Function

    ''' <summary>
    ''' INACTIF is the one Boolean column; ACTION, CONDITION and PARAMETERS are text.
    ''' </summary>
    Public Function GetActionListDatatable() As DataTable
        Dim Dt As New DataTable("actionlist")
        Dt.Columns.Add("ACTION")
        Dt.Columns.Add("CONDITION")
        Dt.Columns.Add("INACTIF", GetType(Boolean))
        Dt.Columns.Add("PARAMETERS")
        Return Dt
    End Function
End Module
