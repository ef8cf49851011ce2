Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Public Class Form1

    ''' <summary>
    ''' The downloaded archive is saved next to the launcher's own executable, and the extraction
    ''' below reads it back from this same path.
    ''' </summary>
    Private downloadPath As String = Path.Combine(Application.StartupPath, "lanrelin26.zip")
    Private extractPath As String = Application.StartupPath

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ButtonDownload.Enabled = True
        ProgressBarDownload.Minimum = 0
        ' A range of 0 to 100 matches the ProgressPercentage values that the progress handler
        ' copies straight into the bar.
        ProgressBarDownload.Maximum = 100
        LabelStatus.Text = "Listo para descargar"
    End Sub

    Private Sub ButtonDownload_Click(sender As Object, e As EventArgs) Handles ButtonDownload.Click
        ' The button stays disabled after this point, even on the error paths, so each form
        ' session allows only one download attempt.
        ButtonDownload.Enabled = False
        LabelStatus.Text = "Iniciando descarga..."

        Using client As New WebClient()
            AddHandler client.DownloadProgressChanged, AddressOf Client_DownloadProgressChanged
            AddHandler client.DownloadFileCompleted, AddressOf Client_DownloadFileCompleted

            Dim url As String = My.Settings.DownloadUrl

            ' The call returns at once; the two handlers attached above report progress and the
            ' final result.
            client.DownloadFileAsync(New Uri(url), downloadPath)
        End Using
    End Sub

    Private Sub Client_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        ProgressBarDownload.Value = e.ProgressPercentage
        ' Sizes are divided by 1024 and shown with one decimal, so 2048 bytes received appears as
        ' 2.0 KB.
        LabelStatus.Text = $"Descargando... {e.ProgressPercentage}% ({e.BytesReceived / 1024:N1} KB de {e.TotalBytesToReceive / 1024:N1} KB)"
    End Sub

    Private Sub Client_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs)
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            ' A cancelled download can arrive with no Error, and then the ?. operator leaves the
            ' message text empty.
            MessageBox.Show($"Error durante la descarga: {e.Error?.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            LabelStatus.Text = "Error en descarga"
            Return
        End If

        LabelStatus.Text = "Descarga completada. Preparando extracción..."

        Try
            If File.Exists(downloadPath) Then

                Dim archivoFinal As String = Path.Combine(extractPath, "lanrelin26.mdb")

                If File.Exists(archivoFinal) Then

                    ' The format puts a space between the date and the time, and it has minute
                    ' precision, so a second backup within the same minute makes File.Move throw,
                    ' which the Catch below reports.
                    Dim fechaActual As String = DateTime.Now.ToString("yyyyMMdd HHmm")
                    Dim nuevoNombre As String = Path.Combine(extractPath, $"lanrelin26_{fechaActual}.mdb")
                    File.Move(archivoFinal, nuevoNombre)
                End If

                Dim basePath As String = Path.GetFullPath(extractPath)
                ' The trailing separator makes the prefix check below match only the folder
                ' itself, so a base of "C:\app\" rejects "C:\app2\x".
                If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    basePath &= Path.DirectorySeparatorChar
                End If

                Using zipArchive As ZipArchive = ZipFile.Open(downloadPath, ZipArchiveMode.Read)
                    For Each entry As ZipArchiveEntry In zipArchive.Entries
                        ' GetFullPath resolves ".." segments, so an entry like "..\x.dll" points
                        ' outside the folder and is rejected; any files already extracted stay on
                        ' disk.
                        Dim destinationPath As String = Path.GetFullPath(Path.Combine(basePath, entry.FullName))
                        If Not destinationPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IOException($"La entrada '{entry.FullName}' queda fuera de la carpeta de destino.")
                        End If

                        Dim directoryPath As String = Path.GetDirectoryName(destinationPath)
                        If Not String.IsNullOrEmpty(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                            Directory.CreateDirectory(directoryPath)
                        End If

                        ' Entries for folders have an empty Name and nothing to write.
                        If String.IsNullOrEmpty(entry.Name) Then Continue For ' Folder entry: its folder is created above

                        entry.ExtractToFile(destinationPath, True) ' Overwrite existing files
                    Next
                End Using

                LabelStatus.Text = "Extracción completada. Ejecutando aplicación..."
                ' This runs only after every entry has been extracted without an exception.
                EjecutarAplicacion()
            Else
                LabelStatus.Text = "Archivo ZIP no encontrado"
            End If

        Catch ex As Exception
            MessageBox.Show($"Error durante el proceso: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            LabelStatus.Text = "Error en extracción"
        End Try
    End Sub
    Private Sub EjecutarAplicacion()
        Dim appPath As String = Path.Combine(extractPath, "lanrelin26.exe")

        If File.Exists(appPath) Then
            Process.Start(New ProcessStartInfo(appPath) With {.UseShellExecute = True})
            LabelStatus.Text = "Aplicación iniciada"
        Else
            MessageBox.Show("No se encontró el ejecutable lanrelin26.exe.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            LabelStatus.Text = "Ejecutable no encontrado"
        End If

        ' The launcher closes in both branches, including after the missing-file message is
        ' dismissed.
        Application.Exit()
    End Sub
End Class
