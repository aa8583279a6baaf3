Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Small deploy and client folders made in a temporary folder for the tests. R_UpVersion and
''' R_Download keep their state in Shared fields, so the tests run one at a time.
''' </summary>
Friend Module TestData
    Friend ReadOnly gcBinDir As String = AppDomain.CurrentDomain.BaseDirectory

    Friend Function NewFolder() As String
        Dim lcPath As String = Path.Combine(Path.GetTempPath(), "rdeploy-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lcPath)
        Return lcPath
    End Function

    Friend Sub WriteFile(pcPath As String, Optional pcText As String = "x")
        Directory.CreateDirectory(Path.GetDirectoryName(pcPath))
        File.WriteAllText(pcPath, pcText)
    End Sub

    ''' <summary>
    ''' A deploy folder whose UpdateFiles hold Main (a file and Sub\readme.txt), Programs (this test
    ''' assembly with its references xunit.assert and xunit.core), Resources (the program's resource
    ''' and xunit.abstractions, xunit.core's only reference) and Extra (top.txt and Sub\deep.txt).
    ''' </summary>
    Friend Function NewDeployFolder() As String
        Dim lcDeploy As String = NewFolder()
        Dim lcUpdate As String = Path.Combine(lcDeploy, "UpdateFiles")
        For Each lcFile As String In {"Main/App.exe.config", "Main/Sub/readme.txt", "Resources/RDeployment.Tests.en.txt", "Extra/top.txt", "Extra/Sub/deep.txt"}
            WriteFile(Path.Combine(lcUpdate, lcFile))
        Next
        Directory.CreateDirectory(Path.Combine(lcUpdate, "Programs"))
        For Each lcName As String In {"RDeployment.Tests.dll", "xunit.assert.dll", "xunit.core.dll"}
            File.Copy(Path.Combine(gcBinDir, lcName), Path.Combine(lcUpdate, "Programs", lcName))
        Next
        File.Copy(Path.Combine(gcBinDir, "xunit.abstractions.dll"), Path.Combine(lcUpdate, "Resources", "xunit.abstractions.dll"))
        Return lcDeploy
    End Function

    ''' <summary>
    ''' Publishes the first version of MyApp and returns its folder.
    ''' </summary>
    Friend Function PublishFirstVersion(pcDeploy As String) As String
        R_UpVersion.GetVersion(pcDeploy, "MyApp")
        R_UpVersion.DoUpVersion(pcDeploy, "MyApp")
        Return Path.Combine(pcDeploy, "ApplicationFiles", "MyApp_1_00_0000")
    End Function

    Friend Function ReadIni(pcFolder As String) As R_Common.R_IniFile
        Dim loIni As New R_Common.R_IniFile()
        loIni.Load(Path.Combine(pcFolder, "Version.ini"), False)
        Return loIni
    End Function

    ''' <summary>
    ''' Forgets the remote URL and the Version.ini read, as a client process that just started.
    ''' </summary>
    Friend Sub ResetClient()
        For Each lcField As String In {"_RemoteUrl", "_IniFile"}
            GetType(R_Download).GetField(lcField, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
    End Sub
End Module
