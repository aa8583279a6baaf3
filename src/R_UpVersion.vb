''' <summary>
''' Builds a numbered release folder under ApplicationFiles from the UpdateFiles folder and writes a
''' Version.ini manifest listing each file with its last write time. GetVersion must run first: it
''' reads the existing AppName_x_xx_xxxx folders and sets the shared _LastVersion, from which
''' NextVersion is derived. DoUpVersion normally copies the last release to the next number, strips
''' the deploy extension, overlays the update files, and fills the shared _IniFile from Main,
''' Programs with their locally found referenced assemblies, Resources and any other folders. It
''' then saves the manifest and appends the extension to every file not named Version.ini. All state
''' is shared, so values from one call carry into the next.
''' </summary>
Public Class R_UpVersion

    ''' <summary>
    ''' Chooses whether AddRemoveExtentionRec strips the deploy extension from matching files or
    ''' appends it to files.
    ''' </summary>
    Private Enum eExtensionAction
        Add = 0
        Remove = 1
    End Enum

#Region "Constanta"
    ''' <summary>
    ''' Holds one subfolder per release, named as the app name and the version parts joined by
    ''' underscores, such as MyApp_1_00_0004.
    ''' </summary>
    Private Const APPFILEFOLDER As String = "ApplicationFiles"
    ''' <summary>
    ''' Its Main, Programs and Resources subfolders must exist, and its whole tree is copied over
    ''' the release folder being built.
    ''' </summary>
    Private Const UPDATEFILEFOLDER As String = "UpdateFiles"
    ''' <summary>
    ''' These three names are both the required subfolders and the values written into the DIRECTORY
    ''' section of the manifest.
    ''' </summary>
    Private Const MAIN_DIRECTORY As String = "Main"
    Private Const ONDEMAND_DIRECTORY As String = "Programs"
    Private Const RESOURCES_DIRECTORY As String = "Resources"
#End Region

#Region "Private Variable"
    ''' <summary>
    ''' The manifest written into each release folder, and the one file name AddRemoveExtentionRec
    ''' never gives the extension to.
    ''' </summary>
    Private Shared _InfoFileName As String = "Version.ini"
    ''' <summary>
    ''' Created anew by each build method before any section is added; ReadDirectory and
    ''' CreateReferenceAssembly write into it, so they depend on that order.
    ''' </summary>
    Private Shared _IniFile As R_Common.R_IniFile = Nothing

    'Latest Version of the Apps
    Private Shared _LastVersion As String

    'Variable untuk update version sebelumnya
    Private Shared _HasVersionAppBefore As Boolean = False
#End Region

