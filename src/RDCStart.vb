Option Strict On

Imports System.IO

Module RDCStart

    ''' <summary>
    ''' One of these two folders is chosen in Main depending on whether the operating system is
    ''' 64-bit; each ends in a backslash because the executable path is built by appending a bare
    ''' file name to it.
    ''' </summary>
    Const CalteTraRDC_64bitpath As String = "C:\Program Files (x86)\CalteTraRDC\"
    Const CalteTraRDC_32bitpath As String = "C:\Program Files\CalteTraRDC\"
    ''' <summary>
    ''' Wildcard pattern given to DirectoryInfo.GetFiles; several matching executables may exist,
    ''' and only the one with the newest LastWriteTime is launched.
    ''' </summary>
    Const CalteTraRDC_ProgramSearchString As String = "FENVAVELRemoteScan-*.exe"
    ''' <summary>
    ''' Shared start settings: SetProcessStartVariables fills them in and Main hands them to
    ''' Process.Start, so that method must run before the start.
    ''' </summary>
    Dim p As New ProcessStartInfo()
    ''' <summary>
    ''' Failing steps write their text here; Main shows it in a message box only when it is
    ''' non-empty.
    ''' </summary>
    Dim ErrorMessage As String = String.Empty

    Sub Main()

        Dim RDCPath As String = String.Empty

        'Get the correct executable location
        If Environment.Is64BitOperatingSystem() Then
            RDCPath = CalteTraRDC_64bitpath
        Else
            RDCPath = CalteTraRDC_32bitpath
        End If

        If Directory.Exists(RDCPath) Then
            ' The checks run in order and stop at the first one returning False: first locating
            ' the executable, then testing write access, and the process starts only when both
            ' pass.
            If SetProcessStartVariables(RDCPath) Then
                If IsPathWriteable(RDCPath) Then

                    Try
                        ' A start failure is caught and turned into a message, not rethrown.
                        System.Diagnostics.Process.Start(p)
                    Catch DirException As Exception
                        ErrorMessage = "Error starting FENVAVELRemoteScan application." & vbNewLine & DirException.Message
                    End Try

                End If
            End If
        Else
            ErrorMessage = "CalteTraRDC folder does not exist."
        End If

        If ErrorMessage <> String.Empty Then
            MsgBox(ErrorMessage & vbCrLf & vbCrLf & "Contact RDC support.")
        End If

        End

    End Sub

    Private Function IsPathWriteable(ByVal ProgramPath As String) As Boolean

        ' Write access is probed by creating and closing an empty file; the probe file is deleted
        ' only when creation succeeded.
        IsPathWriteable = True

        Try
            Dim newFile As FileStream = File.Create(ProgramPath & "\TestWrite.txt")
            newFile.Close()
        Catch FileException As Exception
            ErrorMessage = "Unable to write to " & ProgramPath & "." & vbNewLine & FileException.Message
            IsPathWriteable = False
        Finally
            If File.Exists(ProgramPath & "\TestWrite.txt") And IsPathWriteable = True Then
                File.Delete(ProgramPath & "\TestWrite.txt")
            End If
        End Try

    End Function

    Private Function SetProcessStartVariables(ByVal ProgramPath As String) As Boolean

        Dim ProgramArguments As String = String.Empty
        Dim Param As String = String.Empty
        Dim ParamCount As Integer = 0
        Dim OldestFileInfo As FileInfo = Nothing
        Dim LatestFileInfo As FileInfo = Nothing

        ' Starts as True; a caught exception or finding no matching file turns it False.
        SetProcessStartVariables = True

        Try
            'Get the latest version of the executable
            Dim di As DirectoryInfo = New DirectoryInfo(ProgramPath)
            ' On equal LastWriteTimes the file listed later wins.
            For Each fi As FileInfo In di.GetFiles(CalteTraRDC_ProgramSearchString)
                If OldestFileInfo Is Nothing Then
                    OldestFileInfo = fi
                Else
                    If fi.LastWriteTime <= OldestFileInfo.LastWriteTime Then
                        OldestFileInfo = fi
                    End If
                End If
                If LatestFileInfo Is Nothing Then
                    LatestFileInfo = fi
                Else
                    If fi.LastWriteTime >= LatestFileInfo.LastWriteTime Then
                        LatestFileInfo = fi
                    End If
                End If
            Next
        Catch Exe As Exception
            ErrorMessage = "Error finding FENVAVELRemoteScan application." & vbNewLine & Exe.Message
            SetProcessStartVariables = False
        End Try

        If LatestFileInfo Is Nothing Then
            ' An earlier enumeration error keeps its more specific message; the generic not-found
            ' text is used only when the search ran but matched nothing.
            If SetProcessStartVariables Then ErrorMessage = "FENVAVELRemoteScan application not found."
            SetProcessStartVariables = False
        Else

            p.WorkingDirectory = ProgramPath
            ' For example, the folder "C:\A\" and the newest match "X-2.exe" give the FileName
            ' "C:\A\X-2.exe".
            p.FileName = ProgramPath & LatestFileInfo.Name

            p.UseShellExecute = False

            Try
                'Loop through the parameters and pick out all but the executable name (which is ParamCount(0))
                For ParamCount = 0 To Environment.GetCommandLineArgs.Length - 1
                    Param = Environment.GetCommandLineArgs(ParamCount).ToUpper
                    ' Every kept argument is upper-cased, quoted when it holds a space (its trailing
                    ' backslashes doubled, so they escape no quote) and joined with single spaces.
                    If Param.Contains(" ") Then Param = """" & Param & Param.Substring(Param.TrimEnd("\"c).Length) & """"
                    If ParamCount > 0 Then
                        If ProgramArguments <> String.Empty Then
                            ProgramArguments = ProgramArguments & " " & Param
                        Else
                            ProgramArguments = Param
                        End If

                    End If
                Next
            Catch ParamExc As Exception
                ErrorMessage = "Error setting FENVAVELRemoteScan process properties." & vbNewLine & ParamExc.Message
                SetProcessStartVariables = False
            End Try

            ' Arguments stays unset when the launcher got nothing beyond its own path.
            If ProgramArguments <> String.Empty Then
                p.Arguments = ProgramArguments
            End If

        End If

    End Function

End Module
