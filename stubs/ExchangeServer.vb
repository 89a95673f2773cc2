' Stand-in for Microsoft Exchange Server and its backup and restore API, which these machines lack.
' The server is the folder ExchangeServer\ beside the executable (see the README).
Public Module ExchangeServer

    Private bApiLoaded As Boolean
    Private bRestorePrivilege As Boolean

    Private Function ServerPath() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExchangeServer")
    End Function

    Public Function IsInstalled() As Boolean
        Return File.Exists(Path.Combine(ServerPath(), "Setup.ini"))
    End Function

    Public Function ReadSetup(ByVal sKey As String) As String
        Return Trf_ReadProfile(Path.Combine(ServerPath(), "Setup.ini"), "Setup", sKey)
    End Function

    Public Function GetStorageGroups() As String()
        Return Directory.GetDirectories(ServerPath()).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s).ToArray()
    End Function

    Public Function GetDatabases(ByVal sStorageGroup As String) As String()
        Return Directory.GetFiles(Path.Combine(ServerPath(), sStorageGroup), "*.edb").Select(AddressOf Path.GetFileNameWithoutExtension).OrderBy(Function(s) s).ToArray()
    End Function

    ' The backup and restore API loads only where Exchange is installed.
    Public Function LoadBackupApi() As Boolean
        bApiLoaded = IsInstalled()
        Return bApiLoaded
    End Function

    Public Sub FreeBackupApi()
        bApiLoaded = False
    End Sub

    Public Function SetRestorePrivilege() As Boolean
        bRestorePrivilege = True
        Return True
    End Function

    Public Sub ReleaseRestorePrivilege()
        bRestorePrivilege = False
    End Sub

    Private Function CopyDatabase(ByVal sFromFolder As String, ByVal sPattern As String, ByVal sToFolder As String) As Boolean
        Dim sFiles() As String = {}

        If Directory.Exists(sFromFolder) Then sFiles = Directory.GetFiles(sFromFolder, sPattern)
        If sFiles.Length = 0 Then Return False

        Directory.CreateDirectory(sToFolder)
        For Each sFile As String In sFiles
            File.Copy(sFile, Path.Combine(sToFolder, Path.GetFileName(sFile)), True)
        Next
        Return True
    End Function

    Public Function BackupDatabase(ByVal sStorageGroup As String, ByVal sDatabase As String, ByVal sToFolder As String) As Boolean
        If Not bApiLoaded Then Return False
        Return CopyDatabase(Path.Combine(ServerPath(), sStorageGroup), sDatabase + ".*", sToFolder)
    End Function

    ' Exchange 2007 stores have no streaming file, so for that version only the .edb comes back.
    Public Function RestoreDatabase(ByVal sStorageGroup As String, ByVal sDatabase As String, ByVal sFromFolder As String, ByVal lVersion As Long) As Boolean
        If Not (bApiLoaded And bRestorePrivilege) Then Return False
        Return CopyDatabase(sFromFolder, sDatabase + IIf(lVersion = 2007, ".edb", ".*"), Path.Combine(ServerPath(), sStorageGroup))
    End Function
End Module
