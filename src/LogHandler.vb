''' <summary>
''' The project's own logging helper: writes to the log4net logger of the given type.
''' </summary>
Public Class LogHandler

    Public Shared Sub LogDebug(type As Type, message As String, Optional ex As Exception = Nothing)
        log4net.LogManager.GetLogger(type).Debug(message, ex)
    End Sub

    Public Shared Sub LogInfo(type As Type, message As String, Optional ex As Exception = Nothing)
        log4net.LogManager.GetLogger(type).Info(message, ex)
    End Sub

    Public Shared Sub LogWarn(type As Type, message As String, Optional ex As Exception = Nothing)
        log4net.LogManager.GetLogger(type).Warn(message, ex)
    End Sub

    Public Shared Sub LogError(type As Type, message As String, Optional ex As Exception = Nothing)
        log4net.LogManager.GetLogger(type).Error(message, ex)
    End Sub

    ''' <summary>No user interface runs here: the error is logged like LogError.</summary>
    Public Shared Sub ShowError(type As Type, message As String, Optional ex As Exception = Nothing)
        LogError(type, message, ex)
    End Sub

End Class
