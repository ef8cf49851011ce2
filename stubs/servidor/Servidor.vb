' Stand-in for the update server: serves over HTTP on 127.0.0.1 the package at /paquete/Paquete.zip, 404 elsewhere.
' servidor.exe PUERTO [CARPETA | PAQUETE.zip]: the package is the ZIP of the folder, the .zip file itself,
' or by default the folder paquete/ beside this program (the stand-in lanrelin26.exe and a blank lanrelin26.mdb).
Module Servidor
    Sub Main(args As String())
        Dim origen As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "paquete"))
        Dim oyente As New HttpListener()
        oyente.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        oyente.Start()
        Console.WriteLine($"Sirviendo {origen} en http://127.0.0.1:{args(0)}/paquete/Paquete.zip")
        Do
            Dim contexto As HttpListenerContext = oyente.GetContext()
            Using respuesta As HttpListenerResponse = contexto.Response
                If contexto.Request.Url.AbsolutePath <> "/paquete/Paquete.zip" Then
                    respuesta.StatusCode = 404
                    Continue Do
                End If
                Dim datos As Byte() = If(Directory.Exists(origen), Comprimir(origen), File.ReadAllBytes(origen))
                respuesta.ContentLength64 = datos.Length
                respuesta.OutputStream.Write(datos, 0, datos.Length)
            End Using
        Loop
    End Sub

    Private Function Comprimir(carpeta As String) As Byte()
        Dim zip As String = Path.GetTempFileName()
        File.Delete(zip)
        ZipFile.CreateFromDirectory(carpeta, zip)
        Comprimir = File.ReadAllBytes(zip)
        File.Delete(zip)
    End Function
End Module
