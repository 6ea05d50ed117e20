' Reglas de FrmInitial que usan las tareas; el formulario se crea pero nunca se muestra.
Public Class FrmInitialTests

    <Fact>
    Public Sub File_SizeDownloadedCambiaDeUnidadEnCadaLimite()
        ' Invariant culture fixes "," as the group separator and "." as the decimal point. Each
        ' unit changes at an exact power of 1024, and 1048575 bytes (1023.999 KB) rounds to
        ' "1,024.00 KB".
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Using formulario As New FrmInitial()
            Assert.Equal("1,023.00 bytes", formulario.File_SizeDownloaded(1023))
            Assert.Equal("1.00 KB", formulario.File_SizeDownloaded(1024))
            Assert.Equal("1,024.00 KB", formulario.File_SizeDownloaded(1048575))
            Assert.Equal("1.00 MB", formulario.File_SizeDownloaded(1048576))
            Assert.Equal("1,024.00 MB", formulario.File_SizeDownloaded(1073741823))
            Assert.Equal("1.00 GB", formulario.File_SizeDownloaded(1073741824))
            Assert.Equal("1,024.00 GB", formulario.File_SizeDownloaded(1099511627775))
            Assert.Equal("1.00 TB", formulario.File_SizeDownloaded(1099511627776))
        End Using
    End Sub

    <Fact>
    Public Sub ISProcessRunningSoloReconoceUnProcesoAbierto()
        Using formulario As New FrmInitial()
            ' The test runner's own process is always running, while a name carrying a new GUID
            ' matches no process.
            Assert.True(formulario.ISProcessRunning(Process.GetCurrentProcess().ProcessName))
            Assert.False(formulario.ISProcessRunning("NingunProceso" & Guid.NewGuid().ToString("N")))
        End Using
    End Sub
End Class
