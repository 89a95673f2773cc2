' Runs as a command-line dispatcher for Exchange Server inspection, backup and restore, and ends
' the process before the form is ever shown. It works out the install path first, using the
' executable's folder unless IBLocalAppPath.txt is present. It then branches on the first
' character of the trimmed command line: 0 and 3 write server information to ExchTreeInfo.ini, 1
' runs a scheduled backup, and 2 runs a restore. Module-level variables (sInstallPath,
' sCommonPath, sSessionFileName, OPER_ABORT) carry paths and abort status into the helper
' routines.
Imports System.IO

Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any runtime error is ignored and execution resumes at the next statement, so a missing
        ' file or a failed CLng conversion does not stop the dispatch.
        On Error Resume Next

        ' Reset so that only the Exchange 2000 build check further down can block the backup step.
        OPER_ABORT = False
        'Get the Installation path from the config file

        sInstallPath = ""
        sInstallPath = AppDomain.CurrentDomain.BaseDirectory
        sCommonPath = sInstallPath

        ' When the override file exists, its contents replace the executable folder for both path
        ' variables.
        If File.Exists(sInstallPath + "\IBLocalAppPath.txt") Then
            Dim sAppPath As String
            Dim objRead As StreamReader

            objRead = File.OpenText(sInstallPath + "\IBLocalAppPath.txt")

            sAppPath = ""
            ' Each ReadLine overwrites sAppPath, so only the last line counts; an empty file
            ' leaves the path as "".
            Do While objRead.EndOfStream <> True
                sAppPath = objRead.ReadLine
            Loop

            objRead.Close()
            objRead = Nothing

            sInstallPath = sAppPath
            sCommonPath = sAppPath

            sAppPath = ""
        End If

        ' A trailing backslash is needed because later paths are built by appending names such as
        ' "IBCOMMON\IBDetails.ini" directly.
        If (sInstallPath.EndsWith("\") <> True) Then
            sInstallPath = sInstallPath + "\"
            sCommonPath = sInstallPath
        End If

        WriteTrace("Exchange Server command line arg : " + Command())

        If (Trim(Command()) <> "") Then

            ' Mode 0 fills the tree, pauses one second, calls Exchtreeinfo with "2" and ends the
            ' process.
            If (Command.Trim.Substring(0, 1) = "0") Then
                FillExchangeTreeview()
                Sleep(1000)
                Exchtreeinfo("2")

                WriteTrace("Exchange Server information has been written to ini file.")
                End
            End If

            ' Mode 3 stores the IsExchange result under IBEXCHINFO/EXCHANGE, then writes the tree
            ' information the same way mode 0 does.
            If (Command.Trim.Substring(0, 1) = "3") Then
                Dim lRet As Long

                lRet = IsExchange()

                WritePrivateProfileString("IBEXCHINFO", "EXCHANGE", lRet, sInstallPath + "ExchTreeInfo.ini")

                Sleep(1000)
                Exchtreeinfo("2")
                End
            End If

            ' Any other command of only one character exits here, so "1" or "2" on its own does
            ' nothing.
            If (Len(Trim(Command())) <= 1) Then
                End
            End If

            'Get the session file name
            sSessionFileName = Trf_ReadProfile(sInstallPath + "IBCOMMON\IBDetails.ini", "ElmeRa", "SessionFile")

            ' When IBDetails.ini has no SessionFile entry, a default log file under IBCOMMON is
            ' used.
            If (Trim(sSessionFileName) = "") Then
                sSessionFileName = sInstallPath + "IBCOMMON\IBWServiceLog.txt"
            End If

            If (Command.Trim.Substring(0, 1) = "1") Then
                Dim bRet As Boolean

                'Get the session file name
                sSessionFileName = Trf_ReadProfile(sInstallPath + "\IBCOMMON\IBDetails.ini", "ElmeRa", "SessionFile")
                WriteTrace("Session file name from Exchange Backup External process " + sSessionFileName)

                If (Trim(sSessionFileName) = "") Then
                    sSessionFileName = sInstallPath + "IBCOMMON\IBWServiceLog.txt"
                End If

                ' The rest of the backup runs only when the backup set is assigned successfully;
                ' on False nothing further is logged here.
                bRet = AssignExchangeBackupset()

                If (bRet = True) Then
                    WriteTrace("Exchange Server scheduled Backup started.")
                    Opt_WriteInto_TransferLog("Exchange Server scheduled Backup started.")
                    Dim strExSysPathVer As String
                    Dim strExSysPathSPNo As String
                    Dim lExchMajVersion As Long
                    Dim lExchSPNo As Long

                    GetExchangeVersionInfo()


                    ' An empty ExchVersion entry becomes 0, and 0 matches none of the version
                    ' branches, so no version line is logged.
                    strExSysPathVer = Trf_ReadProfile(sInstallPath + "\IBCOMMON\ExchSystemPath.ini", "SYSPATH", "ExchVersion")

                    If (Trim(strExSysPathVer) <> "") Then
                        lExchMajVersion = CLng(strExSysPathVer)
                    Else
                        lExchMajVersion = 0
                    End If

                    If lExchMajVersion = 2000 Then
                        Opt_WriteInto_TransferLog("Current available Exchange Server version is 2000.")
                        strExSysPathSPNo = Trf_ReadProfile(sInstallPath + "\IBCOMMON\ExchSystemPath.ini", "SYSPATH", "ExchSPNo")

                        If Trim(strExSysPathSPNo) <> "" Then
                            lExchSPNo = CLng(strExSysPathSPNo)
                            ' On Exchange 2000, a service-pack number below 6249 writes backup
                            ' status "4" and sets OPER_ABORT, which skips the backup below.
                            If lExchSPNo < 6249 Then
                                WriteTrace("Unable to continue the Exchange Server Backup operation. Please make sure you have MS Exchange Server Servicepack 3 and above is installed in your system.")
                                WriteExchangeBackupStatus("4")
                                OPER_ABORT = True
                            End If
                        End If
                    ElseIf lExchMajVersion = 2003 Then
                        Opt_WriteInto_TransferLog("Current available Exchange Server version is 2003.")
                    ElseIf lExchMajVersion = 2007 Then
                        Opt_WriteInto_TransferLog("Current available Exchange Server version is 2007.")
                    End If

                    If Not OPER_ABORT Then
                        ' The target is the command minus its first character; for example
                        ' "1D:\Bkp" passes "D:\Bkp" to EXchangetoLocaldisk.
                        If exEnumbackupitems.Count > 0 Then
                            EXchangetoLocaldisk(Mid(Trim(Command()), 2))
                            ExchBkpReleaseDLL()
                        Else
                            Opt_WriteInto_TransferLog("Unable to perform the Backup operation, Reason : There are no items found in the Backup set : 'IBExchangeServerBkset'. Please check the contents of the Backup set.")
                            WriteExchangeBackupStatus("4")
                        End If
                    End If
                End If
            ElseIf (Command.Trim.Substring(0, 1) = "2") Then
                Dim bRet As Boolean

                ' The restore path runs only when IsExchangeInstalledRest returns exactly 1.
                If (IsExchangeInstalledRest() = 1) Then
                    Dim strExRestTempPath As String
                    Dim strExBackupIniFilePath As String
                    Dim strExSysPathVer As String
                    Dim lExchMajVersion As Long 'Capturing the version at runtime
                    Dim bExchangeRestore As Boolean

                    GetExchangeVersionInfo()

                    ' bRet is overwritten on the next line, and neither the privilege result nor
                    ' the DLL load result is checked before the restore.
                    bRet = SetPrivilegeRst()

                    bRet = LoadExchangeDllRest()

                    strExRestTempPath = Trim(Trf_ReadProfile(sInstallPath + "IBCOMMON\ExRestStatus.ini", "EXCHRESTORE", "RestTempPath"))
                    strExBackupIniFilePath = Trim(Trf_ReadProfile(sInstallPath + "IBCOMMON\ExRestStatus.ini", "EXCHRESTORE", "BackupINIFilePath"))

                    ' Both RestTempPath and BackupINIFilePath must be present; if either is blank,
                    ' no restore runs and no Status is written.
                    If (Trim(strExRestTempPath) <> "") And (Trim(strExBackupIniFilePath) <> "") Then
                        strExSysPathVer = Trf_ReadProfile(sInstallPath + "\IBCOMMON\ExchSystemPath.ini", "SYSPATH", "ExchVersion")
                        If (Trim(strExSysPathVer) <> "") Then
                            lExchMajVersion = CLng(strExSysPathVer)
                        Else
                            lExchMajVersion = 0
                        End If

                        ' Only version 2007 is passed through to ExchangeRestore; every other
                        ' value, including 0, is passed as 0. The Status entry becomes "1" on
                        ' success and "2" on failure.
                        If (lExchMajVersion = 2007) Then
                            bExchangeRestore = ExchangeRestore(strExRestTempPath, strExBackupIniFilePath, lExchMajVersion)
                            If (bExchangeRestore = True) Then
                                WritePrivateProfileString("EXCHRESTORE", "Status", "1", sInstallPath + "IBCOMMON\ExRestStatus.ini")
                            Else
                                WritePrivateProfileString("EXCHRESTORE", "Status", "2", sInstallPath + "IBCOMMON\ExRestStatus.ini")
                            End If
                        Else
                            bExchangeRestore = ExchangeRestore(strExRestTempPath, strExBackupIniFilePath, 0)
                            If (bExchangeRestore = True) Then
                                WritePrivateProfileString("EXCHRESTORE", "Status", "1", sInstallPath + "IBCOMMON\ExRestStatus.ini")
                            Else
                                WritePrivateProfileString("EXCHRESTORE", "Status", "2", sInstallPath + "IBCOMMON\ExRestStatus.ini")
                            End If
                        End If
                    End If

                    FreeExchangeDllRest()
                    ReleasePrivilegeRst()
                End If

                ' This pair runs whether or not the installed check passed, so when it did pass,
                ' both cleanup calls run twice.
                FreeExchangeDllRest()
                ReleasePrivilegeRst()
            End If
        End If

        End
    End Sub
End Class
