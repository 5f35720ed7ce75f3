' Stands in for the QR-code web API that report QR-code cells call through SYS_PARAMETRE
' 'QRCodeLink'. GET /?text=<url-encoded text>&width=<pixels>&height=<pixels> answers a PNG of
' that size holding the QR code of the text (encoded by QRCoder), centred on white.
' Start: mono QrCodeApi.exe <port>   (listens on http://127.0.0.1:<port>/, 8079 by default)
Imports System.Drawing.Imaging
Imports System.IO
Imports QRCoder

Module QrCodeApi

    Sub Main(Args As String())
        Dim Listener As New HttpListener
        Dim Prefix As String = "http://127.0.0.1:" & If(Args.Length > 0, Args(0), "8079") & "/"
        Listener.Prefixes.Add(Prefix)
        Listener.Start()
        Console.WriteLine("QR code API listening on " & Prefix)
        Dim Generator As New QRCodeGenerator
        Do
            Dim Ctx As HttpListenerContext = Listener.GetContext()
            Try
                Dim Text As String = Ctx.Request.QueryString("text")
                If String.IsNullOrEmpty(Text) Then
                    Ctx.Response.StatusCode = 400
                Else
                    Dim Png As Byte() = Draw(Generator, Text, Val(Ctx.Request.QueryString("width")), Val(Ctx.Request.QueryString("height")))
                    Ctx.Response.ContentType = "image/png"
                    Ctx.Response.ContentLength64 = Png.Length
                    Ctx.Response.OutputStream.Write(Png, 0, Png.Length)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Ctx.Response.StatusCode = 500
            End Try
            Ctx.Response.Close()
        Loop
    End Sub

    ' Whole pixels per module, so the code stays sharp; the image is at least one pixel a module.
    Private Function Draw(Generator As QRCodeGenerator, Text As String, W As Integer, H As Integer) As Byte()
        Dim Matrix = Generator.CreateQrCode(Text, QRCodeGenerator.ECCLevel.M, eciMode:=QRCodeGenerator.EciMode.Utf8).ModuleMatrix
        Dim N As Integer = Matrix.Count
        W = Math.Max(W, N) : H = Math.Max(H, N)
        Dim Px As Integer = Math.Min(W, H) \ N
        Dim X0 As Integer = (W - Px * N) \ 2, Y0 As Integer = (H - Px * N) \ 2
        Using Bmp As New Bitmap(W, H), G As Graphics = Graphics.FromImage(Bmp), Ms As New MemoryStream
            G.Clear(Color.White)
            For Y As Integer = 0 To N - 1
                For X As Integer = 0 To N - 1
                    If Matrix(Y)(X) Then G.FillRectangle(Brushes.Black, X0 + X * Px, Y0 + Y * Px, Px, Px)
                Next
            Next
            Bmp.Save(Ms, ImageFormat.Png)
            Return Ms.ToArray
        End Using
    End Function

End Module