#Region "Public Member"
    Public Shared ReadOnly Property LastVersion As String
        Get
            Return _LastVersion
        End Get
    End Property
    ''' <summary>
    ''' Computed on every read from _LastVersion, for example 1.00.0004 gives 1.00.0005; before
    ''' GetVersion has set _LastVersion, UpVersion's catch makes this an empty string.
    ''' </summary>
    Public Shared ReadOnly Property NextVersion As String
        Get
            Return UpVersion(_LastVersion)
        End Get
    End Property
    ''' <summary>
    ''' True once GetVersion has found at least one release folder for the app.
    ''' </summary>
    Public Shared ReadOnly Property HasVersionAppBefore As String
        Get
            Return _HasVersionAppBefore
        End Get
    End Property
#End Region

#Region "Public Method"
    ''' <summary>
    ''' Get version from the deployment folder
    ''' </summary>
    ''' <param name="pcDeployFolder"></param>
    ''' <param name="pcAppName"></param>
    ''' <remarks></remarks>
    Public Shared Sub GetVersion(pcDeployFolder As String, pcAppName As String)
        ' Starts empty so that a missing ApplicationFiles folder falls through to the
        ' default-version branch below.
        Dim larrFiles As String() = New String() {}
        Try
            Try
                ' Only folder names starting with the app name and "_" are matched. A missing
                ' ApplicationFiles folder is treated the same as having no versions.
                larrFiles = IO.Directory.GetDirectories(
                                                        IO.Path.Combine(pcDeployFolder.Trim, APPFILEFOLDER),
                                                        pcAppName.Trim & "_*"
                                                       )
            Catch lex As IO.DirectoryNotFoundException
                'don't do anything, by default there is no file
            Catch ex As Exception
                ' Other errors reach the outer catch and are shown in a message box.
                Throw ex
            End Try


            ' With no release folders the version is set to the starting value 1.00.0000, and
            ' NextVersion becomes 1.00.0001.
            If larrFiles.Length <= 0 Then
                _HasVersionAppBefore = False
                _LastVersion = "1.00.0000"
            Else
                _HasVersionAppBefore = True
                ' Picks the greatest path by string comparison; because the minor and patch parts
                ' are zero padded, MyApp_1_00_0010 sorts above MyApp_1_00_0009.
                _LastVersion = IO.Path.GetFileName(larrFiles.Max().Trim())
                ' The folder name is split on underscores and only the numeric parts are kept,
                ' joined by dots: MyApp_1_00_0012 becomes 1.00.0012.
                larrFiles = _LastVersion.Split("_")
                _LastVersion = ""
                For Each lcVersionPart As String In larrFiles
                    If IsNumeric(lcVersionPart) Then
                        If Not String.IsNullOrEmpty(_LastVersion) Then _LastVersion &= "."
                        _LastVersion &= lcVersionPart.Trim
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors are only shown, not rethrown, so _LastVersion may keep whatever value it had
            ' before the call.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Do up version, This version will do required update file
    ''' Then copy it to new file, do update ini file, applying file extension, and at last copy
    ''' </summary>
    ''' <param name="pcDeployFolder"></param>
    ''' <param name="pcAppName"></param>
    ''' <param name="plNextVersion"></param>
    ''' <remarks></remarks>
    Public Shared Sub DoUpVersion(pcDeployFolder As String, pcAppName As String, Optional plNextVersion As Boolean = True)

        'Get last version of application
        Dim lcSrcDir As String = IO.Path.Combine(pcDeployFolder.Trim,
                                                 APPFILEFOLDER,
                                                 pcAppName.Trim & "_" & String.Join("_", _LastVersion.Trim.Split("."))
                                                )

        'Get New Version from last version
        Dim lcTrgDir As String = IO.Path.Combine(pcDeployFolder.Trim,
                                                 APPFILEFOLDER,
                                                 pcAppName.Trim & "_" & String.Join("_", NextVersion.Trim.Split("."))
                                                )
        ' With _LastVersion 1.00.0004 and app MyApp, the source above is
        ' ApplicationFiles\MyApp_1_00_0004 and the target is MyApp_1_00_0005.
        Dim lcUpdateFilesDir As String = IO.Path.Combine(pcDeployFolder.Trim, UPDATEFILEFOLDER)

        ' Every failure from here on is shown in a message box rather than thrown, so the caller
        ' cannot tell that a run failed.
        Try
            'kondisi untuk directory
            If Not IO.Directory.Exists(lcUpdateFilesDir & "\" & MAIN_DIRECTORY) Then Throw New Exception("Update directory doesn't have Main")
            ' Together with the Main check above, nothing is copied or renamed until all three
            ' update subfolders exist.
            If Not IO.Directory.Exists(lcUpdateFilesDir & "\" & ONDEMAND_DIRECTORY) Then Throw New Exception("Update directory doesn't have Programs")
            If Not IO.Directory.Exists(lcUpdateFilesDir & "\" & RESOURCES_DIRECTORY) Then Throw New Exception("Update directory doesn't have Resources")

            ' A new release number is used only when plNextVersion is set and the last release
            ' folder exists; otherwise the last release folder is rebuilt in place, as on a first
            ' deployment with the default 1.00.0000.
            If plNextVersion AndAlso IO.Directory.Exists(lcSrcDir) Then
                'copy the last version
                CopyDirRec(lcSrcDir, lcTrgDir, True)
            Else
                ' Retargeting to the last version's folder makes lcTrgDir equal lcSrcDir, so the
                ' VERSION key below records _LastVersion instead of NextVersion.
                lcTrgDir = IO.Path.Combine(pcDeployFolder.Trim,
                                           APPFILEFOLDER,
                                           pcAppName.Trim & "_" & String.Join("_", _LastVersion.Trim.Split("."))
                                          )
                If Not IO.Directory.Exists(lcTrgDir) Then IO.Directory.CreateDirectory(lcTrgDir)
            End If


            'meremove extention di target directory
            AddRemoveExtentionRec(lcTrgDir, eExtensionAction.Remove)
            ' Both trees lose the extension before the copy so that update files overwrite the
            ' same-named target files instead of sitting beside them, and so the manifest lists
            ' plain names.
            AddRemoveExtentionRec(lcUpdateFilesDir, eExtensionAction.Remove)

            'copy semua file update ke target, jika ada folder nya maka yang update terdapat pada folder
            CopyDirRec(lcUpdateFilesDir, lcTrgDir, True)


            'Add Ini File
            _IniFile = New R_Common.R_IniFile()

            'Add Section
            _IniFile.AddSection(C_VERSION)

            'Add Version: that of the folder written, the last version's own or the next
            _IniFile.SetKeyValue(C_VERSION, C_VERSION, If(lcTrgDir = lcSrcDir, _LastVersion, NextVersion).Trim, False)

            'Add Section
            _IniFile.AddSection(C_DIRECTORY)

            'Add Alias
            _IniFile.SetKeyValue(C_DIRECTORY, C_MAIN_ASSEMBLY, MAIN_DIRECTORY, False)
            ' Maps each assembly section name to the folder its files live in, relative to the
            ' release folder.
            _IniFile.SetKeyValue(C_DIRECTORY, C_ONDEMAND_ASSEMBLY, ONDEMAND_DIRECTORY, False)
            ' Main is then listed recursively; its top-level files get an empty subfolder value
            ' because the starting and original folders are the same.
            _IniFile.SetKeyValue(C_DIRECTORY, C_RESOURCES_ASSEMBLY, RESOURCES_DIRECTORY, False)

            'Add Section
            _IniFile.AddSection(C_MAIN_ASSEMBLY)

            'Add all list files asembly
            'Add files assembly
            ReadDirectory(
                            lcTrgDir & "\" & MAIN_DIRECTORY,
                            C_MAIN_ASSEMBLY,
                            lcTrgDir & "\" & MAIN_DIRECTORY
                         )

            'Add Section
            _IniFile.AddSection(C_ONDEMAND_ASSEMBLY)

            'Add all list files asembly
            For Each lcPrgmFile As String In System.IO.Directory.GetFiles(lcTrgDir & "\" & ONDEMAND_DIRECTORY, "*.dll")
                'Add files assembly
                _IniFile.SetKeyValue(
                                        C_ONDEMAND_ASSEMBLY,
                                        IO.Path.GetFileName(lcPrgmFile),
                                        IO.File.GetLastWriteTime(lcPrgmFile.Trim).ToString(C_DATETIME_FORMAT) & "|",
                                        False
                                    )

                'Direktori juga mengandung Reference Files
                CreateReferenceAssembly(
                                        lcTrgDir & "\" & ONDEMAND_DIRECTORY,
                                        IO.Path.GetFileNameWithoutExtension(lcPrgmFile),
                                        IO.Path.GetFileNameWithoutExtension(lcPrgmFile),
                                        True
                                       )
            Next

            ' Programs entries above hold only the timestamp and one bar, each DLL getting its own
            ' section of references; Resources entries use the Main format with two bars and a
            ' subfolder.
            _IniFile.AddSection(C_RESOURCES_ASSEMBLY)

            ' Resources is scanned recursively, with subfolder paths recorded relative to the
            ' Resources folder itself.
            ReadDirectory(
                            lcTrgDir & "\" & RESOURCES_DIRECTORY,
                            C_RESOURCES_ASSEMBLY,
                            lcTrgDir & "\" & RESOURCES_DIRECTORY
                         )


            ' OTHER_DIRECTORY covers every release subfolder except the three standard ones; files
            ' lying directly in the release folder are not listed.
            _IniFile.AddSection(C_OTHER_DIRECTORY)
            ' With the prefix flag set, a file in Config gets subfolder value Config, and one in
            ' Config\Sub gets Config\Sub.
            ReadDirectory(
                            lcTrgDir,
                            C_OTHER_DIRECTORY,
                            "",
                            True,
                            True
                         )


            ' An existing Version.ini, carried over from the copied release or the update files,
            ' is removed before the new one is saved.
            If IO.File.Exists(lcTrgDir & "\" & _InfoFileName) Then
                IO.File.Delete(lcTrgDir & "\" & _InfoFileName)
            End If

            ' Saved before the extension step, and that step skips this name, so the manifest
            ' stays a plain Version.ini.
            _IniFile.Save(lcTrgDir & "\" & _InfoFileName)

            'add extension
            AddRemoveExtentionRec(lcTrgDir, eExtensionAction.Add)

        Catch ex As Exception
            ' The message box replaces any exception, so a partly built release folder can remain
            ' on disk.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Error")
        End Try
    End Sub
#End Region

#Region "Private Method"
    ''' <summary>
    ''' Get next version from the version
    ''' </summary>
    ''' <param name="pcVersion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function UpVersion(pcVersion As String) As String
        ' Bumps the last part and carries into earlier parts when a part is at its limit.
        Dim larrVersion() As String, lcNextVersion As String = "",
            liVersionNumber As Integer = 0, llDone As Boolean = False,
            liVersionLimit As Integer, lcFormat As String = ""

        Try
            ' Parts are split on dots and processed from the last to the first.
            larrVersion = pcVersion.Split(".")

            'looping dari ujung terakhir dimulai dari patch number
            For lnIndex As Integer = larrVersion.Count() - 1 To 0 Step -1
                ' Parts before the last two roll over after 9 and are written without padding.
                liVersionLimit = 9
                lcFormat = "0"
                ' The last part has a limit of 9999 and four digits, the one before it a limit of
                ' 99 and two digits.
                If lnIndex = larrVersion.Count() - 1 Then
                    liVersionLimit = 9999
                    lcFormat = "0000"
                ElseIf lnIndex = larrVersion.Count() - 2 Then
                    liVersionLimit = 99
                    lcFormat = "00"
                End If

                ' A non-numeric part makes CInt throw, and the catch below then returns an empty
                ' string.
                liVersionNumber = CInt(larrVersion(lnIndex))
                ' Once one part has been increased, earlier parts are only reformatted; 1.99.9999
                ' becomes 2.00.0000 because the last two parts reset to zero before the first is
                ' raised.
                If Not llDone Then
                    If liVersionNumber < liVersionLimit Then
                        liVersionNumber = liVersionNumber + 1
                        llDone = True
                    Else
                        liVersionNumber = 0
                    End If
                End If
                ' Every part is rewritten with its padding, so 1.0.5 comes out as 1.00.0006.
                larrVersion(lnIndex) = liVersionNumber.ToString(lcFormat)
            Next

            lcNextVersion = String.Join(".", larrVersion)
        Catch ex As Exception
        End Try
        ' Returns an empty string when anything above failed.
        Return lcNextVersion
    End Function

    ''' <summary>
    ''' Baca directory sampai sub directory
    ''' </summary>
    ''' <param name="pcDirectory"></param>
    ''' <param name="pcSection"></param>
    ''' <remarks></remarks>
    Private Shared Sub ReadDirectory(pcDirectory As String, pcSection As String, pcOriginalDirectory As String, Optional plFirstLevel As Boolean = False, Optional plCreateOriginalDirectory As Boolean = False)
        'baca berdasarkan level 0 = main,programs,resources
        '1 = folder di dalam main
        If plFirstLevel Then
            ' In first-level mode the three standard folders are left out, since they have their
            ' own sections.
            Dim larrDefaultDirectoryList() As String = {MAIN_DIRECTORY, ONDEMAND_DIRECTORY, RESOURCES_DIRECTORY}
            ' Except compares names case sensitively, so a folder named main is not treated as
            ' Main.
            Dim lenumDirectoryList As IEnumerable(Of String) = (From lcDirectoryPath In IO.Directory.GetDirectories(pcDirectory) Select IO.Path.GetFileName(lcDirectoryPath)).Except(larrDefaultDirectoryList)

            ' In first-level mode files lying directly in pcDirectory are not listed; only the
            ' remaining subfolders are read.
            If lenumDirectoryList.Count() > 0 Then
                For Each lcDirectory As String In lenumDirectoryList
                    ' Each remaining folder is passed as its own starting folder, so its name
                    ' becomes the prefix of every entry beneath it.
                    ReadDirectory(
                                    IO.Path.Combine(pcDirectory, lcDirectory),
                                    pcSection,
                                    IO.Path.Combine(pcDirectory, lcDirectory),
                                    False,
                                    plCreateOriginalDirectory
                                 )
                Next
            End If
        Else
            ' Holds the subfolder part of each entry's value, relative to pcOriginalDirectory,
            ' which pcDirectory must lie under.
            Dim lcFinishDirectory As String

            For Each lcFile As String In IO.Directory.GetFiles(pcDirectory)
                ' Files directly in the starting folder get an empty subfolder value, or in
                ' OTHER_DIRECTORY the name of their folder.
                If pcDirectory.Trim.Equals(pcOriginalDirectory.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                    lcFinishDirectory = IIf(plCreateOriginalDirectory, IO.Path.GetFileName(pcOriginalDirectory).Trim, "")
                Else
                    ' The substring removes the starting folder and its backslash; with original
                    ' ...\Main and current ...\Main\de\sub the result is de\sub, or Config\de\sub
                    ' in prefix mode.
                    lcFinishDirectory = IIf(plCreateOriginalDirectory, IO.Path.GetFileName(pcOriginalDirectory).Trim & "\", "") + pcDirectory.Substring(pcOriginalDirectory.Length + 1)
                End If

                ' The value is the last write time, two bars and the subfolder; keys are bare file
                ' names, so same-named files in different subfolders of one section share one key.
                _IniFile.SetKeyValue(
                                        pcSection,
                                        IO.Path.GetFileName(lcFile),
                                        IO.File.GetLastWriteTime(lcFile.Trim).ToString(C_DATETIME_FORMAT) & "||" & lcFinishDirectory,
                                        True
                                    )
            Next

            ' Files of a folder are written before any of its subfolders are visited.
            For Each lcDirectory As String In IO.Directory.GetDirectories(pcDirectory)
                ReadDirectory(
                                lcDirectory,
                                pcSection,
                                pcOriginalDirectory,
                                False,
                                plCreateOriginalDirectory
                             )
            Next
        End If
    End Sub
    ''' <summary>
    ''' Ini yang bertanggung jawab baca refrensi
    ''' </summary>
    ''' <param name="pcDirectory"></param>
    ''' <param name="pcSection"></param>
    ''' <param name="pcFileName"></param>
    ''' <remarks></remarks>
    Private Shared Sub CreateReferenceAssembly(pcDirectory As String, pcSection As String, pcFileName As String, Optional plCreateSection As Boolean = False)
        ' Lists the DLLs a program references that exist next to it, plus those in Resources for
        ' programs in Programs, following references of references recursively.
        Dim lassmProgram As System.Reflection.Assembly = Nothing
        Dim lcCurrentDirectory As String = ""
        Dim lcResourceDirectory As String = ""
        Dim llstAssemblyDTO As List(Of AssemblyDTO) = Nothing
        Try
            'load program
            lassmProgram = System.Reflection.Assembly.Load(System.IO.File.ReadAllBytes(IO.Path.Combine(pcDirectory, pcFileName.Trim) & ".dll"))
            If lassmProgram IsNot Nothing Then
                ' The last path segment tells whether this folder is Programs, which decides
                ' whether Resources is searched too.
                lcCurrentDirectory = pcDirectory.Split("\").Last
                ' Only references whose DLL exists in this folder are kept; references with no
                ' local file are skipped.
                llstAssemblyDTO = (From x In lassmProgram.GetReferencedAssemblies()
                                   Where IO.File.Exists(IO.Path.Combine(pcDirectory, x.Name) & ".dll")
                                   Select New AssemblyDTO() With {.AssemblyName = x.Name, .AssemblyDirectory = pcDirectory}
                                  ).ToList()

                'masukkan directory resource dari modul, untuk directory resource yang sesuai dengan rules
                'Hanya pada ondemand directory
                ' Only for programs inside Programs is the sibling Resources folder searched
                ' too. The check is case sensitive.
                If lcCurrentDirectory.Equals(ONDEMAND_DIRECTORY) Then
                    ' Resources is taken as a sibling of Programs, under the same release folder.
                    lcResourceDirectory = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(pcDirectory), RESOURCES_DIRECTORY)
                    llstAssemblyDTO.AddRange((From x In lassmProgram.GetReferencedAssemblies()
                                              Where IO.File.Exists(IO.Path.Combine(lcResourceDirectory, x.Name) & ".dll")
                                              Select New AssemblyDTO() With {.AssemblyName = x.Name, .AssemblyDirectory = lcResourceDirectory}
                                              ).ToList())
                End If

                ' A program with no local references gets no section at all.
                If llstAssemblyDTO.Count > 0 Then
                    ' Only the top-level call creates the section; recursive calls omit the flag
                    ' and write into the section already made.
                    If plCreateSection Then _IniFile.AddSection(pcSection)

                    For Each lDTOAssembly In llstAssemblyDTO
                        ' Each reference is written as its name plus .dll with the timestamp and
                        ' one bar, then its own references are read from the folder where it was
                        ' found.
                        _IniFile.SetKeyValue(pcSection, lDTOAssembly.AssemblyName.Trim & ".dll", IO.File.GetLastWriteTime(IO.Path.Combine(lDTOAssembly.AssemblyDirectory, lDTOAssembly.AssemblyName.Trim) & ".dll").ToString(C_DATETIME_FORMAT) & "|", False)

                        'recursive for reference of reference
                        CreateReferenceAssembly(lDTOAssembly.AssemblyDirectory, pcSection, lDTOAssembly.AssemblyName.Trim)
                    Next
                End If
            End If
        Catch ex As Exception
            ' Each level appends the DLL path it was loading, so a failure deep in the chain
            ' carries the paths from the innermost file outward.
            Throw New Exception(ex.Message & " (" & System.IO.Path.Combine(pcDirectory, pcFileName.Trim) & ".dll)")
        End Try
    End Sub

    ''' <summary>
    ''' Copy directory along with its file and subdirectory
    ''' </summary>
    ''' <param name="pcSourceDir">source directory</param>
    ''' <param name="pcTargetDir">target directory</param>
    Private Shared Sub CopyDirRec(pcSourceDir As String, pcTargetDir As String, Optional plOverwrite As Boolean = True)
        'Check target directory if not exist then create directory
        If Not System.IO.Directory.Exists(pcTargetDir) Then System.IO.Directory.CreateDirectory(pcTargetDir)

        'Copy the source directory file to target folder
        For Each lcFile As String In System.IO.Directory.GetFiles(pcSourceDir)
            ' Files already in the target that are absent from the source are kept, so this merges
            ' trees rather than mirroring them.
            System.IO.File.Copy(lcFile, System.IO.Path.Combine(pcTargetDir, System.IO.Path.GetFileName(lcFile)), plOverwrite)
        Next

        'Copy direktori rekursif
        For Each lcDirectory As String In System.IO.Directory.GetDirectories(pcSourceDir)
            ' The subfolder keeps its name under the target, reproducing the source tree.
            CopyDirRec(lcDirectory, System.IO.Path.Combine(pcTargetDir, System.IO.Path.GetFileName(lcDirectory)), plOverwrite)
        Next
    End Sub

    ''' <summary>
    ''' Add or remove extension for each file in directory and sub-directory
    ''' </summary>
    ''' <param name="pcDirPath">path directory</param>
    ''' <param name="peAction">add(tambah .rdeploy) or Remove(hapus .rdeploy) di setiap files</param>
    Private Shared Sub AddRemoveExtentionRec(pcDirPath As String, peAction As eExtensionAction)
        ' Only top-level files are handled in each call; the loop at the end covers subfolders.
        Dim larrFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim lcFile As String
        Select Case peAction
            Case eExtensionAction.Remove
                larrFiles = FileIO.FileSystem.GetFiles(pcDirPath, FileIO.SearchOption.SearchTopLevelOnly, "*" & C_DEPLOY_EXTENTION)
                For Each lcFile In larrFiles
                    ' RenameFile takes a bare new name, and only the last extension is removed, so
                    ' a.dll.rdeploy becomes a.dll.
                    FileIO.FileSystem.RenameFile(lcFile, System.IO.Path.GetFileNameWithoutExtension(lcFile))
                Next
            Case eExtensionAction.Add
                ' In add mode every file matches, whatever its current name.
                larrFiles = FileIO.FileSystem.GetFiles(pcDirPath, FileIO.SearchOption.SearchTopLevelOnly, "*.*")
                For Each lcFile In larrFiles
                    ' Files named Version.ini, in any folder and any case, are left as they are.
                    If Not System.IO.Path.GetFileName(lcFile).Trim.Equals(_InfoFileName, StringComparison.InvariantCultureIgnoreCase) Then
                        FileIO.FileSystem.RenameFile(lcFile, System.IO.Path.GetFileName(lcFile) & C_DEPLOY_EXTENTION)
                    End If
                Next
        End Select

        ' Recursion applies the same action down the whole tree.
        For Each lcDirectory As String In System.IO.Directory.GetDirectories(pcDirPath)
            AddRemoveExtentionRec(lcDirectory, peAction)
        Next
    End Sub
