Imports System.Globalization
Imports System.IO

Public Class DownloadTests
    <Fact>
    Public Sub DownloadMainFileBringsEveryListedFileWithItsTime()
        ' The published version folder is used as a file URI, so the download reads from disk and
        ' needs no server.
        Dim lcVersion As String = PublishFirstVersion(NewDeployFolder())
        Dim lcClient As String = NewFolder()
        Dim loReports As New List(Of String)
        ' R_Download keeps the remote URL and the Version.ini it read in Shared fields, so they
        ' are cleared to stop state from an earlier test leaking in.
        ResetClient()
        ' Here the URL and the client folder are passed in directly rather than through
        ' SetRemoteUrl.
        R_Download.DownloadMainFile(Sub(piIndex, piCount, pcName) loReports.Add(piIndex & "/" & piCount & " " & pcName),
                                    New Uri(lcVersion).AbsoluteUri, "", lcClient)

        ' Only the two Main files are reported, in order. The Extra files are still downloaded, as
        ' the loop below checks.
        Assert.Equal({"1/2 App.exe.config", "2/2 readme.txt"}, loReports)
        For Each lcFile As String In {"App.exe.config", "Sub/readme.txt", "Extra/top.txt", "Extra/Sub/deep.txt"}
            ' Files from Main are listed under MAIN_ASSEMBLY and the Extra ones under
            ' OTHER_DIRECTORY, each keyed by its bare file name.
            Dim lcSection As String = If(lcFile.StartsWith("Extra"), C_OTHER_DIRECTORY, C_MAIN_ASSEMBLY)
            ' The listed time is the part before the first '|': "20200101 10:00:00|U" gives
            ' "20200101 10:00:00".
            Dim lcTime As String = R_Download.GetIniFile().GetKeyValue(lcSection, Path.GetFileName(lcFile)).Split("|"c)(0)
            ' The downloaded file must carry the published time as its last write time, because
            ' later runs compare it with the listed time.
            Assert.Equal(Date.ParseExact(lcTime, C_DATETIME_FORMAT, CultureInfo.InvariantCulture),
                         File.GetLastWriteTime(Path.Combine(lcClient, lcFile)))
        Next
    End Sub

    <Fact>
    Public Sub ExampleDownloadsAProgramWithItsReferenceAndResource()
        Dim lcUrl As String = New Uri(PublishFirstVersion(NewDeployFolder())).AbsoluteUri
        Dim lcClient As String = NewFolder()
        ' The client folder starts with only the example and the assemblies it loads, since it
        ' runs as its own process from there.
        For Each lcName As String In {"Example.exe", "RDeployment.dll", "R_Common.dll", "log4net.dll", "INIFileParser.dll"}
            File.Copy(Path.Combine(gcBinDir, lcName), Path.Combine(lcClient, lcName))
        Next

        ' Asking for the test assembly must also bring xunit.assert, xunit.abstractions, its
        ' resource file and the main file App.exe.config.
        Assert.Equal(0, RunExample(lcClient, "download " & lcUrl & " RDeployment.Tests.dll").ExitCode)
        For Each lcName As String In {"RDeployment.Tests.dll", "xunit.assert.dll", "xunit.abstractions.dll", "RDeployment.Tests.en.txt", "App.exe.config"}
            Assert.True(File.Exists(Path.Combine(lcClient, lcName)), lcName)
        Next

        ' A name the Version.ini does not list makes the process exit nonzero and print the error
        ' through Program's Catch.
        Dim loRun = RunExample(lcClient, "download " & lcUrl & " Unknown.dll")
        Assert.NotEqual(0, loRun.ExitCode)
        Assert.Contains("No file is listed for [Unknown.dll]", loRun.Output)
    End Sub

    <Fact>
    Public Sub DownloadKeyFollowsTheActionOrTheTime()
        Dim lcRemote As String = NewFolder()
        ' The server copies sit under Main with a .rdeploy suffix and hold "new"; missing.txt and
        ' d.txt have no server copy.
        For Each lcName As String In {"u.txt", "older.txt", "newer.txt", "badtime.txt"}
            WriteFile(Path.Combine(lcRemote, "Main", lcName & ".rdeploy"), "new")
        Next
        ' Each value is time|action. U and D are actions, an empty action leaves the choice to the
        ' time, and "2020-01-01" is not in the expected time format.
        WriteVersionIni(lcRemote, "[MAIN_ASSEMBLY]", "missing.txt = 20200101 10:00:00|", "badtime.txt = 2020-01-01|U",
                        "u.txt = 20200101 10:00:00|U", "d.txt = 20200101 10:00:00|D",
                        "older.txt = 20200101 10:00:00|", "newer.txt = 20200101 10:00:00|")
        Dim lcClient As String = NewFolder()
        For Each lcName As String In {"u.txt", "d.txt", "older.txt", "newer.txt", "badtime.txt"}
            WriteFile(Path.Combine(lcClient, lcName), "old")
        Next
        ' older.txt is dated before the listed 2020 time, while newer.txt keeps the time it was
        ' just written, which is later.
        File.SetLastWriteTime(Path.Combine(lcClient, "older.txt"), New Date(2019, 1, 1))

        ResetClient()
        ' Failures do not stop the run: entries listed after them are still handled, and the
        ' failures come back together in one R_Exception.
        Dim loEx As R_Common.R_Exception = Assert.Throws(Of R_Common.R_Exception)(
            Sub() R_Download.DownloadMainFile(Sub(piIndex, piCount, pcName) Exit Sub, New Uri(lcRemote).AbsoluteUri, "", lcClient))

        ' The file missing on the server and the one without a valid time are reported, and left alone.
        Assert.Contains("Download File(missing.txt)", loEx.Message)
        Assert.Contains("badtime.txt has a date and time not in the format", loEx.Message)
        Assert.False(File.Exists(Path.Combine(lcClient, "missing.txt")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(lcClient, "badtime.txt")))
        ' U replaces the file whatever its time, and D deletes the local copy.
        Assert.Equal("new", File.ReadAllText(Path.Combine(lcClient, "u.txt")))
        Assert.False(File.Exists(Path.Combine(lcClient, "d.txt")))
        Assert.Equal("new", File.ReadAllText(Path.Combine(lcClient, "older.txt")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(lcClient, "newer.txt")))
    End Sub

    <Fact>
    Public Sub RefusesASubfolderOutsideTheClientFolder()
        Dim lcRemote As String = NewFolder()
        WriteFile(Path.Combine(lcRemote, "Main", "a.txt.rdeploy"))
        WriteFile(Path.Combine(lcRemote, "outside", "evil.txt.rdeploy"))
        ' The third part of the value is the subfolder, and "..\outside" points above the client
        ' folder.
        WriteVersionIni(lcRemote, "[MAIN_ASSEMBLY]", "a.txt = 20200101 10:00:00|", "[OTHER_DIRECTORY]", "evil.txt = 20200101 10:00:00||..\outside")
        ' The client folder is nested one level down, so the folder it must not reach lies inside
        ' the fresh temporary folder, where it can be checked.
        Dim lcClient As String = Path.Combine(NewFolder(), "client")
        Directory.CreateDirectory(lcClient)

        ResetClient()
        Dim loEx As R_Common.R_Exception = Assert.Throws(Of R_Common.R_Exception)(
            Sub() R_Download.DownloadMainFile(Sub(piIndex, piCount, pcName) Exit Sub, New Uri(lcRemote).AbsoluteUri, "", lcClient))
        Assert.Contains("Invalid file location: ..\outside", loEx.Message)
        ' The refused location is not even created.
        Assert.False(Directory.Exists(Path.Combine(lcClient, "..", "outside")))
    End Sub

    <Fact>
    Public Sub NoRemoteUrlEndsInEdc002()
        ' After the reset no URL is stored, and an empty one is passed in.
        ResetClient()
        Dim loEx As R_Common.R_Exception = Assert.Throws(Of R_Common.R_Exception)(
            Sub() R_Download.DownloadMainFile(Sub(piIndex, piCount, pcName) Exit Sub, "", "", NewFolder()))
        Assert.Contains("The remote URL is empty", loEx.Message)
    End Sub

    ''' <summary>
    ''' A Version.ini written by hand: Main as the main folder, then the lines given.
    ''' </summary>
    Private Sub WriteVersionIni(pcFolder As String, ParamArray pcLines As String())
        ' Lines are joined with LF only.
        WriteFile(Path.Combine(pcFolder, "Version.ini"), "[DIRECTORY]" & vbLf & "MAIN_ASSEMBLY = Main" & vbLf & String.Join(vbLf, pcLines))
    End Sub

    ''' <summary>
    ''' Runs the built example from the folder given, as its own process under Mono.
    ''' </summary>
    Private Function RunExample(pcFolder As String, pcArguments As String) As (ExitCode As Integer, Output As String)
        ' The example runs under Mono with its output redirected and with the client folder as its
        ' working directory.
        Dim loStart As New ProcessStartInfo("mono", Path.Combine(pcFolder, "Example.exe") & " " & pcArguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = pcFolder}
        ' MONO_IOMAP=all lets Mono resolve paths written with backslashes or in a different case,
        ' such as the stored subfolder Extra\Sub.
        loStart.EnvironmentVariables("MONO_IOMAP") = "all"
        Using loProcess As Process = Process.Start(loStart)
            ' The output is read to the end before WaitForExit, so a full pipe cannot block the
            ' child process.
            Dim lcOutput As String = loProcess.StandardOutput.ReadToEnd()
            loProcess.WaitForExit()
            Return (loProcess.ExitCode, lcOutput)
        End Using
    End Function
End Class
