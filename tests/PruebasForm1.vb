Public Class PruebasForm1
    Implements IDisposable

    Private ReadOnly carpeta As String = Application.StartupPath
    ''' <summary>
    ''' Four folders up from the startup folder, in stubs/bin, where servidor.exe and
    ''' paquete/lanrelin26.exe are expected.
    ''' </summary>
    Private ReadOnly stubs As String = Path.GetFullPath(Path.Combine(carpeta, "../../../../stubs/bin"))
    Private ReadOnly paquete As String = Path.Combine(carpeta, "prueba", "Paquete.zip")
    Private ReadOnly dialogos As New List(Of String)
    Private servidor As Process
    Private form As Form1
    Private estado As Label
    Private boton As Button
    Private barra As ProgressBar

    Public Sub New()
        ' Removes the database, any backups, the log and any other lanrelin26 files, so Single()
        ' and the File.Exists checks below see only this run's output.
        For Each archivo As String In Directory.GetFiles(carpeta, "lanrelin26*")
            File.Delete(archivo)
        Next
        If Directory.Exists(Path.Combine(carpeta, "datos")) Then Directory.Delete(Path.Combine(carpeta, "datos"), True)
        Directory.CreateDirectory(Path.GetDirectoryName(paquete))
        ' ZipFile.Open in Create mode fails if the file already exists, so a package left by an
        ' earlier test has to go.
        File.Delete(paquete)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form?.Dispose()
        ' servidor is set only once Actualizar has run; it is killed without waiting for it to
        ' exit.
        servidor?.Kill()
    End Sub

    Private Sub Mostrar()
        ' Installs a WinForms context on the test thread, so work posted to it runs there when
        ' Esperar pumps messages.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        form = New Form1()
        form.Show()
        ' Looks up top-level controls by name; a name that is not found gives Nothing.
        estado = CType(form.Controls("LabelStatus"), Label)
        boton = CType(form.Controls("ButtonDownload"), Button)
        barra = CType(form.Controls("ProgressBarDownload"), ProgressBar)
    End Sub

    Private Sub CrearPaquete(ParamArray entradas As String())
        Using zip As ZipArchive = ZipFile.Open(paquete, ZipArchiveMode.Create)
            For Each nombre As String In entradas
                ' Only lanrelin26.exe is a real program, so starting it writes the log. Names
                ' ending in "/" become folder entries, and any other entry holds "nueva " plus its
                ' name, e.g. "nueva lanrelin26.mdb".
                If nombre = "lanrelin26.exe" Then
                    zip.CreateEntryFromFile(Path.Combine(stubs, "paquete", nombre), nombre)
                ElseIf nombre.EndsWith("/") Then
                    zip.CreateEntry(nombre)
                Else
                    Using escritor As New StreamWriter(zip.CreateEntry(nombre).Open())
                        escritor.Write("nueva " & nombre)
                    End Using
                End If
            Next
        End Using
    End Sub

    ' Serves the package from the stand-in server, clicks the button and lets the form's events run,
    ' closing each dialog that it opens, until the status no longer says that work goes on.
    Private Sub Actualizar(Optional ruta As String = "/paquete/Paquete.zip")
        ' Fixed port 18080; the package path is quoted in case it contains spaces.
        servidor = Process.Start(New ProcessStartInfo(Path.Combine(stubs, "servidor.exe"), $"18080 ""{paquete}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, which it does only after the listener has
        ' started, so the click never races the server.
        servidor.StandardOutput.ReadLine()
        Mostrar()
        ' Mono reads no test assembly's config: DownloadUrl is pointed at the stand-in server here.
        Dim ajustes As Configuration.ApplicationSettingsBase = GetType(Form1).Assembly.GetType("vellevik.My.MySettings").GetProperty("Default").GetValue(Nothing)
        ' The failure test passes a path that the server answers with 404.
        ajustes("DownloadUrl") = "http://127.0.0.1:18080" & ruta
        Using cierre As New Timer With {.Interval = 100, .Enabled = True}
            ' Runs every 100 ms on the test thread while Esperar pumps messages, records the title
            ' of every form other than the main one in dialogos, and closes it so the update can
            ' go on.
            AddHandler cierre.Tick, Sub()
                                        For Each dialogo As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                                            dialogos.Add(dialogo.Text)
                                            dialogo.Close()
                                        Next
                                    End Sub
            boton.PerformClick()
            ' A status containing "..." counts as work still in progress.
            Esperar(Function() Not estado.Text.Contains("..."))
        End Using
    End Sub

    Private Shared Sub Esperar(hecho As Func(Of Boolean))
        Dim limite As Date = Date.Now.AddSeconds(30)
        ' When the 30-second limit passes it returns without an error, so a hang shows up as
        ' failed asserts.
        Do Until hecho() OrElse Date.Now > limite
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub ArrancaConLaVentanaLista()
        ' The real program must still be running after 3 seconds, so it did not crash on start.
        Using programa As Process = Process.Start(Path.Combine(carpeta, "vellevik.exe"))
            Threading.Thread.Sleep(3000)
            Assert.False(programa.HasExited)
            programa.Kill()
        End Using
        Mostrar()
        Assert.Equal("Listo para descargar", estado.Text)
        Assert.True(boton.Enabled)
        Assert.Equal({0, 100, 0}, {barra.Minimum, barra.Maximum, barra.Value})
    End Sub

    <Fact>
    Public Sub GuardaLaBaseViejaExtraeYArranca()
        File.WriteAllText(Path.Combine(carpeta, "lanrelin26.mdb"), "vieja")
        CrearPaquete("lanrelin26.exe", "lanrelin26.mdb", "datos/", "datos/leeme.txt")
        Actualizar()
        Assert.Equal("Aplicación iniciada", estado.Text)
        Assert.Equal(100, barra.Value)
        ' Exactly one backup must exist, named with 8 digits, a space and 4 digits.
        Dim vieja As String = Directory.GetFiles(carpeta, "lanrelin26_*.mdb").Single()
        Assert.Matches("lanrelin26_\d{8} \d{4}\.mdb$", vieja)
        Assert.Equal("vieja", File.ReadAllText(vieja))
        Assert.Equal("nueva lanrelin26.mdb", File.ReadAllText(Path.Combine(carpeta, "lanrelin26.mdb")))
        Assert.Equal("nueva datos/leeme.txt", File.ReadAllText(Path.Combine(carpeta, "datos", "leeme.txt")))
        ' The stub runs as its own process, so the log can appear after the status has changed.
        Esperar(Function() File.Exists(Path.Combine(carpeta, "lanrelin26.log")))
        Assert.True(File.Exists(Path.Combine(carpeta, "lanrelin26.log")))
    End Sub

    <Fact>
    Public Sub UnaDescargaFallidaNoTocaLaBase()
        File.WriteAllText(Path.Combine(carpeta, "lanrelin26.mdb"), "vieja")
        CrearPaquete("lanrelin26.exe")
        ' A valid package also sits in the folder as lanrelin26.zip, yet a failed download must
        ' leave the database as it was and start nothing.
        File.Copy(paquete, Path.Combine(carpeta, "lanrelin26.zip"))
        Actualizar("/no/existe.zip")
        Assert.Equal({"Error"}, dialogos)
        Assert.Equal("Error en descarga", estado.Text)
        Assert.Equal("vieja", File.ReadAllText(Path.Combine(carpeta, "lanrelin26.mdb")))
        Assert.Empty(Directory.GetFiles(carpeta, "lanrelin26_*.mdb"))
        Assert.False(File.Exists(Path.Combine(carpeta, "lanrelin26.log")))
    End Sub

    <Fact>
    Public Sub RechazaUnaEntradaFueraDeLaCarpeta()
        ' The entry would resolve to the folder's parent, so extraction must fail before anything
        ' is written there.
        CrearPaquete("lanrelin26.exe", "../fuera.txt")
        Actualizar()
        Assert.Equal({"Error"}, dialogos)
        Assert.Equal("Error en extracción", estado.Text)
        Assert.False(File.Exists(Path.Combine(carpeta, "..", "fuera.txt")))
        Assert.False(File.Exists(Path.Combine(carpeta, "lanrelin26.log")))
    End Sub

    <Fact>
    Public Sub SinEjecutableLoDice()
        CrearPaquete("lanrelin26.mdb")
        Actualizar()
        Assert.Equal({"Error"}, dialogos)
        Assert.Equal("Ejecutable no encontrado", estado.Text)
    End Sub
End Class
