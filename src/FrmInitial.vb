Imports System.ComponentModel
Imports System.IO
Imports System.Net
Public Class FrmInitial
#Region "Declare"

    ''' <summary>
    ''' Set False before each wait loop in UpdateLauncher and set True by OnDownloadComplete whether
    ''' the download worked or not. The busy loop ends only when it turns True.
    ''' </summary>
    Private DownloadFinished As Boolean
    ''' <summary>
    ''' Outcome of the latest download. It is read after the wait loop to decide whether to verify
    ''' the hash and record the file.
    ''' </summary>
    Private DownloadingExito As Boolean
    ''' <summary>
    ''' Relative name of the file being fetched, shown in the progress label and written in error
    ''' log entries.
    ''' </summary>
    Private TEMP_ARCHIVE As String

    Public ReadOnly ARCHIVE_MD5 As String = "DG.txt"
    Public ReadOnly ARCHIVE_EXE As String = "Dorteto Game.exe"
    Public ReadOnly PATH_ARCHIVE_LOG_ERROR As String = Application.StartupPath & "\Errores.ini"
    Public ReadOnly PATH_ARCHIVE_MD5 As String = Application.StartupPath & "\" & ARCHIVE_MD5
    Public ReadOnly PATH_ARCHIVE_EXE As String = Application.StartupPath & "\" & ARCHIVE_EXE

    ''' <summary>
    ''' The WEB_URL environment variable overrides the built-in server folder. Inside this form this
    ''' member is used instead of the module's WEB_URL, and it must end with "/" because file names
    ''' are appended to it directly.
    ''' </summary>
    Public ReadOnly WEB_URL As String = If(Environment.GetEnvironmentVariable("WEB_URL"), "http://203.0.113.10/AG/")

    ''' <summary>
    ''' One parsed "name|hash" line of the hash list, with the name relative to the startup folder.
    ''' </summary>
    Public Structure FileHash
        Public Filename As String
        Public MD5 As String
    End Structure

