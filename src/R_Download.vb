Imports System.IO
Imports System.Globalization
Imports R_Common

''' <summary>
''' Every member is shared, so the remote URL, the info file name and the loaded INI in the fields
''' below are common to all callers in the process.
''' </summary>
Public Class R_Download
    ''' <summary>
    ''' Whenever it is set, by SetRemoteUrl or PrepareINIFile, it ends with a slash, so GetRemoteUrl
    ''' can be joined directly with the directory values read from the INI.
    ''' </summary>
    Private Shared _RemoteUrl As String
    Private Shared _InfoFileName As String = "Version.ini"
    ''' <summary>
    ''' Stays Nothing until PrepareINIFile loads it; once it is set, DownloadMainFile and
    ''' DownloadOnDemandFile skip fetching and loading, so the URL and name arguments of later calls
    ''' are no longer applied.
    ''' </summary>
    Private Shared _IniFile As R_IniFile

#Region "Shared Method"
    Public Shared Sub SetRemoteUrl(ByVal pcRemoteUrl As String)
        ' The value is trimmed and gets a slash only when it lacks one, e.g. " base/x " becomes
        ' "base/x/"; an empty or all-blank value fails in Last, and Nothing fails in Trim.
        _RemoteUrl = pcRemoteUrl.Trim() & If(pcRemoteUrl.Trim.Last.Equals("/"c), "", "/")
    End Sub

    Public Shared Sub SetInfoFileName(ByVal pcInfoFileName As String)
        ' Only trimmed; an empty name makes later GetInfoFile and PrepareINIFile calls report
        ' EDC001 unless they are given a name argument.
        _InfoFileName = pcInfoFileName.Trim()
    End Sub

    Public Shared Function GetInfoFileName() As String
        Return _InfoFileName
    End Function

    Public Shared Function GetRemoteUrl() As String
        Return _RemoteUrl
    End Function

    Public Shared Function GetIniFile() As R_IniFile
        Return _IniFile
    End Function
    Public Shared Function GetAppPath() As String
        ' Folder of the entry assembly, taken from its escaped code base and turned back into a
        ' local path by Uri, with a trailing backslash so file names can be appended directly.
        Return Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetEntryAssembly().EscapedCodeBase).LocalPath) & "\"
    End Function

    ''' <summary>
    ''' Downloads the info file from the remote URL into the application folder or the given folder;
    ''' non-empty arguments override the shared URL and name for this call only and are not stored.
    ''' The URL is checked before the name, and only the first missing one is reported.
    ''' </summary>
    Public Shared Sub GetInfoFile(Optional ByVal pcRemoteUrl As String = "",
                                   Optional ByVal pcInfoFileName As String = "",
                                   Optional ByVal pcAppPath As String = "")

        Dim lcInfoFileName As String = Nothing
        Dim lcRemoteUrl As String = Nothing
        ' Errors are collected here instead of thrown at once, so the Finally can dispose the
        ' client before ThrowExceptionIfErrors raises them after End Try.
        Dim loEx As New R_Exception
        ' Names the current step; a caught exception is reported as an R_Error with this step as
        ' its description and the exception message as detail 01.
        Dim lcFromSub As String = ""
        Dim loWebClient As Net.WebClient = Nothing

        Try
            lcFromSub = "[GetInfoFile] - Set Remote Url"

            If String.IsNullOrEmpty(pcRemoteUrl) Then
                lcRemoteUrl = _RemoteUrl
            Else
                ' A blank but non-empty argument trims to an empty string and fails in Last, which
                ' the Catch reports under the Set Remote Url step.
                lcRemoteUrl = pcRemoteUrl.Trim() & If(pcRemoteUrl.Trim.Last.Equals("/"c), "", "/")
            End If

            ' Exit Try skips the download but still runs the Finally; the queued EDC002 is thrown
            ' at the end.
            If String.IsNullOrEmpty(lcRemoteUrl) Then
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC002))
                Exit Try
            End If

            lcFromSub = "[GetInfoFile] - Set File Info Name"
            If String.IsNullOrEmpty(pcInfoFileName) Then
                lcInfoFileName = _InfoFileName
            Else
                lcInfoFileName = pcInfoFileName.Trim()
            End If
            If String.IsNullOrEmpty(lcInfoFileName) Then
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC001))
                Exit Try
            End If

            Dim lcAppPath As String
            If String.IsNullOrEmpty(pcAppPath) Then
                lcAppPath = GetAppPath()
            Else
                ' A caller's folder gets a trailing backslash only when it lacks one, e.g. C:\App
                ' becomes C:\App\.
                lcAppPath = pcAppPath & If(pcAppPath.EndsWith("\"), "", "\")
            End If

            lcFromSub = "[GetInfoFile] - Download InfoFile(" & lcInfoFileName & ")"
            loWebClient = New Net.WebClient()
            ' The remote file is the URL plus the name, saved under the same name in the chosen
            ' folder, which is where PrepareINIFile looks for it.
            loWebClient.DownloadFile(lcRemoteUrl & lcInfoFileName, lcAppPath & lcInfoFileName)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(lcFromSub) Then
                Dim loErr As New R_Error("N/A", lcFromSub)
                loErr.ErrorDetails.Add(New R_ErrorDetail("01", ex.Message))
                loEx.Add(loErr)
            Else
                loEx.Add(ex)
            End If
        Finally
            If loWebClient IsNot Nothing Then
                loWebClient.Dispose()
                loWebClient = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Unlike GetInfoFile, non-empty arguments are written into the shared URL and name fields; the
    ''' info file must already be in the folder (EDC003 otherwise) and is then parsed into _IniFile.
    ''' </summary>
    Public Shared Sub PrepareINIFile(Optional ByVal pcRemoteUrl As String = "",
                                    Optional ByVal pcInfoFileName As String = "",
                                    Optional ByVal pcAppPath As String = "")
        Dim loEx As New R_Exception
        Dim lcFromSub As String = ""
        Dim lcFileINI As String = Nothing

        Try
            lcFromSub = "[PrepareINIFile] - Set Remote Url"
            If Not String.IsNullOrEmpty(pcRemoteUrl) Then
                _RemoteUrl = pcRemoteUrl.Trim() & If(pcRemoteUrl.Trim.Last.Equals("/"c), "", "/")
            End If
            ' The check is on the shared field, so a URL set earlier by SetRemoteUrl or by a
            ' previous call satisfies it even when no argument is given.
            If String.IsNullOrEmpty(_RemoteUrl) Then
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC002))
                Exit Try
            End If

            lcFromSub = "[PrepareINIFile] - Set File Info Name"
            If Not String.IsNullOrEmpty(pcInfoFileName) Then
                _InfoFileName = pcInfoFileName.Trim()
            End If
            If String.IsNullOrEmpty(_InfoFileName) Then
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC001))
                Exit Try
            End If

            Dim lcAppPath As String
            If String.IsNullOrEmpty(pcAppPath) Then
                lcAppPath = GetAppPath()
            Else
                lcAppPath = pcAppPath & If(pcAppPath.EndsWith("\"), "", "\")
            End If

            ' Built from the shared name just set, so it matches the file GetInfoFile saved when
            ' both calls got the same arguments.
            lcFileINI = lcAppPath & GetInfoFileName()

            If Not File.Exists(lcFileINI) Then
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC003))
                Exit Try
            End If

            lcFromSub = "[PrepareINIFile] - Load INI File"
            _IniFile = New R_IniFile
            _IniFile.Load(lcFileINI, False)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(lcFromSub) Then
                Dim loErr As New R_Error("N/A", lcFromSub)
                loErr.ErrorDetails.Add(New R_ErrorDetail("01", ex.Message))
                loEx.Add(loErr)
            Else
                loEx.Add(ex)
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Brings the main assembly files, then any other-directory files, up to date in the
    ''' application folder: loads the info file if needed, clears leftover .ToDelete files, resolves
    ''' the main URL, downloads each main key while reporting progress, then walks the
    ''' other-directory section.
    ''' </summary>
    Public Shared Sub DownloadMainFile(ByVal poReportStatus As System.Action(Of Integer, Integer, String),
                                      Optional ByVal pcRemoteUrl As String = "",
                                      Optional ByVal pcInfoFileName As String = "",
                                      Optional ByVal pcAppPath As String = "")
        Dim loEx As New R_Exception
        Dim loWebClient As Net.WebClient = Nothing
        ' Becomes True once any key of the main section has been processed, so it stays False only
        ' when that section has no keys, which leads to EDC005.
        Dim llWithMain As Boolean
        Dim lcFromSub As String = ""
        Dim lcFileDeletedExt As String = ".ToDelete"
        Dim loSection As R_IniFile.R_IniSection
        Dim lcMainUrl As String = Nothing

        Try
            PelteTroLogger.Log.Debug("DownloadMainFile - Start")

            Dim lcAppPath As String
            If String.IsNullOrEmpty(pcAppPath) Then
                lcAppPath = GetAppPath()
            Else
                lcAppPath = pcAppPath & If(pcAppPath.EndsWith("\"), "", "\")
            End If

            PelteTroLogger.Log.Debug("DownloadMainFile - Check .ini file")
            If _IniFile Is Nothing Then
                PelteTroLogger.Log.Debug("DownloadMainFile - .ini not exist, get .ini file")

                ' Both calls get the resolved folder so the download and the load use the same
                ' file; because lcFromSub is still empty here, their errors are added to loEx
                ' without a step name.
                GetInfoFile(pcRemoteUrl, pcInfoFileName, lcAppPath)
                PrepareINIFile(pcRemoteUrl, pcInfoFileName, lcAppPath)
            End If

            '=================================================================================================================
            ' Sebelum download, hapus dulu file dengan ekstensi .ToDelete jika ada. karena sebelumnya ada yang di rename 
            ' sehingga masih ada file yg nyangkut dengan ekstensi .ToDelete
            PelteTroLogger.Log.Debug("DownloadMainFile - Delete Old File")
            lcFromSub = "[DownloadMainFile] - Delete Old File"
            Dim lnCount As Integer
            Dim loEx2 As R_Exception
            Dim lcKeyName As String
            Try
                ' Only the top level of the application folder is searched, and any failure, such
                ' as a locked file, is swallowed so this cleanup never stops the download.
                Dim laDeletedFiles As String() = Directory.GetFiles(lcAppPath, "*" & lcFileDeletedExt)
                For Each lcDeletedFile As String In laDeletedFiles
                    File.Delete(lcDeletedFile)
                Next
            Catch ex As Exception

            End Try
            '=================================================================================================================


            PelteTroLogger.Log.Debug("DownloadMainFile - Get Directory for Main")
            lcFromSub = "[DownloadMainFile] - Get Directory for Main"
            ' The directory value is relative to the remote URL, e.g. value "main" with remote URL
            ' "base/" gives "base/main/"; an empty value ends with EDC008.
            lcMainUrl = _IniFile.GetKeyValue(C_DIRECTORY, C_MAIN_ASSEMBLY)
            If Not String.IsNullOrEmpty(lcMainUrl) Then
                lcMainUrl = GetRemoteUrl() & lcMainUrl.Trim() & "/"
            Else
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC008, , , "[MAIN_ASSEMBLY]"))
                Exit Try
            End If

            PelteTroLogger.Log.Debug("DownloadMainFile - Read Main section")
            lcFromSub = "[DownloadMainFile] - Read Main section"
            llWithMain = False

            loSection = _IniFile.GetSection(C_MAIN_ASSEMBLY)

            loEx2 = New R_Exception
            lcKeyName = ""
            If loSection IsNot Nothing Then
                ' Total passed to the progress callback; the counter starts at 1 and the callback
                ' runs before each download, so three keys report 1/3, 2/3 and 3/3.
                lnCount = loSection.KeyValues.Count
                ' One client with a User-Agent header serves all downloads here and in the
                ' other-directory loop, and is disposed in the Finally.
                loWebClient = New Net.WebClient()
                loWebClient.Headers.Add(Net.HttpRequestHeader.UserAgent, ".Net client")
                Dim liCounter = 1
                PelteTroLogger.Log.Info("DownloadMainFile - Download to " & lcAppPath)
                For Each loKey As R_IniFile.R_IniSection.R_IniKey In loSection.Keys
                    Try
                        ' The progress label is the part of the key name before the first "|"; a
                        ' failure, such as a missing name, only leaves the label blank.
                        lcKeyName = loKey.Name.Split("|"c)(0)
                    Catch ex As Exception
                        lcKeyName = ""
                    End Try
                    poReportStatus.Invoke(liCounter, lnCount, lcKeyName)

                    Try
                        ' A failure here is queued and the loop goes on, so one bad file does not
                        ' stop the rest of the main set.
                        DownloadKey("[DownloadMainFile]", lcMainUrl, loWebClient, loKey, lcAppPath)
                    Catch ex As Exception
                        loEx2.Add(ex)
                    End Try
                    If Not llWithMain Then llWithMain = True
                    liCounter += 1
                Next
                ' Every listed file has been tried; the ones that failed are reported now.
                loEx2.ThrowExceptionIfErrors()
            Else
                PelteTroLogger.Log.Error("DownloadMainFile - Main section not found EDC006")
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC006, , C_MAIN_ASSEMBLY))
                Exit Try
            End If
            ' Reached only when no main file failed: the throw above jumps to the Catch, which
            ' records the step as Read Main section and skips the other-directory files.
            If Not llWithMain Then
                PelteTroLogger.Log.Error("DownloadMainFile - Main section not found EDC005")
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC005))
                Exit Try
            End If

            PelteTroLogger.Log.Debug("DownloadMainFile - Read Other Directory section")
            lcFromSub = "[DownloadMainFile] - Read Other Directory section"
            loSection = _IniFile.GetSection(C_OTHER_DIRECTORY)
            If loSection IsNot Nothing Then
                PelteTroLogger.Log.Info("DownloadMainFile - Has other directory")
                For Each loKey As R_IniFile.R_IniSection.R_IniKey In loSection.Keys
                    ' Other-directory keys are fetched from the remote URL root rather than the
                    ' main folder, and the first failure ends the loop and goes to the Catch.
                    DownloadKey("[DownloadMainFile]", GetRemoteUrl(), loWebClient, loKey, lcAppPath)
                Next
            End If


            PelteTroLogger.Log.Debug("DownloadMainFile - Finish")
        Catch ex As Exception
            If Not String.IsNullOrEmpty(lcFromSub) Then
                Dim loErr As New R_Error("N/A", lcFromSub)
                loErr.ErrorDetails.Add(New R_ErrorDetail("01", ex.Message))
                loEx.Add(loErr)
            Else
                loEx.Add(ex)
            End If

            ' Errors are logged only on this exception path; checks that end with Exit Try are
            ' thrown below without being logged here.
            For Each loError As R_Error In loEx.ErrorList
                PelteTroLogger.Log.Error("DownloadMainFile - " & loError.ErrDescp)
            Next
        Finally
            If loWebClient IsNot Nothing Then
                loWebClient.Dispose()
                loWebClient = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Fetches one file listed in the on-demand section with its resources, then each file of a
    ''' section named after it without extension, each with its own resources. It always targets the
    ''' application folder, since no folder is passed to the init calls or to DownloadKey.
    ''' </summary>
    Public Shared Sub DownloadOnDemandFile(ByVal pcFileName As String,
                                          Optional ByVal pcRemoteUrl As String = "",
                                          Optional ByVal pcInfoFileName As String = "")

        Dim loEx As New R_Exception
        Dim loWebClient As Net.WebClient = Nothing

        Dim lcFromSub As String = ""
        Dim loSection As R_IniFile.R_IniSection
        Dim lcOnDemandUrl As String = Nothing
        Dim lcResourcesUrl As String = Nothing

        Try
            If _IniFile Is Nothing Then
                GetInfoFile(pcRemoteUrl, pcInfoFileName, "")
                PrepareINIFile(pcRemoteUrl, pcInfoFileName, "")
            End If

            lcFromSub = "[DownloadOnDemandFile] - Get Directory for On Demand"
            ' Both the on-demand and the resources directory values are required before anything
            ' is downloaded; a missing one ends with EDC008 naming it.
            lcOnDemandUrl = _IniFile.GetKeyValue(C_DIRECTORY, C_ONDEMAND_ASSEMBLY)
            If Not String.IsNullOrEmpty(lcOnDemandUrl) Then
                lcOnDemandUrl = GetRemoteUrl() & lcOnDemandUrl.Trim() & "/"
            Else
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC008, , , "[ONDEMAND_ASSEMBLY]"))
                Exit Try
            End If

            lcFromSub = "[DownloadOnDemandFile] - Get Directory for On Resources"
            lcResourcesUrl = _IniFile.GetKeyValue(C_DIRECTORY, C_RESOURCES_ASSEMBLY)
            If Not String.IsNullOrEmpty(lcResourcesUrl) Then
                lcResourcesUrl = GetRemoteUrl() & lcResourcesUrl.Trim() & "/"
            Else
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC008, , , "[RESOURCES_ASSEMBLY]"))
                Exit Try
            End If

            lcFromSub = "[DownloadOnDemandFile] - Read On Demand section"
            loSection = _IniFile.GetSection(C_ONDEMAND_ASSEMBLY)
            If loSection IsNot Nothing Then
                loWebClient = New Net.WebClient()
                loWebClient.Headers.Add(Net.HttpRequestHeader.UserAgent, ".Net client")

                ' The key is matched on the trimmed name with its extension, while the dependency
                ' section below uses the name without it, e.g. "Report.dll" reads key "Report.dll"
                ' and then section "Report".
                Dim loKey = loSection.GetKey(pcFileName.Trim())
                If loKey IsNot Nothing Then
                    DownloadKey("[DownloadOnDemandFile]", lcOnDemandUrl, loWebClient, loKey)
                    DownloadResources("[DownloadOnDemandFile]", lcResourcesUrl, loWebClient, pcFileName.Trim())
                Else
                    ' An unknown file ends the call before its dependency section is read.
                    loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC007, , , "[" & pcFileName & "]"))
                    Exit Try
                End If
            Else
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC006, , C_ONDEMAND_ASSEMBLY))
                Exit Try
            End If

            lcFromSub = "[DownloadOnDemandFile] - Read " & Path.GetFileNameWithoutExtension(pcFileName) & " section"
            loSection = _IniFile.GetSection(Path.GetFileNameWithoutExtension(pcFileName))
            If loSection IsNot Nothing Then
                For Each loKey As R_IniFile.R_IniSection.R_IniKey In loSection.Keys
                    ' A reference that the publisher found in Resources is fetched from there.
                    DownloadKey("[DownloadOnDemandFile]", If(String.IsNullOrEmpty(_IniFile.GetKeyValue(C_RESOURCES_ASSEMBLY, loKey.GetName().Trim())), lcOnDemandUrl, lcResourcesUrl), loWebClient, loKey)
                    ' Each dependency's resources follow it at once, so a failing resource lookup
                    ' stops the loop at that dependency.
                    DownloadResources("[DownloadOnDemandFile]", lcResourcesUrl, loWebClient, loKey.GetName().Trim())
                Next
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(lcFromSub) Then
                Dim loErr As New R_Error("N/A", lcFromSub)
                loErr.ErrorDetails.Add(New R_ErrorDetail("01", ex.Message))
                loEx.Add(loErr)
            Else
                loEx.Add(ex)
            End If
        Finally
            If loWebClient IsNot Nothing Then
                loWebClient.Dispose()
                loWebClient = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Downloads the resource files tied to one file: GetKeyValues with the file's base name gives
    ''' the entries, each looked up as a key of the resources section and fetched from the resources
    ''' URL into the application folder.
    ''' </summary>
    Private Shared Sub DownloadResources(ByVal pcFromSub As String,
                                        ByVal pcResourcesUrl As String,
                                        ByVal poWebClient As Net.WebClient,
                                        ByVal pcFileName As String)

        Dim loEx As New R_Exception
        Dim lcFromSub As String = ""
        Dim loSection As R_IniFile.R_IniSection

        Try
            lcFromSub = pcFromSub & " - Read Resources section"
            loSection = _IniFile.GetSection(C_RESOURCES_ASSEMBLY)
            If loSection IsNot Nothing Then
                Dim loKeyValues As Dictionary(Of String, String) = _IniFile.GetKeyValues(C_RESOURCES_ASSEMBLY, Path.GetFileNameWithoutExtension(pcFileName.Trim()))

                For Each loKey As KeyValuePair(Of String, String) In loKeyValues
                    Dim loResourceKey = loSection.GetKey(loKey.Key.Trim())
                    If loResourceKey IsNot Nothing Then
                        DownloadKey("[" & pcFromSub & " - Resources Section]", pcResourcesUrl, poWebClient, loResourceKey)
                    Else
                        ' The first entry without a matching key stops the loop, so later entries
                        ' are not downloaded; EDC007 names the missing key.
                        loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC007, , , "[" & loKey.Key & "]"))
                        Exit Try
                    End If
                Next
            Else
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC006, , C_RESOURCES_ASSEMBLY))
                Exit Try
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(lcFromSub) Then
                Dim loErr As New R_Error("N/A", lcFromSub)
                loErr.ErrorDetails.Add(New R_ErrorDetail("01", ex.Message))
                loEx.Add(loErr)
            Else
                loEx.Add(ex)
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Syncs one local file with one INI key: the name before the first "|" is the file name, and
    ''' the value holds a time, an optional action and an optional subfolder, separated by "|". A
    ''' new copy is downloaded to a temporary name, the old file deleted, then the new one moved in
    ''' and stamped with the listed time.
    ''' </summary>
    Private Shared Sub DownloadKey(ByVal pcFromSub As String, ByVal pcUrl As String,
                                   ByVal poWebClient As Net.WebClient,
                                   ByVal poKey As R_IniFile.R_IniSection.R_IniKey,
                                   Optional ByVal pcAppPath As String = "")

        Dim loEx As New R_Exception
        Dim lcFromSub As String = ""
        Dim llFileModified As Boolean
        Dim llFileDeleted As Boolean
        Dim llFileExists As Boolean
        Dim lcTempFileName As String = Nothing
        Dim lcKeyName As String = Nothing
        Dim ltTime As Date
        Dim lcFullpathFileName As String

        Try
            lcFromSub = pcFromSub & " - Proses Assembly"
            If Not poKey.Name.Split("|"c).Contains(" ") Then
                lcKeyName = poKey.Name.Split("|"c)(0)
            End If

            Dim laVal As String() = poKey.Value.Split("|"c)
            Try
                ' The time must match the format constant exactly under the invariant culture,
                ' whatever the machine's culture is.
                ltTime = Date.ParseExact(laVal(0).Trim(), C_DATETIME_FORMAT, CultureInfo.InvariantCulture)
            Catch ex As Exception
                loEx.Add(R_ExternalException.R_GetClassError(R_ExternalException.EDC004, , lcKeyName.Trim() & " ", "[" & poKey.Value.Trim() & "]"))
            End Try
            ' A file without a valid time is left as it is.
            If loEx.ErrorList.Count > 0 Then Exit Try
            Dim lcAction = ""
            If laVal.Length > 1 Then
                ' The action ignores case: u forces an update, d a delete, and anything else,
                ' including no action, compares times.
                lcAction = laVal(1).Trim().ToUpper()
            End If

            Dim lcLocation As String
            If String.IsNullOrEmpty(pcAppPath) Then
                lcLocation = GetAppPath()
            Else
                lcLocation = pcAppPath & If(pcAppPath.EndsWith("\"), "", "\")
            End If

            Dim lcSubFolder As String
            If laVal.Length > 2 AndAlso Not String.IsNullOrWhiteSpace(laVal(2)) Then
                ' For the URL the subfolder uses forward slashes and ends with one, e.g. lib\x
                ' becomes lib/x/, while the local path keeps the raw value.
                lcSubFolder = laVal(2).Replace("\", "/").Trim()
                If Not lcSubFolder.EndsWith("/") Then lcSubFolder += "/"
                ' Checked before the folder is created, so a subfolder such as ..\other is
                ' rejected before anything is written outside the base folder.
                If Not IsInsideFolder(lcLocation, Path.Combine(lcLocation, laVal(2))) Then
                    Throw New IOException("Invalid file location: " & laVal(2).Trim())
                End If
                If Not Directory.Exists(Path.Combine(lcLocation, laVal(2))) Then
                    Directory.CreateDirectory(Path.Combine(lcLocation, laVal(2)))
                End If
                lcFullpathFileName = Path.Combine(lcLocation, laVal(2).Trim(), lcKeyName.Trim())
            Else
                lcSubFolder = ""
                lcFullpathFileName = Path.Combine(lcLocation, lcKeyName.Trim())
            End If

            ' The final path is checked as well, which rejects a file name that climbs out, such
            ' as ..\x.dll.
            If Not IsInsideFolder(lcLocation, lcFullpathFileName) Then
                Throw New IOException("Invalid file location: " & lcKeyName.Trim())
            End If

            llFileExists = System.IO.File.Exists(lcFullpathFileName)
            llFileDeleted = False
            llFileModified = False

            ' U always downloads and replaces an existing file; D only deletes an existing file;
            ' otherwise the file is downloaded when missing or when its last write time is older
            ' than the listed time, and equal or newer local files are left alone.
            If lcAction = "U" Then
                llFileModified = True
                llFileDeleted = llFileExists
            ElseIf lcAction = "D" Then
                llFileDeleted = llFileExists
            Else
                If llFileExists Then
                    llFileModified = (ltTime > File.GetLastWriteTime(lcFullpathFileName))
                    llFileDeleted = llFileModified
                Else
                    llFileModified = True
                End If
            End If

            ' The download goes to a GUID name in the base folder, so a failed download leaves the
            ' existing file untouched.
            If llFileDeleted OrElse llFileModified Then lcTempFileName = lcLocation & System.Guid.NewGuid().ToString().Trim()

            If llFileModified Then
                lcFromSub = pcFromSub & " - Download File(" & lcKeyName & ")"
                ' The remote name is URL, URL subfolder, file name and the deploy extension, so
                ' the server copy carries that extension while the local file does not.
                poWebClient.DownloadFile(pcUrl & lcSubFolder & lcKeyName.Trim & C_DEPLOY_EXTENTION, lcTempFileName)
            End If

            If llFileDeleted Then
                lcFromSub = pcFromSub & " - Move File(" & lcKeyName & ") to deleted"
                Try
                    ' A failed delete is thrown at once, stopping before the move, so the old file
                    ' stays in place.
                    File.Delete(lcFullpathFileName)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try
                loEx.ThrowExceptionIfErrors()
            End If

            If llFileModified Then
                lcFromSub = pcFromSub & " - Move File(" & lcKeyName & ") to Original"
                File.Move(lcTempFileName, lcFullpathFileName)
                ' Stamping the listed time makes the next run find equal times and skip this file
                ' until the listed time changes.
                File.SetLastWriteTime(lcFullpathFileName, ltTime)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(lcFromSub) Then
                Dim loErr As New R_Error("N/A", lcFromSub)
                loErr.ErrorDetails.Add(New R_ErrorDetail("01", ex.Message))
                loEx.Add(loErr)
            Else
                loEx.Add(ex)
            End If
            ' Logged here as well as thrown, so each failing key appears in the log even when the
            ' caller only queues the error.
            PelteTroLogger.Log.Error("DownloadKey [" & lcKeyName & "] - " & ex.Message)
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Both paths are resolved with GetFullPath and compared as case-insensitive prefixes; the base
    ''' gets a trailing separator so C:\AppX\a is not inside C:\App, and the path must be longer, so
    ''' the base itself counts as outside. E.g. C:\App\..\Other\a resolves to C:\Other\a and gives
    ''' False.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal pcBaseFolder As String, ByVal pcPath As String) As Boolean
        Dim lcBase As String = Path.GetFullPath(pcBaseFolder)
        If Not lcBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then lcBase &= Path.DirectorySeparatorChar
        Dim lcFull As String = Path.GetFullPath(pcPath)
        Return lcFull.StartsWith(lcBase, StringComparison.OrdinalIgnoreCase) AndAlso lcFull.Length > lcBase.Length
    End Function
#End Region

    Shared Sub New()
        ' Runs once before R_Download is first used and sets an application-domain-wide callback,
        ' replacing any earlier one, so every ServicePointManager-based HTTPS request there goes
        ' through it.
        Net.ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateCertificate)
    End Sub

    Private Shared Function ValidateCertificate(ByVal sender As Object,
                                                ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate,
                                                ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain,
                                                ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        ' A server certificate is accepted only when the platform reported no policy errors, so a
        ' name mismatch or an untrusted chain is refused.
        Return sslPolicyErrors = Net.Security.SslPolicyErrors.None
    End Function
End Class