#End Region

#Region "Deprecated"
    ''' <summary>
    ''' Do up version, This version will do required update file
    ''' Then copy it to new file, do update ini file, applying file extension, and at last copy
    ''' </summary>
    ''' <param name="pcDeployFolder"></param>
    ''' <param name="pcAppName"></param>
    ''' <param name="pcVersion"></param>
    ''' <remarks></remarks>
    Public Shared Sub DoUpVersion(pcDeployFolder As String, pcAppName As String, pcVersion As String)

        'Get last version of application
        Dim lcSrcDir As String = IO.Path.Combine(pcDeployFolder.Trim,
                                                 APPFILEFOLDER,
                                                 pcAppName.Trim & "_" & String.Join("_", GetLastVersion(pcVersion).Trim.Split("."))
                                                )

        'Get New Version from last version
        Dim lcTrgDir As String = IO.Path.Combine(pcDeployFolder.Trim,
                                                 APPFILEFOLDER,
                                                 pcAppName.Trim & "_" & String.Join("_", pcVersion.Trim.Split("."))
                                                )
        ' With pcVersion 1.00.0005 the source is MyApp_1_00_0004 and the target MyApp_1_00_0005,
        ' the source coming from GetLastVersion.
        Dim lcUpdateFilesDir As String = IO.Path.Combine(pcDeployFolder.Trim, UPDATEFILEFOLDER)
        ' Cleared when a release at or above pcVersion already exists; copying from the earlier
        ' release then does not happen.
        Dim llDoUpdate As Boolean = True

        ' GetVersion shows its own message box on failure and still returns, so the steps below
        ' run.
        Try
            'Get version from deployment
            GetVersion(pcDeployFolder, pcAppName)

            'If _LastVersion is not lower than pcVersion then don't need to do up version
            If _LastVersion >= pcVersion Then llDoUpdate = False

            'kondisi untuk directory
            If Not IO.Directory.Exists(lcUpdateFilesDir & "\" & MAIN_DIRECTORY) Then Throw New Exception("Update directory doesn't have Main")
            ' Together with the Main check above, nothing is copied until all three update
            ' subfolders exist.
            If Not IO.Directory.Exists(lcUpdateFilesDir & "\" & ONDEMAND_DIRECTORY) Then Throw New Exception("Update directory doesn't have Programs")
            If Not IO.Directory.Exists(lcUpdateFilesDir & "\" & RESOURCES_DIRECTORY) Then Throw New Exception("Update directory doesn't have Resources")

            ' The source folder is copied only when an update is needed and it exists; otherwise
            ' the pcVersion folder is created if absent and the update files are overlaid on it.
            If llDoUpdate AndAlso IO.Directory.Exists(lcSrcDir) Then
                'copy the last version
                CopyDirRec(lcSrcDir, lcTrgDir, True)
            Else
                ' Here the target stays the pcVersion folder, unlike the shared-version overload,
                ' which falls back to the last version's folder.
                If Not IO.Directory.Exists(lcTrgDir) Then IO.Directory.CreateDirectory(lcTrgDir)
            End If


            'meremove extention di target directory
            AddRemoveExtentionRec(lcTrgDir, eExtensionAction.Remove)
            ' Stripping both trees lets update files overwrite same-named target files and keeps
            ' the extension out of the manifest.
            AddRemoveExtentionRec(lcUpdateFilesDir, eExtensionAction.Remove)

            'update lama dengan baru di stage 2 akan di revisi
            CopyDirRec(lcUpdateFilesDir, lcTrgDir, True)


            'create ini file
            _IniFile = Nothing
            ' A fresh manifest so sections from an earlier build in this process are not carried
            ' over.
            _IniFile = New R_Common.R_IniFile()

            'Add Section
            _IniFile.AddSection(C_VERSION)

            'Add Version
            _IniFile.SetKeyValue(C_VERSION, C_VERSION, pcVersion, False)

            'Add Section
            _IniFile.AddSection(C_DIRECTORY)

            'Add Alias
            _IniFile.SetKeyValue(C_DIRECTORY, C_MAIN_ASSEMBLY, MAIN_DIRECTORY, False)
            ' The VERSION key above records pcVersion exactly as passed, without trimming.
            _IniFile.SetKeyValue(C_DIRECTORY, C_ONDEMAND_ASSEMBLY, ONDEMAND_DIRECTORY, False)
            ' The steps from here match the shared-version overload: Main, Programs with
            ' references, Resources, then other folders.
            _IniFile.SetKeyValue(C_DIRECTORY, C_RESOURCES_ASSEMBLY, RESOURCES_DIRECTORY, False)

            'Add Section
            _IniFile.AddSection(C_MAIN_ASSEMBLY)

            'Add all list files asembly
            'Add files assembly
            ReadDirectory(
                            lcTrgDir & "\" & MAIN_DIRECTORY,
                            C_MAIN_ASSEMBLY,
                            lcTrgDir & "\" & MAIN_DIRECTORY
                         )

            'Add Section
            _IniFile.AddSection(C_ONDEMAND_ASSEMBLY)

            'Add all list files asembly
            For Each lcPrgmFile As String In System.IO.Directory.GetFiles(lcTrgDir & "\" & ONDEMAND_DIRECTORY, "*.dll")
                'Add files assembly
                _IniFile.SetKeyValue(
                                        C_ONDEMAND_ASSEMBLY,
                                        IO.Path.GetFileName(lcPrgmFile),
                                        IO.File.GetLastWriteTime(lcPrgmFile.Trim).ToString(C_DATETIME_FORMAT) & "|",
                                        False
                                    )

                'Direktori juga mengandung Reference Files
                CreateReferenceAssembly(
                                        lcTrgDir & "\" & ONDEMAND_DIRECTORY,
                                        IO.Path.GetFileNameWithoutExtension(lcPrgmFile),
                                        IO.Path.GetFileNameWithoutExtension(lcPrgmFile),
                                        True
                                       )
            Next

            ' Resources entries carry the timestamp, two bars and the subfolder relative to
            ' Resources.
            _IniFile.AddSection(C_RESOURCES_ASSEMBLY)

            ReadDirectory(
                            lcTrgDir & "\" & RESOURCES_DIRECTORY,
                            C_RESOURCES_ASSEMBLY,
                            lcTrgDir & "\" & RESOURCES_DIRECTORY
                         )


            ' Top-level files of the release folder are not listed; other folders are prefixed
            ' with their own name.
            _IniFile.AddSection(C_OTHER_DIRECTORY)
            ReadDirectory(
                            lcTrgDir,
                            C_OTHER_DIRECTORY,
                            "",
                            True,
                            True
                         )


            ' An existing Version.ini from the copied trees is removed before saving the new one.
            If IO.File.Exists(lcTrgDir & "\" & _InfoFileName) Then
                IO.File.Delete(lcTrgDir & "\" & _InfoFileName)
            End If

            ' Saved before the extension step, which skips this name.
            _IniFile.Save(lcTrgDir & "\" & _InfoFileName)

            'add extension
            AddRemoveExtentionRec(lcTrgDir, eExtensionAction.Add)

        Catch ex As Exception
            ' Failures are only shown, so a partly built folder can remain.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Get Update Number
    ''' </summary>
    ''' <param name="pcVersion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetPatchNumber(pcVersion As String) As String
        ' Returns the third dot-separated part, or an empty string after a message box when there
        ' are fewer than three parts.
        Dim larrVersion() As String, lcPatchNumber As String = String.Empty
        Try
            larrVersion = pcVersion.Split(".")
            'ambil nomor patch
            lcPatchNumber = larrVersion(2)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return lcPatchNumber
    End Function

    ''' <summary>
    ''' Get previous version
    ''' </summary>
    ''' <param name="pcVersion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetLastVersion(pcVersion As String) As String
        ' Lowers only the third part by one; 1.02.0010 gives 1.02.0009.
        Dim larrVersion() As String, liVersionNumber As Integer = 0,
            llDone As Boolean = False,
            liVersionLimit As Integer,
            lcLastVersion As String = String.Empty

        Try
            larrVersion = pcVersion.Split(".")

            'kurangi nomor patch
            liVersionLimit = 0
            ' The text is converted implicitly to a number, so an empty or non-numeric patch ends
            ' in the catch below.
            liVersionNumber = GetPatchNumber(pcVersion)
            If Not llDone Then
                ' A patch of 0 stays 0 with no borrow from earlier parts, so 1.00.0000 is returned
                ' unchanged.
                If liVersionNumber > liVersionLimit Then
                    liVersionNumber = liVersionNumber - 1
                    llDone = True
                Else
                    liVersionNumber = 0
                End If
            End If
            ' Written back with four digits, matching UpVersion's patch format.
            larrVersion(2) = liVersionNumber.ToString("0000")

            lcLastVersion = String.Join(".", larrVersion)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Empty when splitting, conversion or indexing failed.
        Return lcLastVersion
    End Function

    Private Shared Function GetDirectoryName(pcDirectoryPath As String) As String
        Dim liCount As Integer = 0
        Dim lcTempDirPath, lcDirectory As String
        lcDirectory = ""
        lcTempDirPath = pcDirectoryPath
        Try
            ' Each pass replaces the path with its parent; the loop ends once
            ' Path.GetDirectoryName returns Nothing.
            While lcTempDirPath IsNot Nothing
                lcDirectory = System.IO.Path.GetDirectoryName(lcTempDirPath)
                lcTempDirPath = lcDirectory
                If liCount = 1 Then
                    lcTempDirPath = lcDirectory & "\"
                End If
                liCount += 1
            End While
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds a manifest for pcVersion directly from an update folder into a separate result
    ''' folder, without using ApplicationFiles or _LastVersion.
    ''' </summary>
    Public Shared Sub R_DoVersion(pcUpdateFilesFolder As String, pcResultFolder As String, pcVersion As String)

        Try

            ' The result folder is deleted before the checks, so it is gone even when a check then
            ' fails.
            If System.IO.Directory.Exists(pcResultFolder) Then System.IO.Directory.Delete(pcResultFolder, True)
            If Not System.IO.Directory.Exists(System.IO.Path.Combine(pcUpdateFilesFolder, MAIN_DIRECTORY)) Then Throw New Exception("Update directory doesn't have Main")
            If Not System.IO.Directory.Exists(System.IO.Path.Combine(pcUpdateFilesFolder, ONDEMAND_DIRECTORY)) Then Throw New Exception("Update directory doesn't have Programs")
            If Not System.IO.Directory.Exists(System.IO.Path.Combine(pcUpdateFilesFolder, RESOURCES_DIRECTORY)) Then Throw New Exception("Update directory doesn't have Resources")

            'copy semua file update ke result folder
            CopyDirRec(pcUpdateFilesFolder, pcResultFolder, True)

            ' The update folder is copied as it is, with no extension stripping first, so the
            ' manifest lists file names exactly as they appear there.
            _IniFile = Nothing

            'update ke ini file berbagai informasi
            _IniFile = New R_Common.R_IniFile()

            'menambahkan section version ke R_IniFile
            _IniFile.AddSection(C_VERSION)
            ' The version is recorded as passed, with no check of its format.
            _IniFile.SetKeyValue(C_VERSION, C_VERSION, pcVersion, False)

            'menambahkan setion directory ke R_IniFile
            _IniFile.AddSection(C_DIRECTORY)

            'Add Alias
            _IniFile.SetKeyValue(C_DIRECTORY, C_MAIN_ASSEMBLY, MAIN_DIRECTORY, False)
            _IniFile.SetKeyValue(C_DIRECTORY, C_ONDEMAND_ASSEMBLY, ONDEMAND_DIRECTORY, False)
            _IniFile.SetKeyValue(C_DIRECTORY, C_RESOURCES_ASSEMBLY, RESOURCES_DIRECTORY, False)

            'Add Section
            _IniFile.AddSection(C_MAIN_ASSEMBLY)

            'Add all list files asembly
            'Add files assembly
            ReadDirectory(
                            pcResultFolder & "\" & MAIN_DIRECTORY,
                            C_MAIN_ASSEMBLY,
                            pcResultFolder & "\" & MAIN_DIRECTORY
                         )

            'Add Section
            _IniFile.AddSection(C_ONDEMAND_ASSEMBLY)

            'Add all list files asembly
            For Each lcPrgmFile As String In System.IO.Directory.GetFiles(pcResultFolder & "\" & ONDEMAND_DIRECTORY, "*.dll")
                'Add files assembly
                _IniFile.SetKeyValue(
                                        C_ONDEMAND_ASSEMBLY,
                                        System.IO.Path.GetFileName(lcPrgmFile),
                                        System.IO.File.GetLastWriteTime(lcPrgmFile.Trim).ToString(C_DATETIME_FORMAT) & "|",
                                        False
                                    )

                'Direktori juga mengandung Reference Files
                CreateReferenceAssembly(
                                        pcResultFolder & "\" & ONDEMAND_DIRECTORY,
                                        System.IO.Path.GetFileNameWithoutExtension(lcPrgmFile),
                                        System.IO.Path.GetFileNameWithoutExtension(lcPrgmFile),
                                        True
                                       )
            Next
            ' Resources entries use the timestamp, two bars and a subfolder relative to Resources.
            _IniFile.AddSection(C_RESOURCES_ASSEMBLY)
            ReadDirectory(
                            pcResultFolder & "\" & RESOURCES_DIRECTORY,
                            C_RESOURCES_ASSEMBLY,
                            pcResultFolder & "\" & RESOURCES_DIRECTORY
                         )


            ' Other subfolders of the result folder get their own name as a prefix; files directly
            ' in the result folder are not listed.
            _IniFile.AddSection(C_OTHER_DIRECTORY)
            ReadDirectory(
                            pcResultFolder,
                            C_OTHER_DIRECTORY,
                            "",
                            True,
                            True
                         )

            ' A Version.ini copied from the update folder is removed so the new one replaces it.
            If System.IO.File.Exists(pcResultFolder & "\" & _InfoFileName) Then
                System.IO.File.Delete(pcResultFolder & "\" & _InfoFileName)
            End If

            _IniFile.Save(pcResultFolder & "\" & _InfoFileName)
            ' Every file not named Version.ini gets the extension added after the manifest is
            ' saved.
            AddRemoveExtentionRec(pcResultFolder, eExtensionAction.Add)
        Catch ex As Exception
            ' Unlike the other build methods, errors here are rethrown to the caller rather than
            ' shown.
            Throw ex
        End Try
    End Sub
#End Region

End Class
