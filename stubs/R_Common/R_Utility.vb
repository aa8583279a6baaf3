' Stands in for the maker's common library R_Common, which no registry serves: looks up a
' message in the resources that an assembly embeds for a type.

Public Class R_Utility
    ''' <summary>
    ''' The string stored under pcKey in the resources named after poType, in poType's assembly,
    ''' for poCulture; empty when there is none.
    ''' </summary>
    Public Shared Function R_GetMessage(poType As Type, pcKey As String, poCulture As Globalization.CultureInfo, pcComponentId As String) As String
        Try
            Return If(New Resources.ResourceManager(poType.FullName, poType.Assembly).GetString(pcKey, poCulture), "")
        Catch ex As Resources.MissingManifestResourceException
            Return ""
        End Try
    End Function
End Class
