' Prueba de punta a punta: Update.exe en una carpeta de instalacion nueva, contra una carpeta AG/
' servida con python3 -m http.server en 127.0.0.1.
Public Class ActualizacionTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance under xUnit, so every test has its own random root folder,
    ''' its own server and its own install folder, and tests do not interfere.
    ''' </summary>
    Private ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "UpdateTests" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The server root is www, so this folder is reachable at the /AG/ URL that Update.exe is
    ''' given.
    ''' </summary>
    Private ReadOnly AG As String = Path.Combine(Raiz, "www", "AG")
    Private ReadOnly Instalacion As String = Path.Combine(Raiz, "instalacion")
    Private ReadOnly Servidor As Process
    Private ReadOnly Puerto As Integer
    ''' <summary>
    ''' Collects the server's standard error, where python's http.server logs each request. The lock
    ''' is needed because the handler runs on another thread while the tests read it.
    ''' </summary>
    Private ReadOnly Pedidos As New Text.StringBuilder

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(AG, "Datos"))
        Directory.CreateDirectory(Instalacion)
        Dim salida As String = AppDomain.CurrentDomain.BaseDirectory
        ' Puts only Update.exe and the System.*.dll libraries from the test output into the empty
        ' install folder, so the updater runs as it would in a fresh installation.
        For Each archivo In Directory.GetFiles(salida, "System.*.dll").Append(Path.Combine(salida, "Update.exe"))
            File.Copy(archivo, Path.Combine(Instalacion, Path.GetFileName(archivo)))
        Next
        ' Port 0 makes the system choose a free port. The listener is stopped at once so python
        ' can bind that port.
        Dim escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        escucha.Start()
        Puerto = CType(escucha.LocalEndpoint, Net.IPEndPoint).Port
        escucha.Stop()
        Servidor = Process.Start(New ProcessStartInfo("python3", $"-m http.server {Puerto} --bind 127.0.0.1 --directory ""{Path.Combine(Raiz, "www")}""") With {.UseShellExecute = False, .RedirectStandardError = True})
        AddHandler Servidor.ErrorDataReceived, Sub(origen, e)
                                                   SyncLock Pedidos
                                                       Pedidos.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        ' ErrorDataReceived only fires after asynchronous reading of standard error has begun.
        Servidor.BeginErrorReadLine()
        File.WriteAllText(Path.Combine(AG, "Datos", "Opciones.ini"), "Sonido=1")
        File.WriteAllText(Path.Combine(AG, "Leeme.txt"), "Hola")
        File.Copy(Path.Combine(salida, "Dorteto Game.exe"), Path.Combine(AG, "Dorteto Game.exe"))
        ' Waits up to about 10 seconds (100 tries of 100 ms) for the server to accept connections.
        ' If it never does, the constructor still returns and the tests fail later.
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
        ' The server is stopped before the root is deleted, since it serves files from inside it.
        Servidor.Kill()
        Servidor.Dispose()
        Directory.Delete(Raiz, True)
    End Sub

    Private Function Local(carpeta As String, ruta As String) As String
        ' List paths use backslashes, so they are turned into the platform's separator.
        Return Path.Combine(carpeta, ruta.Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' Builds a list line as "path|hash", with the MD5 of the file under AG in lowercase hex and no
    ''' dashes.
    ''' </summary>
    Private Function Linea(ruta As String) As String
        Using md5 = Security.Cryptography.MD5.Create()
            Return ruta & "|" & BitConverter.ToString(md5.ComputeHash(File.ReadAllBytes(Local(AG, ruta)))).Replace("-", "").ToLower()
        End Using
    End Function

    Private Sub Publicar(version As String, ParamArray lineas() As String)
        File.WriteAllLines(Path.Combine(AG, "DG.txt"), lineas)
        File.WriteAllText(Path.Combine(AG, "versiondg.txt"), version)
    End Sub

    ' Corre Update.exe como lo corre el usuario y espera a que termine y arranque el juego.
    Private Sub Actualizar()
        Dim info As New ProcessStartInfo(Path.Combine(Instalacion, "Update.exe")) With {.UseShellExecute = False, .WorkingDirectory = Instalacion}
        ' Points Update.exe at the local server through the WEB_URL variable.
        info.EnvironmentVariables("WEB_URL") = $"http://127.0.0.1:{Puerto}/AG/"
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using updater = Process.Start(info)
            Assert.True(updater.WaitForExit(60000), "Update.exe no termino")
        End Using
        ' The game may write game.log after Update.exe has exited, so this polls for about 10
        ' seconds. It does not fail on timeout, because one test expects the game not to start.
        For intento = 1 To 100
            If File.Exists(Path.Combine(Instalacion, "game.log")) Then Exit For
            Threading.Thread.Sleep(100)
        Next
    End Sub

    ' Una ruta que sale de la instalacion, un archivo que el servidor no tiene y una linea sin "|"
    ' no impiden que lleguen los demas.
    <Fact>
    Public Sub DescargaLosArchivosEscribeDGyArrancaElJuego()
        ' www\fuera.txt is reached from AG as "..\fuera.txt", so its line carries a valid hash.
        File.WriteAllText(Path.Combine(Raiz, "www", "fuera.txt"), "Fuera")
        Dim archivos() As String = {"Datos\Opciones.ini", "Leeme.txt", "Dorteto Game.exe"}
        ' Falta.txt is not on the server, and "Sin separador" is appended as a line without "|".
        Dim lineas() As String = archivos.Select(AddressOf Linea).Concat({Linea("..\fuera.txt"), "Falta.txt|0123"}).ToArray()
        Publicar("7", lineas.Concat({"Sin separador"}).ToArray())

        Actualizar()

        For Each ruta In archivos
            Assert.Equal(File.ReadAllBytes(Local(AG, ruta)), File.ReadAllBytes(Local(Instalacion, ruta)))
        Next
        ' La linea vacia es la del DG.txt que UpdateLauncher crea; lo que no llego no queda como al dia.
        Assert.Equal({""}.Concat(archivos.Select(AddressOf Linea)), File.ReadAllLines(Path.Combine(Instalacion, "DG.txt")))
        Assert.Equal("7", File.ReadAllText(Path.Combine(Instalacion, "versiondg.txt")))
        Assert.True(File.Exists(Path.Combine(Instalacion, "game.log")), "el juego no arranco")
        ' Instalacion\..\fuera.txt would be Raiz\fuera.txt, so this checks that nothing was
        ' written outside the install folder.
        Assert.False(File.Exists(Path.Combine(Raiz, "fuera.txt")))
        Dim errores As String = File.ReadAllText(Path.Combine(Instalacion, "Errores.ini"))
        Assert.Contains("Ruta no valida ..\fuera.txt", errores)
        Assert.Contains($"http://127.0.0.1:{Puerto}/AG/Falta.txt", errores)
    End Sub

    <Fact>
    Public Sub VuelveABajarElJuegoQueFaltaYNadaMas()
        ' The install's DG.txt already lists all three files as current, but only the game
        ' executable is missing from disk.
        Dim lineas() As String = {Linea("Datos\Opciones.ini"), Linea("Leeme.txt"), Linea("Dorteto Game.exe")}
        Publicar("7", lineas)
        File.WriteAllLines(Path.Combine(Instalacion, "DG.txt"), lineas)

        Actualizar()

        Assert.Equal(File.ReadAllBytes(Path.Combine(AG, "Dorteto Game.exe")), File.ReadAllBytes(Path.Combine(Instalacion, "Dorteto Game.exe")))
        Assert.True(File.Exists(Path.Combine(Instalacion, "game.log")), "el juego no arranco")
        ' Files never requested do not appear in the server's request log.
        SyncLock Pedidos
            Assert.DoesNotContain("Leeme.txt", Pedidos.ToString())
            Assert.DoesNotContain("Opciones.ini", Pedidos.ToString())
        End SyncLock
    End Sub

    ' Un juego que no coincide con el MD5 de la lista se borra, tanto al actualizarlo como al bajarlo de nuevo.
    <Fact>
    Public Sub NoArrancaUnJuegoQueNoCoincideConSuMD5()
        Publicar("7", Linea("Leeme.txt"), "Dorteto Game.exe|00000000000000000000000000000000")

        Actualizar()

        Assert.False(File.Exists(Path.Combine(Instalacion, "Dorteto Game.exe")))
        Assert.False(File.Exists(Path.Combine(Instalacion, "game.log")), "arranco un juego que no coincide con su MD5")
        Assert.Equal({"", Linea("Leeme.txt")}, File.ReadAllLines(Path.Combine(Instalacion, "DG.txt")))
    End Sub
End Class
