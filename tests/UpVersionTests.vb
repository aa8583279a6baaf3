Imports System.IO

Public Class UpVersionTests
    <Fact>
    Public Sub PublishesTheLastVersionThenCopiesItIntoTheNext()
        Dim lcDeploy As String = NewDeployFolder()
        ' GetVersion only computes the values. With no earlier folder, the last version is
        ' 1.00.0000, the next is 1.00.0001, and the flag is the string "False".
        R_UpVersion.GetVersion(lcDeploy, "MyApp")
        Assert.Equal("1.00.0000", R_UpVersion.LastVersion)
        Assert.Equal("1.00.0001", R_UpVersion.NextVersion)
        Assert.Equal("False", R_UpVersion.HasVersionAppBefore)
        ' With no earlier version, the folder published is named after LastVersion, with dots
        ' turned into underscores: MyApp_1_00_0000.
        R_UpVersion.DoUpVersion(lcDeploy, "MyApp")

        Dim lcFirst As String = Path.Combine(lcDeploy, "ApplicationFiles", "MyApp_1_00_0000")
        Dim loIni As R_Common.R_IniFile = ReadIni(lcFirst)
        Assert.Equal("1.00.0000", loIni.GetKeyValue("VERSION", "VERSION"))
        Assert.Equal("Main", loIni.GetKeyValue("DIRECTORY", "MAIN_ASSEMBLY"))
        Assert.Equal("Programs", loIni.GetKeyValue("DIRECTORY", "ONDEMAND_ASSEMBLY"))
        Assert.Equal("Resources", loIni.GetKeyValue("DIRECTORY", "RESOURCES_ASSEMBLY"))
        ' A Main file's value is the time followed by an empty action and an empty subfolder.
        Assert.Matches("^\d{8} \d\d:\d\d:\d\d\|\|$", loIni.GetKeyValue("MAIN_ASSEMBLY", "App.exe.config"))
        ' A file in a subfolder is keyed by its bare name, and its subfolder is the last part of
        ' the value.
        Assert.EndsWith("||Sub", loIni.GetKeyValue("MAIN_ASSEMBLY", "readme.txt"))
        Assert.EndsWith("|", loIni.GetKeyValue("ONDEMAND_ASSEMBLY", "RDeployment.Tests.dll"))
        ' Each on-demand assembly has its own section, named without the .dll, listing its
        ' references. xunit.abstractions is stored in Resources but is still listed under
        ' xunit.core.
        Assert.EndsWith("|", loIni.GetKeyValue("RDeployment.Tests", "xunit.assert.dll"))
        Assert.EndsWith("|", loIni.GetKeyValue("xunit.core", "xunit.abstractions.dll"))
        Assert.EndsWith("||", loIni.GetKeyValue("RESOURCES_ASSEMBLY", "RDeployment.Tests.en.txt"))
        Assert.EndsWith("||Extra", loIni.GetKeyValue("OTHER_DIRECTORY", "top.txt"))
        Assert.EndsWith("||Extra\Sub", loIni.GetKeyValue("OTHER_DIRECTORY", "deep.txt"))
        ' Published files carry a .rdeploy suffix, and the original name is not written (checked
        ' below).
        Assert.True(File.Exists(Path.Combine(lcFirst, "Main", "Sub", "readme.txt.rdeploy")))
        Assert.True(File.Exists(Path.Combine(lcFirst, "Programs", "RDeployment.Tests.dll.rdeploy")))
        Assert.False(File.Exists(Path.Combine(lcFirst, "Main", "App.exe.config")))

        ' top.txt is gone from UpdateFiles: the next version still has it from its copy of the last.
        File.Delete(Path.Combine(lcDeploy, "UpdateFiles", "Extra", "top.txt"))
        ' top.txt has been deleted, yet the second version keeps it because it starts from a copy
        ' of the last one.
        R_UpVersion.GetVersion(lcDeploy, "MyApp")
        Assert.Equal("True", R_UpVersion.HasVersionAppBefore)
        R_UpVersion.DoUpVersion(lcDeploy, "MyApp")
        Dim lcSecond As String = Path.Combine(lcDeploy, "ApplicationFiles", "MyApp_1_00_0001")
        Assert.Equal("1.00.0001", ReadIni(lcSecond).GetKeyValue("VERSION", "VERSION"))
        Assert.True(File.Exists(Path.Combine(lcSecond, "Extra", "top.txt.rdeploy")))
    End Sub

    <Fact>
    Public Sub PublishesANamedVersion()
        Dim lcDeploy As String = NewDeployFolder()
        ' An explicit version skips GetVersion and names the folder MyApp_1_00_0005.
        R_UpVersion.DoUpVersion(lcDeploy, "MyApp", "1.00.0005")

        Dim lcFolder As String = Path.Combine(lcDeploy, "ApplicationFiles", "MyApp_1_00_0005")
        Assert.Equal("1.00.0005", ReadIni(lcFolder).GetKeyValue("VERSION", "VERSION"))
        Assert.True(File.Exists(Path.Combine(lcFolder, "Main", "App.exe.config.rdeploy")))
    End Sub

    <Fact>
    Public Sub DoVersionWritesTheResultFolderAndNeedsMain()
        Dim lcUpdate As String = Path.Combine(NewDeployFolder(), "UpdateFiles")
        Dim lcResult As String = NewFolder()
        ' R_DoVersion writes straight into the result folder it is given, with no ApplicationFiles
        ' naming.
        R_UpVersion.R_DoVersion(lcUpdate, lcResult, "2.00.0000")
        Assert.Equal("2.00.0000", ReadIni(lcResult).GetKeyValue("VERSION", "VERSION"))
        Assert.True(File.Exists(Path.Combine(lcResult, "Extra", "Sub", "deep.txt.rdeploy")))

        Directory.Delete(Path.Combine(lcUpdate, "Main"), True)
        ' Without a Main folder in UpdateFiles it throws with exactly this message.
        Dim loEx As Exception = Assert.ThrowsAny(Of Exception)(Sub() R_UpVersion.R_DoVersion(lcUpdate, lcResult, "2.00.0001"))
        Assert.Equal("Update directory doesn't have Main", loEx.Message)
    End Sub

    <Fact>
    Public Sub GetVersionTakesTheNewestFolderOfTheAppAndCarries()
        Dim lcDeploy As String = NewFolder()
        ' Folders of Other are ignored, and 1_99_9999 is newer than 1_00_0009.
        For Each lcName As String In {"MyApp_1_00_0009", "MyApp_1_99_9999", "Other_5_00_0000"}
            Directory.CreateDirectory(Path.Combine(lcDeploy, "ApplicationFiles", lcName))
        Next
        R_UpVersion.GetVersion(lcDeploy, "MyApp")
        Assert.Equal("1.99.9999", R_UpVersion.LastVersion)
        ' Adding one carries across both parts: 1.99.9999 becomes 2.00.0000.
        Assert.Equal("2.00.0000", R_UpVersion.NextVersion)
        Assert.Equal("True", R_UpVersion.HasVersionAppBefore)
    End Sub
End Class
