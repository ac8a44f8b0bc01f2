' Blocks the calling thread until a connection's transmit delay has passed since its last
' transmission, logging each wait at trace level.
Imports SeltaVo.Extensions.System
Imports NLog

Friend Module IConnectionExtensions

    Public Sub Check_TransmitDelay(ByVal connection As IConnection)
        Dim transmitDelay As TimeSpan
        Dim isDelayed As Func(Of TimeSpan, DateTimeOffset, Boolean) = _
            Function(delay As TimeSpan, lastTransmit As DateTimeOffset) As Boolean
                Dim nextTransmit As DateTimeOffset
                ' If adding the delay overflows, for example with TimeSpan.MaxValue, the error is
                ' logged at debug level and nextTransmit keeps its default minimum value, which is
                ' in the past, so the wait ends.
                Try
                    nextTransmit = lastTransmit.Add(delay)
                Catch ex As Exception
                    LogManager.GetLogger(connection.GetType.FullName).Log(LogLevel.Debug, _
                                                                             "Check_TransmitDelay: Exception: {0}", ex.Message)
                End Try
                Return nextTransmit.CompareTo(DateTimeOffset.Now) > 0
            End Function
        transmitDelay = connection.TransmitDelay
        ' LastTransmitTime is read again on every pass, so a transmission made during the sleep
        ' extends the wait, and each sleep lasts the full delay, not the time remaining.
        Do While isDelayed(transmitDelay, connection.LastTransmitTime)
            LogManager.GetLogger(connection.GetType.FullName).Log(LogLevel.Trace, _
                                                                     "Delaying transmission to {0} for {1} milliseconds.", connection.GetRemoteEndpointUri, transmitDelay.TotalMilliseconds)
            System.Threading.Thread.Sleep(transmitDelay)
        Loop
    End Sub

End Module
