' Runs the launcher's own code: the built RDCStart.exe in a stand-in drive laid out by stubs/drive.sh,
' and its private functions, reached by reflection, for the failures that Main shows in a message box.
Public Class RDCStartTests

    ''' <summary>
    ''' Passing True makes a missing RDCStart assembly or type throw when the class loads, so every
    ''' test fails at once instead of getting Nothing.
    ''' </summary>
    Private Shared ReadOnly Launcher As Type = Type.GetType("RDCStart.RDCStart, RDCStart", True)

    Private Shared Function NewFolder() As String
        ' A random name under the temp path gives each test its own empty folder; none is deleted
        ' afterwards.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Private Shared Function Run(FileName As String, Arguments As String, Folder As String) As Process
        ' With UseShellExecute off, the process runs in Folder as its working directory, and
        ' waiting for exit lets callers read ExitCode.
        Dim started As Process = Process.Start(New ProcessStartInfo(FileName, Arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False})
        started.WaitForExit()
        Return started
    End Function

    Private Shared Function CallLauncher(FunctionName As String, ProgramPath As String) As Boolean
        ' NonPublic Or Static finds the launcher's private Shared functions, and Invoke gets
        ' Nothing as target; a wrong name leaves GetMethod returning Nothing and the call fails.
        Return CBool(Launcher.GetMethod(FunctionName, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {ProgramPath}))
    End Function

    Private Shared Function ErrorMessage() As String
        ' Holds what the last failing call stored, so read it only after CallLauncher.
        Return CStr(Launcher.GetField("ErrorMessage", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
    End Function

    <Fact>
    Public Sub StartsNewestVersionInItsFolderWithArguments()
        Dim drive As String = NewFolder()
        Run("bash", "drive.sh " & drive & " 9 10", AppDomain.CurrentDomain.BaseDirectory)
        Assert.Equal(0, Run("mono", """" & Launcher.Assembly.Location & """ scan Foo.exe bar ""my folder""", drive).ExitCode)

        Dim folder As String = drive & "/C:/Program Files (x86)/CalteTraRDC"
        Dim log As New FileInfo(folder & "/started.log")
        ' The log may appear after the launcher exits, so poll up to 100 times at 100 ms; if it
        ' never fills, ReadAllLines below fails.
        For wait As Integer = 1 To 100
            log.Refresh()
            If log.Exists AndAlso log.Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Expects one line, with each argument upper-cased and quoted, and "my folder" kept as a
        ' single argument.
        Assert.Equal({"started FENVAVELRemoteScan-10.exe with 'SCAN' 'FOO.EXE' 'BAR' 'MY FOLDER' in " & folder}, File.ReadAllLines(log.FullName))
        Assert.Empty(Directory.GetFiles(drive, "*TestWrite.txt", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub FolderWithoutProgramIsNotFound()
        Assert.False(CallLauncher("SetProcessStartVariables", NewFolder() & "/"))
        Assert.Equal("FENVAVELRemoteScan application not found.", ErrorMessage())
    End Sub

    <Fact>
    Public Sub FolderThatCannotBeWrittenIsReported()
        Dim folder As String = NewFolder() & "/CalteTraRDC"
        ' Puts a directory where TestWrite.txt would go, so the write probe cannot create it.
        Directory.CreateDirectory(folder & "\TestWrite.txt")
        Assert.False(CallLauncher("IsPathWriteable", folder))
        ' Only the start is checked: folder, period, newline.
        Assert.StartsWith("Unable to write to " & folder & "." & vbNewLine, ErrorMessage())
    End Sub

End Class
