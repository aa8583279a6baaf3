' Stands in for the maker's common library R_Common, which no registry serves: an exception that
' gathers numbered errors, each with its details.

Public Class R_ErrorDetail
    Public Property ErrNo As String
    Public Property ErrDescp As String

    Public Sub New(pcErrNo As String, pcErrDescp As String)
        ErrNo = pcErrNo
        ErrDescp = pcErrDescp
    End Sub
End Class

Public Class R_Error
    Inherits R_ErrorDetail

    Public ReadOnly Property ErrorDetails As New List(Of R_ErrorDetail)

    Public Sub New(pcErrNo As String, pcErrDescp As String)
        MyBase.New(pcErrNo, pcErrDescp)
    End Sub
End Class

Public Class R_Exception
    Inherits Exception

    Public ReadOnly Property ErrorList As New List(Of R_Error)

    Public Sub Add(poError As R_Error)
        ErrorList.Add(poError)
    End Sub

    ''' <summary>
    ''' An R_Exception's errors are taken over; any other exception becomes an error with its message.
    ''' </summary>
    Public Sub Add(poException As Exception)
        Dim loException As R_Exception = TryCast(poException, R_Exception)
        If loException IsNot Nothing Then
            ErrorList.AddRange(loException.ErrorList)
        Else
            ErrorList.Add(New R_Error("N/A", poException.Message))
        End If
    End Sub

    Public Sub ThrowExceptionIfErrors()
        If ErrorList.Count > 0 Then Throw Me
    End Sub

    ''' <summary>
    ''' Each error's number and description, then those of its details, a line each.
    ''' </summary>
    Public Overrides ReadOnly Property Message As String
        Get
            Dim loLines As New List(Of String)
            For Each loError As R_Error In ErrorList
                loLines.Add(loError.ErrNo & " - " & loError.ErrDescp)
                loLines.AddRange(loError.ErrorDetails.Select(Function(poDetail) "  " & poDetail.ErrNo & " - " & poDetail.ErrDescp))
            Next
            Return String.Join(Environment.NewLine, loLines)
        End Get
    End Property
End Class