#End Region
    Public Sub New()

        ' Llamada necesaria para el Diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().


    End Sub
    Private Sub OnDownloadComplete(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        Try


            ' The WebClient that raised the event is disposed here, so each client from
            ' File_Download is released once its download ends.
            Using webClient As WebClient = CType(sender, WebClient)
                ' Cancellation and errors both end the wait as a failure. UpdateLauncher then
                ' skips hashing and leaves that file's list entry unchanged.
                If Not e.Cancelled AndAlso e.Error Is Nothing Then
                    DownloadFinished = True
                    DownloadingExito = True
                Else
                    DownloadFinished = True
                    DownloadingExito = False
                    lblPatch.Text = "Error descarga " + TEMP_ARCHIVE
                    Log("OnDownloadComplete:: " + e.Error.ToString() + " in " + TEMP_ARCHIVE, PATH_ARCHIVE_LOG_ERROR)
                End If
            End Using
        Catch ex As Exception
            Log("OnDownloadComplete:: " & e.Error.ToString(), PATH_ARCHIVE_LOG_ERROR)
        End Try
    End Sub

    Private Sub ShowDownloadProgress(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

        ' TotalBytesToReceive is -1 when the server sends no length, and File_SizeDownloaded
        ' returns Nothing for that value.
        Dim numerador As Double = e.BytesReceived
        Dim denominador As Double = e.TotalBytesToReceive
        lblPatch.Text = "..." + TEMP_ARCHIVE
        lblPorcentaje.Text = e.ProgressPercentage & "%"
        lblBytes.Text = "(" & File_SizeDownloaded(numerador) & "/" & File_SizeDownloaded(denominador) & ")"
        ProgressDownload.Value = e.ProgressPercentage
    End Sub

#Region "Funciones"

    ''' <summary>
    ''' Picks the largest power-of-1024 unit that the value reaches and formats it with two
    ''' decimals. For example, 1536 gives 1536/1024 = "1.50 KB" and 5242880 gives "5.00 MB".
    ''' Negative input matches no case and returns Nothing.
    ''' </summary>
    Function File_SizeDownloaded(Bytes As Double) As String
        Try
            Select Case Bytes
                Case Is >= 1099511627776
                    File_SizeDownloaded = FormatNumber(Bytes / 1099511627776, 2) & " TB"                 'Check for TeraBytes
                Case 1073741824 To 1099511627775
                    File_SizeDownloaded = FormatNumber(Bytes / 1073741824, 2) & " GB"                  'Check for GigaBytes
                Case 1048576 To 1073741823
                    File_SizeDownloaded = FormatNumber(Bytes / 1048576, 2) & " MB"                   'Check for MegaBytes
                Case 1024 To (1048576 - 1)
                    File_SizeDownloaded = FormatNumber(Bytes / 1024, 2) & " KB"                 'Check for KiloBytes
                Case 0 To (1024 - 1)
                    File_SizeDownloaded = FormatNumber(Bytes, 2) & " bytes"                 'Bytes
                Case Else
                    Return Nothing
            End Select
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends one line per call, prefixed with the day-month-year date and a 12-hour time. The
    ''' file is created if it is absent and closed after each write.
    ''' </summary>
    Sub Log(Text As String, FilePath As String)
        Using sw As StreamWriter = New StreamWriter(FilePath, True)
            sw.WriteLine(DateTime.Now.ToString("dd-MM-yyyy") + " " + DateTime.Now.ToString("hh:mm:ss") + " " + Text)
        End Using
    End Sub

    Function ISProcessRunning(ProcessName As String) As Boolean
        If Process.GetProcessesByName(ProcessName).Length > 0 Then
            ISProcessRunning = True
        Else
            ISProcessRunning = False
        End If
    End Function

    ''' <summary>
    ''' Splits on LF with empty entries dropped, and Trim removes any trailing CR, so both CRLF and
    ''' LF lists parse. For example, "Data\a.ind|ABC" yields Filename "Data\a.ind" and MD5 "ABC".
    ''' Lines with no "|" or with more than one are skipped.
    ''' </summary>
    Function ParseFileHashes(content As String) As List(Of FileHash)
        Dim result As New List(Of FileHash)
        Dim Lines() As String = content.Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)

        For Each line In Lines
            Dim parts() As String = line.Trim().Split("|"c)
            If parts.Length = 2 Then
                Dim item As FileHash
                item.Filename = parts(0).Trim()
                item.MD5 = parts(1).Trim()
                result.Add(item)
            End If
        Next

        Return result
    End Function

    Public Sub UpdateLauncher()
        'Update
        If Not File.Exists(PATH_MD5) Then
            ' A missing local list is created holding only a line break, so every server entry
            ' counts as new and gets downloaded.
            Save_Archive_Text(PATH_MD5, Nothing)
        End If
        Try
            ' Files held open by the running game could not be replaced, so the launcher quits
            ' instead, and End stops the process at once.
            If ISProcessRunning("Dorteto Game") Then
                MsgBox("La aplicación Dorteto Game se encuentra abierta. Ciérrala para actualizar correctamente.")
                Application.Exit()
                End
            End If
            ' On timeout or failure this is an empty string, which parses to no entries, so
            ' nothing is downloaded.
            Dim md5Server As String = Load_Value_Web(WEB_URL & ARCHIVE_MD5)
            Dim serverMD5List As List(Of FileHash) = ParseFileHashes(md5Server)

            ' Lee las líneas del archivo 'Dg.txt' en un array de cadenas
            Dim fileArray() As String = File.ReadAllLines(PATH_ARCHIVE_MD5)

            ' Convierte el array de cadenas en una lista de cadenas para poder añadir nuevos elementos si fuera necesario
            Dim md5List As New List(Of String)(fileArray)

            Dim filesToUpdate As New List(Of FileHash)

            ' Verifica las líneas del servidor que no están en nuestro archivo DG.txt
            For Each item In serverMD5List
                ' The whole local line is compared exactly and case-sensitively, so a changed
                ' hash, or a difference in spacing or case, triggers a download.
                If Not md5List.Contains(item.Filename & "|" & item.MD5) Then
                    filesToUpdate.Add(item)
                End If
            Next

            ' Descarga los archivos que no están en nuestro archivo DG.txt
            For Each item In filesToUpdate
                ' Server names that resolve outside the startup folder, such as "..\x.dll", are
                ' logged and skipped.
                If Not IsInsideStartupPath(item.Filename) Then
                    Log("UpdateLauncher:: Ruta no valida " + item.Filename, PATH_ARCHIVE_LOG_ERROR)
                    Continue For
                End If
                ' Keeps everything up to and including the last backslash. "Graficos\1.bmp" gives
                ' "Graficos\", while a name with no backslash gives "", so the check falls back to
                ' the startup folder itself.
                Dim folderPath As String = item.Filename.Substring(0, item.Filename.Length - Len(Mid(item.Filename, InStrRev(item.Filename, "\", -1) + 1)))
                If Not Directory.Exists(Application.StartupPath & "\" & folderPath) Then
                    Directory.CreateDirectory(Application.StartupPath & "\" & folderPath)
                End If
                File_Download(WEB_URL & item.Filename, Application.StartupPath & "\" & item.Filename)
                TEMP_ARCHIVE = item.Filename
                DownloadFinished = False
                ' Pumping messages lets the WebClient progress and completion handlers run on this
                ' UI thread. Only OnDownloadComplete ends this loop.
                While Not DownloadFinished
                    Application.DoEvents()
                End While
                ' The entry is recorded only after a successful download with a matching hash. A
                ' mismatching file is deleted by Check_Archive_MD5 and its old line stays, so the
                ' file is fetched again on the next run.
                If DownloadingExito AndAlso Check_Archive_MD5(Application.StartupPath & "\" & item.Filename, item.MD5) Then
                    UpdateOrAddMD5(md5List, item.Filename, item.Filename & "|" & item.MD5)
                End If
            Next


            ' This runs even when every list entry matched, so a missing game executable is
            ' fetched again and checked against the hash the server lists for it.
            If Not File.Exists(PATH_ARCHIVE_EXE) Then
                lblPatch.Text = "ERROR 'Dorteto Game.exe'. Intentando descargar de nuevo."
                TEMP_ARCHIVE = ARCHIVE_EXE
                File_Download(WEB_URL & TEMP_ARCHIVE, PATH_ARCHIVE_EXE)
                DownloadFinished = False
                While Not DownloadFinished
                    Application.DoEvents()
                End While
                If DownloadingExito Then Check_Archive_MD5(PATH_ARCHIVE_EXE, serverMD5List.Find(Function(item) item.Filename = ARCHIVE_EXE).MD5)
            End If

            ' AG_PATH_MD5 names the same DG.txt that was read above, so the updated list replaces
            ' the local one.
            File.WriteAllLines(Application.StartupPath & "\" & AG_PATH_MD5, md5List)
            ' Stores the version that FrmInitial_Shown fetched before this method ran.
            File.WriteAllText(Application.StartupPath & WEB_DG_VERSION, VersionDG_Web)
            Call Shell(PATH_ARCHIVE_EXE, vbNormalFocus)
        Catch ex As IOException
            Log("Initial_Server:: " & ex.Message, PATH_ARCHIVE_LOG_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' GetFullPath resolves ".." segments, and a trailing separator is added to the base path so a
    ''' sibling folder whose name merely begins with the base name is rejected. Any resolution error
    ''' counts as outside.
    ''' </summary>
    Private Function IsInsideStartupPath(relativePath As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(Application.StartupPath)
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                basePath &= Path.DirectorySeparatorChar
            End If
            Dim fullPath As String = Path.GetFullPath(Application.StartupPath & "\" & relativePath)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Entries are keyed by the text before the first "|" (character 124). The first line with the
    ''' same name is overwritten, otherwise the entry is appended, and the function always returns
    ''' True.
    ''' </summary>
    Private Function UpdateOrAddMD5(ByRef md5List As List(Of String), ByVal filePath As String, ByVal newValue As String) As Boolean
        For i As Integer = 0 To md5List.Count - 1
            Dim currentPath As String = Me.ReadField(1, md5List(i), 124)
            If currentPath = filePath Then
                md5List(i) = newValue
                Return True
            End If
        Next
        md5List.Add(newValue)
        Return True
    End Function

    ' Borra el archivo descargado si su MD5 no es el de la lista del servidor.
    Function Check_Archive_MD5(FilePath As String, MD5 As String) As Boolean
        ' The Using block closes the file before the delete below. The hex digest has its dashes
        ' removed and is compared case-insensitively with the listed hash.
        Using oMD5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create(), oData As Stream = File.OpenRead(FilePath)
            Check_Archive_MD5 = BitConverter.ToString(oMD5.ComputeHash(oData)).Replace("-", "").Equals(MD5, StringComparison.OrdinalIgnoreCase)
        End Using
        If Not Check_Archive_MD5 Then
            Log("Check_Archive_MD5:: MD5 no valido " + FilePath, PATH_ARCHIVE_LOG_ERROR)
            File.Delete(FilePath)
        End If
    End Function

    Public Sub Save_Archive_Text(FilePath As String, Text As String)
        ' CreateText truncates an existing file. Passing Nothing leaves the file holding a single
        ' line break.
        Using sw As IO.StreamWriter = IO.File.CreateText(FilePath)
            sw.WriteLine(Text)
        End Using
    End Sub

    Public Sub Save_Archive_Text_Line(FilePath As String, Text As String)
        Using sw As IO.StreamWriter = IO.File.AppendText(FilePath)
            sw.WriteLine(Text)
        End Using
    End Sub

    Function Load_Value_Web(URL As String) As String
        Dim oData As Stream
        ' This sets TLS 1.2 for the whole process, so later WebClient downloads use it too.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim oClient As New WebClient()
        Try

            Dim downloadTask As Task(Of Stream) = Task.Run(Function() oClient.OpenRead(URL))
            ' Waits at most five seconds. A stream that arrives later is disposed by the
            ' continuation, and the caller gets an empty string, as it does on any exception.
            If Task.WaitAll(New Task() {downloadTask}, TimeSpan.FromSeconds(5)) Then
                oData = downloadTask.Result
                ' The returned text is read before Finally disposes the stream and the client.
                Return New StreamReader(oData).ReadToEnd()
            Else
                downloadTask.ContinueWith(Sub(t) If t.Status = TaskStatus.RanToCompletion Then t.Result.Dispose())
                Return String.Empty
            End If
        Catch ex As Exception
            Return String.Empty
        Finally
            oClient.Dispose()
            If oData IsNot Nothing Then
                oData.Dispose()
            End If
        End Try

    End Function

    Function Load_Archive_Text(FilePath As String) As String
        Using sr As IO.StreamReader = New IO.StreamReader(FilePath)
            Load_Archive_Text = sr.ReadToEnd
        End Using
    End Function

    ''' <summary>
    ''' Returns the Pos-th field (1-based), or the rest of the text when no further separator
    ''' exists. For example, ReadField(1, "a\b.txt|ABC", 124) finds "|" at position 8 and returns
    ''' Mid(text, 1, 7) = "a\b.txt", and ReadField(2, "a|b", 124) returns "b".
    ''' </summary>
    Function ReadField(Pos As Integer, ByRef Text As String, SepASCII As Byte) As String
        Dim i As Long,
            LastPos As Long,
            CurrentPos As Long,
            Result As String,
            Sep As String

        Sep = Chr(SepASCII)

        For i = 1 To Pos
            LastPos = CurrentPos
            CurrentPos = InStr(LastPos + 1, Text, Sep, vbBinaryCompare)
        Next

        If CurrentPos = 0 Then
            Result = Mid$(Text, LastPos + 1, Len(Text) - LastPos)
        Else
            Result = Mid$(Text, LastPos + 1, CurrentPos - LastPos - 1)
        End If

        Return Result
    End Function

    Private Sub FrmInitial_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' This must run before UpdateLauncher, which saves the value. Val reads the leading
        ' number, so an empty reply gives 0.
        VersionDG_Web = Val(Load_Value_Web(WEB_URL & WEB_DG_VERSION))
        UpdateLauncher()
        Application.Exit()
        End
    End Sub

    ''' <summary>
    ''' An Async Sub returns to its caller at the first Await, so the caller learns of completion
    ''' only through the handlers wired here. Failures to start or await the download are only
    ''' logged.
    ''' </summary>
    Private Async Sub File_Download(Url As String, FilePath As String)
        Try
            Dim webClient As New WebClient()
            AddHandler webClient.DownloadProgressChanged, AddressOf ShowDownloadProgress
            AddHandler webClient.DownloadFileCompleted, AddressOf OnDownloadComplete
            Await webClient.DownloadFileTaskAsync(New Uri(Url), FilePath)
        Catch
            Log("File_Download:: Url:" + Url + " in path " + FilePath, PATH_ARCHIVE_LOG_ERROR)
        End Try
    End Sub

#End Region
End Class
