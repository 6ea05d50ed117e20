' Prueba de punta a punta: Update.exe en una carpeta de instalacion nueva, contra una carpeta AG/
' servida con python3 -m http.server en 127.0.0.1.
Public Class ActualizacionTests
    Implements IDisposable

    Private ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "UpdateTests" & Guid.NewGuid().ToString("N"))
    Private ReadOnly AG As String = Path.Combine(Raiz, "www", "AG")
    Private ReadOnly Instalacion As String = Path.Combine(Raiz, "instalacion")
    Private ReadOnly Servidor As Process
    Private ReadOnly Puerto As Integer

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(AG, "Datos"))
        Directory.CreateDirectory(Instalacion)
        Dim salida As String = AppDomain.CurrentDomain.BaseDirectory
        For Each archivo In Directory.GetFiles(salida, "System.*.dll").Append(Path.Combine(salida, "Update.exe"))
            File.Copy(archivo, Path.Combine(Instalacion, Path.GetFileName(archivo)))
        Next
        Dim escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        escucha.Start()
        Puerto = CType(escucha.LocalEndpoint, Net.IPEndPoint).Port
        escucha.Stop()
        Servidor = Process.Start(New ProcessStartInfo("python3", $"-m http.server {Puerto} --bind 127.0.0.1 --directory ""{Path.Combine(Raiz, "www")}""") With {.UseShellExecute = False})
        For intento = 1 To 100
            Try
                Using cliente As New Net.Sockets.TcpClient("127.0.0.1", Puerto)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Servidor.Kill()
        Servidor.Dispose()
        Directory.Delete(Raiz, True)
    End Sub

    Private Function Local(carpeta As String, ruta As String) As String
        Return Path.Combine(carpeta, ruta.Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    Private Function Publicar(version As String, ParamArray rutas() As String) As String()
        Dim lineas As New List(Of String)
        Using md5 = Security.Cryptography.MD5.Create()
            For Each ruta In rutas
                lineas.Add(ruta & "|" & BitConverter.ToString(md5.ComputeHash(File.ReadAllBytes(Local(AG, ruta)))).Replace("-", "").ToLower())
            Next
        End Using
        File.WriteAllLines(Path.Combine(AG, "DG.txt"), lineas)
        File.WriteAllText(Path.Combine(AG, "versiondg.txt"), version)
        Return lineas.ToArray()
    End Function

    ' Corre Update.exe como lo corre el usuario y espera a que termine y arranque el juego.
    Private Sub Actualizar()
        Dim info As New ProcessStartInfo(Path.Combine(Instalacion, "Update.exe")) With {.UseShellExecute = False, .WorkingDirectory = Instalacion}
        info.EnvironmentVariables("WEB_URL") = $"http://127.0.0.1:{Puerto}/AG/"
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using updater = Process.Start(info)
            Assert.True(updater.WaitForExit(60000), "Update.exe no termino")
        End Using
        For intento = 1 To 100
            If File.Exists(Path.Combine(Instalacion, "game.log")) Then Exit For
            Threading.Thread.Sleep(100)
        Next
    End Sub

    <Fact>
    Public Sub DescargaLosArchivosEscribeDGyArrancaElJuego()
        File.WriteAllText(Path.Combine(AG, "Datos", "Opciones.ini"), "Sonido=1")
        File.WriteAllText(Path.Combine(AG, "Leeme.txt"), "Hola")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dorteto Game.exe"), Path.Combine(AG, "Dorteto Game.exe"))
        Dim archivos() As String = {"Datos\Opciones.ini", "Leeme.txt", "Dorteto Game.exe"}
        Dim lineas() As String = Publicar("7", archivos)

        Actualizar()

        For Each ruta In archivos
            Assert.Equal(File.ReadAllBytes(Local(AG, ruta)), File.ReadAllBytes(Local(Instalacion, ruta)))
        Next
        Assert.Equal(lineas, File.ReadAllLines(Path.Combine(Instalacion, "DG.txt")))
        Assert.Equal("7", File.ReadAllText(Path.Combine(Instalacion, "versiondg.txt")))
        Assert.True(File.Exists(Path.Combine(Instalacion, "game.log")), "el juego no arranco")
    End Sub
End Class
