' Runs the built program under mono in a temporary copy of its output folder; the test command gives
' MONO_IOMAP=all and the display.
Public Class ProgramRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "exchtest-" + Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim sOutput As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48"))
        For Each sFile As String In Directory.GetFiles(sOutput, "*", SearchOption.AllDirectories)
            Dim sCopy As String = Path.Combine(Folder, Path.GetRelativePath(sOutput, sFile))
            Directory.CreateDirectory(Path.GetDirectoryName(sCopy))
            File.Copy(sFile, sCopy)
        Next
        Directory.CreateDirectory(FilePath("IBCOMMON"))
    End Sub

    Public Sub Start(ByVal sArgument As String)
        Using objProcess As Process = Process.Start("mono", """" + FilePath("WindowsApplication1.exe") + """ " + sArgument)
            Assert.True(objProcess.WaitForExit(60000), "the program did not exit by itself")
        End Using
    End Sub

    Public Function FilePath(ByVal sName As String) As String
        Return Path.Combine(Folder, sName)
    End Function

    Public Sub WriteFile(ByVal sName As String, ByVal sText As String)
        File.WriteAllText(FilePath(sName), sText)
    End Sub

    ' The key's value in one of the run's .ini files, Nothing where the key is missing.
    Public Function ReadIni(ByVal sName As String, ByVal sSection As String, ByVal sKey As String) As String
        Return New FileIniDataParser().ReadFile(FilePath(sName))(sSection)(sKey)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
