' Stands in for the maker's common library R_Common, which no registry serves: an INI file whose
' sections and keys keep the order they were added in. Reading and writing the file is handed on
' to the ini-parser-netstandard package.
Imports IniParser
Imports IniParser.Model

Public Class R_IniFile
    Private ReadOnly _Sections As New List(Of R_IniSection)

#Region "Nested Class"
    Public Class R_IniSection
        Public Property Name As String

        ''' <summary>
        ''' The keys in the order they were added.
        ''' </summary>
        Public ReadOnly Property Keys As New List(Of R_IniKey)

        ''' <summary>
        ''' Stored key name to value.
        ''' </summary>
        Public ReadOnly Property KeyValues As Dictionary(Of String, String)
            Get
                Return Keys.ToDictionary(Function(poKey) poKey.Name, Function(poKey) poKey.Value, StringComparer.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' The key stored under pcName, or Nothing.
        ''' </summary>
        Public Function GetKey(pcName As String) As R_IniKey
            Return Keys.FirstOrDefault(Function(poKey) poKey.Name.Equals(pcName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Class R_IniKey
            ''' <summary>
            ''' The stored name: a repeated name carries a suffix, as in name|1.
            ''' </summary>
            Public Property Name As String
            Public Property Value As String

            ''' <summary>
            ''' The name without the suffix of a repeated name.
            ''' </summary>
            Public Function GetName() As String
                Return Name.Split("|"c)(0)
            End Function
        End Class
    End Class
#End Region

#Region "Public Method"
    ''' <summary>
    ''' Reads the file; plKeepRepeatedKeys is handed on to SetKeyValue for every key.
    ''' </summary>
    Public Sub Load(pcPath As String, plKeepRepeatedKeys As Boolean)
        _Sections.Clear()
        For Each loSection As SectionData In New FileIniDataParser().ReadFile(pcPath).Sections
            AddSection(loSection.SectionName)
            For Each loKey As KeyData In loSection.Keys
                SetKeyValue(loSection.SectionName, loKey.KeyName, loKey.Value, plKeepRepeatedKeys)
            Next
        Next
    End Sub

    Public Sub Save(pcPath As String)
        Dim loData As New IniData()
        For Each loSection As R_IniSection In _Sections
            loData.Sections.AddSection(loSection.Name)
            For Each loKey As R_IniSection.R_IniKey In loSection.Keys
                loData(loSection.Name).AddKey(loKey.Name, loKey.Value)
            Next
        Next
        Dim loParser As New FileIniDataParser()
        loParser.WriteFile(pcPath, loData, New Text.UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Adds the section when it is not there yet, and returns it.
    ''' </summary>
    Public Function AddSection(pcName As String) As R_IniSection
        Dim loSection As R_IniSection = GetSection(pcName)
        If loSection Is Nothing Then
            loSection = New R_IniSection With {.Name = pcName}
            _Sections.Add(loSection)
        End If
        Return loSection
    End Function

    ''' <summary>
    ''' The section named pcName, or Nothing.
    ''' </summary>
    Public Function GetSection(pcName As String) As R_IniSection
        Return _Sections.FirstOrDefault(Function(poSection) poSection.Name.Equals(pcName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Sets the value of a key. With plKeepRepeatedKeys a name that is already there is kept as
    ''' one more entry, stored as name|1, name|2 and so on.
    ''' </summary>
    Public Sub SetKeyValue(pcSection As String, pcKey As String, pcValue As String, plKeepRepeatedKeys As Boolean)
        Dim loSection As R_IniSection = AddSection(pcSection)
        Dim loKey As R_IniSection.R_IniKey = loSection.GetKey(pcKey)
        If loKey IsNot Nothing AndAlso plKeepRepeatedKeys Then
            Dim liCount As Integer = 1
            While loSection.GetKey(pcKey & "|" & liCount) IsNot Nothing
                liCount += 1
            End While
            pcKey = pcKey & "|" & liCount
            loKey = Nothing
        End If
        If loKey Is Nothing Then
            loKey = New R_IniSection.R_IniKey With {.Name = pcKey}
            loSection.Keys.Add(loKey)
        End If
        loKey.Value = pcValue
    End Sub

    ''' <summary>
    ''' The value of a key, or an empty string when the section or key is not there.
    ''' </summary>
    Public Function GetKeyValue(pcSection As String, pcKey As String) As String
        Dim loSection As R_IniSection = GetSection(pcSection)
        Dim loKey As R_IniSection.R_IniKey = If(loSection Is Nothing, Nothing, loSection.GetKey(pcKey))
        Return If(loKey Is Nothing, "", loKey.Value)
    End Function

    ''' <summary>
    ''' Every key of the section whose stored name starts with pcName, as stored name to value.
    ''' </summary>
    Public Function GetKeyValues(pcSection As String, pcName As String) As Dictionary(Of String, String)
        Dim loSection As R_IniSection = GetSection(pcSection)
        If loSection Is Nothing Then Return New Dictionary(Of String, String)
        Return loSection.Keys.Where(Function(poKey) poKey.Name.StartsWith(pcName, StringComparison.OrdinalIgnoreCase)) _
                             .ToDictionary(Function(poKey) poKey.Name, Function(poKey) poKey.Value)
    End Function
#End Region
End Class
