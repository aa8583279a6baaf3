Imports System.Threading
Imports R_Common

''' <summary>
''' Error codes for the download class, plus a helper that turns a code into an R_Error with a
''' localized message.
''' </summary>
Public Class R_ExternalException
    Public Const EDC001 = "EDC001" 'InfoFileName didefinisikan sebagai string kosong
    Public Const EDC002 = "EDC002" 'RemoteUrl didefinisikan sebagai string kosong
    Public Const EDC003 = "EDC003" 'File "Version.ini" tidak ditemukan
    Public Const EDC004 = "EDC004" 'Format Datetime "yyyyMMdd HH:mm:ss" untuk %1%
    Public Const EDC005 = "EDC005" 'File untuk [MAIN_ASSEMBLY] tidak ada
    Public Const EDC006 = "EDC006" 'Seksi untuk %1% tidak ada
    Public Const EDC007 = "EDC007" 'File untuk %1% tidak ada
    Public Const EDC008 = "EDC008" 'File untuk %1% tidak ada

    ''' <summary>
    ''' The code is lowercased for the lookup and kept that way in the result; the message comes
    ''' from this type's resources in the current UI culture, or N/A. Prefix and suffix are trimmed
    ''' and joined with single spaces, so without a prefix the text starts with a space, e.g. "
    ''' &lt;message&gt; [MAIN_ASSEMBLY]".
    ''' </summary>
    Friend Shared Function R_GetClassError(ByVal pcClassErrNo As String, Optional ByVal pcClassErrDtNo As String = "", Optional ByVal pcPrefix As String = "", Optional ByVal pcSufix As String = "") As R_Error
        Dim loRtn As R_Error
        Dim lcErrNo As String
        Dim lcErrDescp As String

        Dim lcComponentID As String = "PelteTro"
        Try
            lcErrNo = pcClassErrNo.ToLower()
            lcErrDescp = R_Utility.R_GetMessage(GetType(R_ExternalException), lcErrNo, System.Threading.Thread.CurrentThread.CurrentUICulture, lcComponentID)
            If String.IsNullOrEmpty(lcErrDescp) Then
                lcErrDescp = "N/A"
            End If
            lcErrDescp = pcPrefix.Trim() & " " & lcErrDescp & " " & pcSufix.Trim()
            loRtn = New R_Error(lcErrNo, lcErrDescp)

            ' An optional detail code is resolved the same way and added as an R_ErrorDetail.
            If Not String.IsNullOrEmpty(pcClassErrDtNo) Then
                lcErrNo = pcClassErrDtNo.ToLower()
                lcErrDescp = R_Utility.R_GetMessage(GetType(R_ExternalException), lcErrNo, System.Threading.Thread.CurrentThread.CurrentUICulture, lcComponentID)
                If String.IsNullOrEmpty(lcErrDescp) Then
                    lcErrDescp = "N/A"
                End If
                loRtn.ErrorDetails.Add(New R_ErrorDetail(lcErrNo, lcErrDescp))
            End If
        Catch ex As Exception
            ' Any failure, such as a Nothing prefix or suffix, still yields an error, keeping the
            ' code as passed.
            lcErrDescp = "Exception Error: " & ex.Message
            loRtn = New R_Error(pcClassErrNo, lcErrDescp)
        End Try

        Return loRtn
    End Function

End Class
