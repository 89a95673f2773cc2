''' <summary>
''' Runs the built program end to end through ProgramRun, one process per job argument, and checks
''' the .ini, log and data files it leaves in a throwaway copy of its output folder. Each run starts
''' from the ExchangeServer folder in that copy, which these tests expect to hold server MAILSRV
''' with two storage groups. A test may change that folder or the set file before a run. The
''' argument is a job digit, for backup followed straight by the destination path, while restore
''' ("2x") takes its paths from ExRestStatus.ini as PointRestoreAt writes it. Backup and restore
''' statuses read 1 for success and 2 where an item failed, and for backup 4 where the job could not
''' start.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub NoArgumentExitsAfterTracingTheCommandLine()
        Using run As New ProgramRun
            ' With an empty argument the trace must still name the command line, and
            ' File.ReadAllText throws if no trace file was written at all.
            run.Start("")
            Assert.Contains("Exchange Server command line arg : ", File.ReadAllText(run.FilePath("IBCOMMON/ExchTrace.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub IBLocalAppPathMovesTheInstallPath()
        Using run As New ProgramRun
            ' WriteTrace appends under the install path's IBCOMMON folder and File.AppendAllText
            ' creates no folders, so the moved path needs that folder before the run.
            Directory.CreateDirectory(run.FilePath("moved/IBCOMMON"))
            ' The moved folder is on the second line, after a first line of other text; the
            ' results must land there and not in the program folder.
            run.WriteFile("IBLocalAppPath.txt", "first line" + vbLf + run.FilePath("moved") + vbLf)
            run.Start("3")
            Assert.Equal("1", run.ReadIni("moved/ExchTreeInfo.ini", "IBEXCHINFO", "EXCHANGE"))
            Assert.False(File.Exists(run.FilePath("ExchTreeInfo.ini")))
        End Using
    End Sub
End Class

Public Class TreeJobTests

    <Fact>
    Public Sub Job0WritesTheServersTree()
        Using run As New ProgramRun
            ' Server MAILSRV's first group holds Mailbox Store, which sorts before Public Folder
            ' Store, so the latter is DB2.
            run.Start("0")
            Assert.Equal("MAILSRV", run.ReadIni("ExchTreeInfo.ini", "IBEXCHINFO", "SERVER"))
            Assert.Equal("2", run.ReadIni("ExchTreeInfo.ini", "IBEXCHINFO", "SGCOUNT"))
            Assert.Equal("Public Folder Store", run.ReadIni("ExchTreeInfo.ini", "First Storage Group", "DB2"))
            Assert.Equal("Second Mailbox Store", run.ReadIni("ExchTreeInfo.ini", "Second Storage Group", "DB1"))
            ' Job 0 finishes the tree file with STATUS 2.
            Assert.Equal("2", run.ReadIni("ExchTreeInfo.ini", "IBEXCHINFO", "STATUS"))
        End Using
    End Sub

    <Fact>
    Public Sub Job3RecordsWhetherExchangeIsInstalled()
        Using run As New ProgramRun
            run.Start("3")
            ' EXCHANGE holds 1 or 0 as IsExchange gives it. Deleting Setup.ini makes the next run
            ' record 0, since installed here means that file exists.
            Assert.Equal("1", run.ReadIni("ExchTreeInfo.ini", "IBEXCHINFO", "EXCHANGE"))
            Assert.Equal("2", run.ReadIni("ExchTreeInfo.ini", "IBEXCHINFO", "STATUS"))

            File.Delete(run.FilePath("ExchangeServer/Setup.ini"))
            run.Start("3")
            Assert.Equal("0", run.ReadIni("ExchTreeInfo.ini", "IBEXCHINFO", "EXCHANGE"))
        End Using
    End Sub
End Class

Public Class BackupJobTests

    <Fact>
    Public Sub Job1BacksUpTheSetToTheFolder()
        Using run As New ProgramRun
            ' The blank middle line is skipped, so Count is 2; the argument is the job digit
            ' followed directly by the destination path.
            run.WriteFile("IBCOMMON/IBExchangeServerBkset.txt", "First Storage Group\Mailbox Store" + vbLf + vbLf + "Second Storage Group\Second Mailbox Store" + vbLf)
            run.Start("1" + run.FilePath("backup"))
            Assert.Equal("Mailbox Store database" + vbLf, File.ReadAllText(run.FilePath("backup/First Storage Group/Mailbox Store.edb")))
            ' Every file named after the database is copied, so the .stm comes along with the
            ' .edb.
            Assert.True(File.Exists(run.FilePath("backup/Second Storage Group/Second Mailbox Store.stm")))
            Assert.Equal("2", run.ReadIni("backup/ExchBackup.ini", "EXCHBACKUP", "Count"))
            Assert.Equal("1", run.ReadIni("IBCOMMON/ExBkpStatus.ini", "EXCHBACKUP", "Status"))
            ' This run's transfer log is IBCOMMON/IBWServiceLog.txt.
            Assert.Contains("backed up : First Storage Group\Mailbox Store", File.ReadAllText(run.FilePath("IBCOMMON/IBWServiceLog.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Job1RecordsStatus4WhereTheBackupCannotStart()
        Using run As New ProgramRun
            ' A set file holding only a line break gives an empty set, and the job records 4
            ' rather than backing up nothing.
            run.WriteFile("IBCOMMON/IBExchangeServerBkset.txt", vbLf)
            run.Start("1" + run.FilePath("backup"))
            Assert.Equal("4", run.ReadIni("IBCOMMON/ExBkpStatus.ini", "EXCHBACKUP", "Status"))
        End Using

        Using run As New ProgramRun
            ' With Setup.ini rewritten to Version=2000, the job again records 4 and creates no
            ' destination folder, so nothing was copied.
            run.WriteFile("ExchangeServer/Setup.ini", "[Setup]" + vbLf + "Server=MAILSRV" + vbLf + "Version=2000" + vbLf + "Build=6000" + vbLf)
            run.WriteFile("IBCOMMON/IBExchangeServerBkset.txt", "First Storage Group\Mailbox Store" + vbLf)
            run.Start("1" + run.FilePath("backup"))
            Assert.Equal("4", run.ReadIni("IBCOMMON/ExBkpStatus.ini", "EXCHBACKUP", "Status"))
            Assert.False(Directory.Exists(run.FilePath("backup")))
        End Using
    End Sub

    <Fact>
    Public Sub Job1RecordsStatus2WhereTheServerLacksAnItem()
        Using run As New ProgramRun
            ' Missing Store has no file on the server, so only Mailbox Store is counted and the
            ' status is 2.
            run.WriteFile("IBCOMMON/IBExchangeServerBkset.txt", "First Storage Group\Mailbox Store" + vbLf + "First Storage Group\Missing Store" + vbLf)
            run.Start("1" + run.FilePath("backup"))
            Assert.Equal("2", run.ReadIni("IBCOMMON/ExBkpStatus.ini", "EXCHBACKUP", "Status"))
            Assert.Equal("1", run.ReadIni("backup/ExchBackup.ini", "EXCHBACKUP", "Count"))
        End Using
    End Sub
End Class

Public Class RestoreJobTests

    ''' <summary>
    ''' Relative to the run folder; the restore must put this file back.
    ''' </summary>
    Private Const StoreFile As String = "ExchangeServer/First Storage Group/Mailbox Store.edb"

    Private Shared Sub PointRestoreAt(ByVal run As ProgramRun, ByVal sTempPath As String)
        ' Rewrites the whole status file, so any Status from an earlier run is gone. RestTempPath
        ' is the folder the backup went to, and BackupINIFilePath is the run's
        ' backup/ExchBackup.ini.
        run.WriteFile("IBCOMMON/ExRestStatus.ini", "[EXCHRESTORE]" + vbLf + "RestTempPath=" + sTempPath + vbLf + "BackupINIFilePath=" + run.FilePath("backup/ExchBackup.ini") + vbLf)
    End Sub

    <Fact>
    Public Sub Job2RestoresABackupMadeByJob1()
        Using run As New ProgramRun
            run.WriteFile("IBCOMMON/IBExchangeServerBkset.txt", "First Storage Group\Mailbox Store" + vbLf)
            run.Start("1" + run.FilePath("backup"))
            ' Changing the live store after the backup lets the assertion tell a restored copy
            ' from an untouched one.
            run.WriteFile(StoreFile, "changed")
            PointRestoreAt(run, run.FilePath("backup"))
            run.Start("2x")
            Assert.Equal("Mailbox Store database" + vbLf, File.ReadAllText(run.FilePath(StoreFile)))
            Assert.Equal("1", run.ReadIni("IBCOMMON/ExRestStatus.ini", "EXCHRESTORE", "Status"))
        End Using
    End Sub

    <Fact>
    Public Sub Job2RecordsAFailedRestoreAndSkipsABlankPath()
        Using run As New ProgramRun
            Directory.CreateDirectory(run.FilePath("backup"))
            ' The list names an item whose files were never copied into backup, so restoring it
            ' fails and Status is 2.
            run.WriteFile("backup/ExchBackup.ini", "[EXCHBACKUP]" + vbLf + "Item1=First Storage Group\Mailbox Store" + vbLf + "Count=1" + vbLf)
            PointRestoreAt(run, run.FilePath("backup"))
            run.Start("2x")
            Assert.Equal("2", run.ReadIni("IBCOMMON/ExRestStatus.ini", "EXCHRESTORE", "Status"))

            ' With a blank RestTempPath the job writes no Status at all, which shows only because
            ' PointRestoreAt dropped the earlier Status=2.
            PointRestoreAt(run, "")
            run.Start("2x")
            Assert.Null(run.ReadIni("IBCOMMON/ExRestStatus.ini", "EXCHRESTORE", "Status"))
        End Using
    End Sub
End Class
