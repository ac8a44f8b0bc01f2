Imports System.Runtime.CompilerServices

''' <summary>
''' Bit access on a byte, bit 0 the lowest: the multicast GPIO wire format keeps the pin state and
''' the pulse multiplier in bits 6 and 7 of a GPO byte.
''' </summary>
Public Module ByteExtensions
    ''' <summary>1 when the bit is set, else 0.</summary>
    <Extension()>
    Public Function GetBit(ByVal source As Byte, ByVal index As Integer) As Integer
        Return (source >> index) And 1
    End Function

    ''' <summary>A copy of source with the bit set (True or non-zero) or cleared (False or 0).</summary>
    <Extension()>
    Public Function SetBit(ByVal source As Byte, ByVal index As Integer, ByVal value As Boolean) As Byte
        If value Then
            Return CByte(source Or (1 << index))
        End If
        Return CByte(source And Not (1 << index) And &HFF)
    End Function
End Module
