''' <summary>
''' Reads Exchange Server's layout, backs up a listed set of its databases to a folder and restores
''' them, recording results in .ini files and logs. FillExchangeTreeview fills tvExchange, and
''' Exchtreeinfo then flattens that tree into ExchTreeInfo.ini, so the fill must run first. For
''' backup, AssignExchangeBackupset loads exEnumbackupitems, and EXchangetoLocaldisk copies each
''' item and lists the ones that succeeded in ExchBackup.ini. ExchangeRestore later reads that
''' file's Count and ItemN keys back. Paths under sInstallPath are built by plain concatenation, so
''' it must be set, ending in a separator, before any of these run; sSessionFileName must be set
''' before the transfer log is written.
''' </summary>
Module ExchangeModule

    Public OPER_ABORT As Boolean
    Public sInstallPath As String
    Public sCommonPath As String
    Public sSessionFileName As String
    ' The items of the backup set, each as <storage group>\<database>.
    Public exEnumbackupitems As New Collection
    ' The server as its root, the storage groups under it and their databases under those.
    Public tvExchange As New TreeView

    ''' <summary>
    ''' Reads one key through a 1024-character buffer. GetPrivateProfileString returns how many
    ''' characters it copied, and Left cuts the buffer to that length. A missing key or file
    ''' therefore gives the empty default, and a value of 1024 or more characters comes back cut to
    ''' 1023.
    ''' </summary>
    Public Function Trf_ReadProfile(ByVal sFileName As String, ByVal sSection As String, ByVal sKey As String) As String
        Dim sBuffer As New StringBuilder(1024)
        Dim lRet As Long

        lRet = GetPrivateProfileString(sSection, sKey, "", sBuffer, sBuffer.Capacity, sFileName)
        Trf_ReadProfile = Left(sBuffer.ToString(), lRet)
    End Function

    Private Sub AppendLogLine(ByVal sFileName As String, ByVal sMessage As String)
        ' File.AppendAllText creates a missing file but not a missing folder, so the log's folder
        ' must already exist. Each line is the current time, " : ", the message and CRLF.
        File.AppendAllText(sFileName, CStr(Now) + " : " + sMessage + vbCrLf)
    End Sub

    Public Sub WriteTrace(ByVal sMessage As String)
        AppendLogLine(sInstallPath + "IBCOMMON\ExchTrace.txt", sMessage)
    End Sub

    Public Sub Opt_WriteInto_TransferLog(ByVal sMessage As String)
        AppendLogLine(sSessionFileName, sMessage)
    End Sub

    Public Function IsExchange() As Long
        ' Gives 1 or 0 as a Long rather than a Boolean, and callers here compare it with 1.
        IsExchange = IIf(ExchangeServer.IsInstalled(), 1, 0)
    End Function

    Public Sub FillExchangeTreeview()
        Dim nodeServer As TreeNode
        Dim nodeSG As TreeNode

        ' Clearing first keeps repeated calls from doubling the tree; where Exchange is not
        ' installed, the tree is left empty.
        tvExchange.Nodes.Clear()
        If (IsExchange() <> 1) Then
            Exit Sub
        End If

        ' The root's text is the Server key of the server setup. Storage groups and databases keep
        ' the order ExchangeServer returns them in.
        nodeServer = tvExchange.Nodes.Add(ExchangeServer.ReadSetup("Server"))
        For Each sSG As String In ExchangeServer.GetStorageGroups()
            nodeSG = nodeServer.Nodes.Add(sSG)
            For Each sDB As String In ExchangeServer.GetDatabases(sSG)
                nodeSG.Nodes.Add(sDB)
            Next
        Next
    End Sub

    ' Writes the tree to ExchTreeInfo.ini, then STATUS, which tells the caller that the file is complete.
    Public Sub Exchtreeinfo(ByVal sStatus As String)
        Dim sIniFile As String = sInstallPath + "ExchTreeInfo.ini"
        Dim nodeSG As TreeNode
        Dim i As Integer
        Dim j As Integer

        ' Keys are numbered from 1 while node indexes start at 0, hence i - 1 and j - 1. Each
        ' group's databases go under a section named after that group, so two groups holding two
        ' and one databases give SG1, SG2 and SGCOUNT=2, plus DB1 and DB2 in the first group's
        ' section and DB1 in the second's.
        For Each nodeServer As TreeNode In tvExchange.Nodes
            ' The file is not cleared first, so keys left from a larger earlier tree survive, and
            ' readers must go by SGCOUNT and DBCOUNT.
            WritePrivateProfileString("IBEXCHINFO", "SERVER", nodeServer.Text, sIniFile)
            WritePrivateProfileString("IBEXCHINFO", "SGCOUNT", nodeServer.Nodes.Count, sIniFile)
            For i = 1 To nodeServer.Nodes.Count
                nodeSG = nodeServer.Nodes(i - 1)
                WritePrivateProfileString("IBEXCHINFO", "SG" & i, nodeSG.Text, sIniFile)
                WritePrivateProfileString(nodeSG.Text, "DBCOUNT", nodeSG.Nodes.Count, sIniFile)
                For j = 1 To nodeSG.Nodes.Count
                    WritePrivateProfileString(nodeSG.Text, "DB" & j, nodeSG.Nodes(j - 1).Text, sIniFile)
                Next
            Next
        Next

        WritePrivateProfileString("IBEXCHINFO", "STATUS", sStatus, sIniFile)
    End Sub

    Public Function AssignExchangeBackupset() As Boolean
        Dim sSetFile As String = sInstallPath + "IBCOMMON\IBExchangeServerBkset.txt"

        ' Cleared before the file check, so a missing set file leaves the set empty rather than
        ' holding the previous one.
        exEnumbackupitems.Clear()
        If (File.Exists(sSetFile) <> True) Then
            WriteTrace("Exchange Server Backup set file not found : " + sSetFile)
            AssignExchangeBackupset = False
            Exit Function
        End If

        For Each sLine As String In File.ReadAllLines(sSetFile)
            ' Lines are trimmed and blank ones skipped, so a file with a blank line between two
            ' items yields two items.
            If (Trim(sLine) <> "") Then
                exEnumbackupitems.Add(Trim(sLine))
            End If
        Next
        AssignExchangeBackupset = True
    End Function

    Public Sub GetExchangeVersionInfo()
        ' Both values come from the setup's Version and Build keys; the build is stored under
        ' ExchSPNo.
        WritePrivateProfileString("SYSPATH", "ExchVersion", ExchangeServer.ReadSetup("Version"), sInstallPath + "IBCOMMON\ExchSystemPath.ini")
        WritePrivateProfileString("SYSPATH", "ExchSPNo", ExchangeServer.ReadSetup("Build"), sInstallPath + "IBCOMMON\ExchSystemPath.ini")
    End Sub

    Public Sub WriteExchangeBackupStatus(ByVal sStatus As String)
        WritePrivateProfileString("EXCHBACKUP", "Status", sStatus, sInstallPath + "IBCOMMON\ExBkpStatus.ini")
    End Sub

    ' Status 1 when every item was backed up, 2 when any failed or the backup API did not load.
    Public Sub EXchangetoLocaldisk(ByVal sDestPath As String)
        Dim sIniFile As String = sDestPath + "\ExchBackup.ini"
        Dim sParts() As String
        Dim lCount As Long
        Dim bFailed As Boolean

        ' Where the API does not load, nothing is copied and ExchBackup.ini is not written.
        If (ExchangeServer.LoadBackupApi() <> True) Then
            WriteTrace("Unable to load the Exchange Server Backup API.")
            WriteExchangeBackupStatus("2")
            Exit Sub
        End If

        For Each sItem As String In exEnumbackupitems
            ' Each item must hold a backslash: part 0 is the storage group and part 1 the
            ' database, and an item without one has no part 1 and throws here. Copies go to
            ' <destination>\<storage group>, the layout ExchangeRestore reads back.
            sParts = Split(sItem, "\")
            If (ExchangeServer.BackupDatabase(sParts(0), sParts(1), sDestPath + "\" + sParts(0)) = True) Then
                ' Only successes are counted, so Item keys run from 1 to Count with no gaps: A ok,
                ' B failed and C ok give Item1=A, Item2=C and Count=2.
                lCount = lCount + 1
                WritePrivateProfileString("EXCHBACKUP", "Item" & lCount, sItem, sIniFile)
                Opt_WriteInto_TransferLog("Exchange Server item backed up : " + sItem)
            Else
                bFailed = True
                Opt_WriteInto_TransferLog("Unable to back up the Exchange Server item : " + sItem)
            End If
        Next
        ' An empty set writes Count=0 and, below, status 1. ExchBackup.ini is not cleared, so
        ' older Item keys above Count remain, and only Count tells how many are current.
        WritePrivateProfileString("EXCHBACKUP", "Count", lCount, sIniFile)

        WriteExchangeBackupStatus(IIf(bFailed, "2", "1"))
    End Sub

    ''' <summary>
    ''' Frees the API that EXchangetoLocaldisk loads, since that sub does not free it itself.
    ''' </summary>
    Public Sub ExchBkpReleaseDLL()
        ExchangeServer.FreeBackupApi()
    End Sub

    Public Function IsExchangeInstalledRest() As Long
        IsExchangeInstalledRest = IsExchange()
    End Function

    Public Function SetPrivilegeRst() As Boolean
        SetPrivilegeRst = ExchangeServer.SetRestorePrivilege()
    End Function

    Public Sub ReleasePrivilegeRst()
        ExchangeServer.ReleaseRestorePrivilege()
    End Sub

    ''' <summary>
    ''' Same call as the load in EXchangetoLocaldisk, just as FreeExchangeDllRest and
    ''' ExchBkpReleaseDLL make the same call.
    ''' </summary>
    Public Function LoadExchangeDllRest() As Boolean
        LoadExchangeDllRest = ExchangeServer.LoadBackupApi()
    End Function

    Public Sub FreeExchangeDllRest()
        ExchangeServer.FreeBackupApi()
    End Sub

    ' True where the backup lists at least one item and every one came back.
    Public Function ExchangeRestore(ByVal sTempPath As String, ByVal sBackupIniFile As String, ByVal lVersion As Long) As Boolean
        ' Val gives 0 for the empty string returned for a missing file or key, so such a backup
        ' restores nothing and returns False.
        Dim lCount As Long = Val(Trf_ReadProfile(sBackupIniFile, "EXCHBACKUP", "Count"))
        Dim sItem As String
        Dim sParts() As String
        Dim i As Long

        ExchangeRestore = (lCount > 0)
        ' A failed item clears the result but the loop goes on: with Count=3 and item 2 failing,
        ' items 1 and 3 are still restored and the result is False.
        For i = 1 To lCount
            sItem = Trf_ReadProfile(sBackupIniFile, "EXCHBACKUP", "Item" & i)
            sParts = Split(sItem, "\")
            ' Reads from <temp path>\<storage group>, the layout EXchangetoLocaldisk writes, so
            ' sTempPath is the folder given to that backup; lVersion is passed on unchanged.
            If (ExchangeServer.RestoreDatabase(sParts(0), sParts(1), sTempPath + "\" + sParts(0), lVersion) <> True) Then
                WriteTrace("Unable to restore the Exchange Server item : " + sItem)
                ExchangeRestore = False
            End If
        Next
    End Function
End Module
