''' <summary>
''' The host's part of the library: publishes a version, or downloads one into this program's folder.
''' </summary>
Module Program
    ''' <summary>
    ''' The command comes from the first argument, and each branch ends in an exit code: 0 on
    ''' success, 1 when an exception's message has been printed, and 2 when the usage text is shown.
    ''' </summary>
    Function Main(pcArgs As String()) As Integer
        ' BasicConfigurator sends log4net output to the console, and it is set up before the Try
        ' so that both commands can log.
        log4net.Config.BasicConfigurator.Configure()
        Try
            ' upversion needs exactly three arguments: the command, the deploy folder and the
            ' application name.
            If pcArgs.Length = 3 AndAlso pcArgs(0) = "upversion" Then
                ' GetVersion runs first and fills the three values printed next; DoUpVersion is
                ' then given the same folder and name.
                R_UpVersion.GetVersion(pcArgs(1), pcArgs(2))
                Console.WriteLine("LastVersion: " & R_UpVersion.LastVersion)
                Console.WriteLine("NextVersion: " & R_UpVersion.NextVersion)
                Console.WriteLine("HasVersionAppBefore: " & R_UpVersion.HasVersionAppBefore)
                R_UpVersion.DoUpVersion(pcArgs(1), pcArgs(2))
            ElseIf pcArgs.Length >= 2 AndAlso pcArgs(0) = "download" Then
                ' The remote URL is set before anything is downloaded, so only the progress
                ' callback goes to DownloadMainFile.
                R_Download.SetRemoteUrl(pcArgs(1))
                ' Each report prints as index/count name, for example "1/2 App.exe.config".
                R_Download.DownloadMainFile(Sub(piIndex, piCount, pcName) Console.WriteLine(piIndex & "/" & piCount & " " & pcName))
                ' Every argument after the URL names one on-demand program, fetched in order after
                ' the main files.
                For Each lcProgram As String In pcArgs.Skip(2)
                    R_Download.DownloadOnDemandFile(lcProgram)
                Next
            Else
                Console.WriteLine("usage: Example.exe upversion DEPLOYFOLDER APPNAME")
                Console.WriteLine("       Example.exe download REMOTEURL [PROGRAM.dll ...]")
                Return 2
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function
End Module
