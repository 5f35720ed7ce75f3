Module Program
    ''' <summary>
    ''' MiriNix.exe server database user [password]: the password is given as stored, PolyData
    ''' decrypts it.
    ''' </summary>
    Sub Main(Args As String())
        Dim Dbc As New DatabaseConnect(Args(0), Args(1), Args(2), If(Args.Length > 3, Args(3), ""), False)
        Do
            Dbc.ScrutMessage()
            Dbc.ScrutActions()
            Threading.Thread.Sleep(5000)
        Loop
    End Sub
End Module
