Imports System.Globalization
Imports SeltaVo.Pathfinder.Sap2

Public Module DateTimeOffsetExtensions
    ''' <summary>
    ''' Converts a DateTimeOffset to a string compliant with the sap DateTime type.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToSapDateTimeString(target As DateTimeOffset) As String
        Return target.ToString(SapMessage.DATETIMEOFFSET_FORMAT, CultureInfo.InvariantCulture)
    End Function

    Public Function ChangeToCurrentUtcOffset(sourceTime As DateTimeOffset) As DateTimeOffset
        'Caller wants to translate to the equivalent string and time in the *Current* UTC offset.
        'we accomplish that by writing it to a string
        'then parsing it back into another variable that will assume it to be of the current UTC offset.
        Dim output As DateTimeOffset

        ' The offset is dropped: 10:00 at +02:00 becomes 10:00 at the machine's local offset, a
        ' different instant. Ticks below a millisecond are lost.
        If Not DateTimeOffset.TryParseExact(sourceTime.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture), "yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture, DateTimeStyles.None, output) Then
            ' If parsing fails the original value is returned with its offset unchanged.
            output = sourceTime
        End If

        Return output
    End Function
End Module
