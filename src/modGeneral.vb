''' <summary>
''' Holds the launcher-wide read-only paths, server URL segments and file names, plus mutable
''' globals for server status and the fetched game version. Values built from
''' Application.StartupPath are fixed when the module is first used.
''' </summary>
Module modGeneral
#Region "Declare"
    Public ReadOnly PATH_MD5 As String = Application.StartupPath & "\DG.txt"

    Public ReadOnly WEB_URL As String = "http://203.0.113.10/"
    Public ReadOnly WEB_PATCH_PVP As String = "AO/"
    Public ReadOnly WEB_PATCH_EXODO As String = "AO/"
    Public ReadOnly WEB_PATCH_AG As String = "AG/"
    Public ReadOnly WEB_STATUS As String = "status.txt"
    Public ReadOnly WEB_CHANGELOG As String = "\changelog.txt"
    Public ReadOnly WEB_CHANGELOG_VERSION As String = "\version.txt"
    ''' <summary>
    ''' Joined with no separator both to the form's server URL and to the startup path when the
    ''' version is saved.
    ''' </summary>
    Public ReadOnly WEB_DG_VERSION As String = "\versiondg.txt"

    Public ReadOnly AG_PATH_MD5 As String = "DG.txt"
    Public ReadOnly AG_PATH_EXE As String = "\Dorteto Game.exe"
    Public ReadOnly AG_PATH_UPDATE As String = "\Update.exe"

    Public ReadOnly EXODO_PATH As String = Application.StartupPath & "\AO\"
    Public ReadOnly EXODO_PATH_MD5 As String = "MD5Classic.txt"
    Public ReadOnly PVP_PATH As String = Application.StartupPath & "\AO\"
    Public ReadOnly PVP_PATH_MD5 As String = "MD5.txt"
    Public ReadOnly RUN_PATH As String = Application.StartupPath & "\run.ini"
    Public STATUS_TDS As Byte
    Public STATUS_BATLE As Byte
    Public WEB_CHANGELOG_TEXT As String
    ''' <summary>
    ''' Set by FrmInitial_Shown from the server's text, and 0 when the reply is empty.
    ''' </summary>
    Public VersionDG_Web As Long

#End Region

End Module
