' Stands in for the maker's common library R_Common, which no registry serves: a logger that hands
' on to log4net's logger for a type.

Public Class R_LoggerBase
    Private ReadOnly _Logger As log4net.ILog

    Public Sub New(poType As Type)
        _Logger = log4net.LogManager.GetLogger(poType)
    End Sub

    Public Sub Debug(pcMessage As String)
        _Logger.Debug(pcMessage)
    End Sub

    Public Sub Info(pcMessage As String)
        _Logger.Info(pcMessage)
    End Sub

    Public Sub [Error](pcMessage As String)
        _Logger.Error(pcMessage)
    End Sub
End Class
