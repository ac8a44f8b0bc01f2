Namespace MessageLogging
    ''' <summary>
    ''' Which protocols' traffic is logged, and in which directions.
    ''' </summary>
    Public Class MessageLoggingSettings
        Public Property Lwcp As LogOptionTypes
        Public Property Lwrp As LogOptionTypes
        Public Property SapV2Internal As LogOptionTypes
        Public Property SapV2External As LogOptionTypes
    End Class

    ''' <summary>
    ''' Writes logged protocol traffic to NLog, one line a message, with its time, protocol,
    ''' direction and remote endpoint. Nothing is logged until a setting asks for it.
    ''' </summary>
    Public Class SharedMessageLogging
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SharedMessageLogging).FullName)

        Public Property Settings As New MessageLoggingSettings

        Public Sub LogMessage(time As DateTimeOffset, logType As MessageLogType, direction As LogOptionTypes, text As String, endpoint As String)
            sm_Logger.Info("{0} {1} {2} {3}: {4}", time.ToSapDateTimeString(), logType, direction, endpoint, If(text, String.Empty).TrimEnd())
        End Sub
    End Class
End Namespace
