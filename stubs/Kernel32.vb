' Stand-in for the kernel32 calls that Mono on Linux lacks: the .ini profile calls, handed on to the
' ini-parser-netstandard package, and Sleep.
Public Module Kernel32

    Private Function NewParser() As FileIniDataParser
        NewParser = New FileIniDataParser()
        NewParser.Parser.Configuration.CaseInsensitive = True
    End Function

    ' Returns the length of the value copied, lpDefault where the key is missing.
    Public Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim sValue As String = lpDefault
        Dim data As IniData

        Try
            If File.Exists(lpFileName) Then
                data = NewParser().ReadFile(lpFileName)
                If data.Sections.ContainsSection(lpAppName) AndAlso data(lpAppName).ContainsKey(lpKeyName) Then
                    sValue = data(lpAppName)(lpKeyName)
                End If
            End If
        Catch ex As Exception
        End Try

        sValue = Left(sValue, nSize - 1)
        lpReturnedString.Length = 0
        lpReturnedString.Append(sValue)
        Return Len(sValue)
    End Function

    ' Returns 0 where the file cannot be written.
    Public Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim parser As FileIniDataParser = NewParser()
        Dim data As New IniData

        Try
            If File.Exists(lpFileName) Then data = parser.ReadFile(lpFileName)
            data.Configuration.AssigmentSpacer = ""
            data.Sections.AddSection(lpAppName)
            data(lpAppName)(lpKeyName) = lpString
            parser.WriteFile(lpFileName, data, New UTF8Encoding(False))
        Catch ex As Exception
            Return 0
        End Try
        Return 1
    End Function

    Public Sub Sleep(ByVal dwMilliseconds As Integer)
        Threading.Thread.Sleep(dwMilliseconds)
    End Sub
End Module
