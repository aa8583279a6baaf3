Imports R_Common

Public Class PelteTroLogger
    ''' <summary>
    ''' One logger for the whole process, created once by the shared constructor and handed out
    ''' through Log.
    ''' </summary>
    Private Shared loLogger As R_LoggerBase

    Shared Sub New()
        loLogger = New R_LoggerBase(GetType(PelteTroLogger))
    End Sub

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Log As R_LoggerBase
        Get
            Return loLogger
        End Get
    End Property
End Class
