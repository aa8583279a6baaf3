''' <summary>
''' Holds the shared section and key names written into the version file, the timestamp format
''' stored beside each listed file, and the extension appended to every deployed file except the
''' version file.
''' </summary>
Public Module ConstantModule
    Public Const C_MAIN_ASSEMBLY As String = "MAIN_ASSEMBLY"
    Public Const C_ONDEMAND_ASSEMBLY As String = "ONDEMAND_ASSEMBLY"
    Public Const C_RESOURCES_ASSEMBLY As String = "RESOURCES_ASSEMBLY"
    Public Const C_DIRECTORY As String = "DIRECTORY"
    Public Const C_VERSION As String = "VERSION"
    Public Const C_OTHER_DIRECTORY As String = "OTHER_DIRECTORY"

    Public Const C_DATETIME_FORMAT As String = "yyyyMMdd HH:mm:ss"
    ''' <summary>
    ''' The extension that published files carry on the server.
    ''' </summary>
    Public Const C_DEPLOY_EXTENTION As String = ".rdeploy"
    Public Const C_FILENAME_SPACE_REPLACE As String = " "
End Module
