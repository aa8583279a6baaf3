''' <summary>
''' Carries an assembly's name and its directory as two plain string properties.
''' </summary>
Public Class AssemblyDTO
    Public Property AssemblyName As String
    Public Property AssemblyDirectory As String
End Class
