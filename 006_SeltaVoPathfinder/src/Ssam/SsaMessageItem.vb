' Builds SsaMessageItem instances for the four array tags in SsaMessage.MessageTypes: identifiers
' and auxiliary data as eight-byte QWord items, and the message class as a one-byte item.
Imports SeltaVo.Pathfinder.Net.Rudp
Namespace Ssam
Public Class SsaMessageItem
    Inherits CMessage2.CMessage2Item
    Enum MessageClassValue As Byte
        Command = &H1
        Response = &H2
    End Enum
    Shared Function GetMessageIdentifer(ByVal data As UInt64) As SsaMessageItem
        Return GetSsaMessageItem(SsaMessage.MessageTypes.CMSG_MSGI, data)
    End Function
    Shared Function GetReferenceIdentifer(ByVal data As UInt64) As SsaMessageItem
        Return GetSsaMessageItem(SsaMessage.MessageTypes.CMSG_REFI, data)
    End Function
    Shared Function GetMessageClass(ByVal value As MessageClassValue) As SsaMessageItem
        ' CByte selects the Byte overload, so this item carries one byte.
        Return GetSsaMessageItem(SsaMessage.MessageTypes.CMSG_CLS, CByte(value))
    End Function
    Shared Function GetAuxiliaryData(ByVal data As UInt64) As SsaMessageItem
        Return GetSsaMessageItem(SsaMessage.MessageTypes.CMSG_AUX, data)
    End Function
    ''' <summary>
    ''' On a little-endian host, Data holds the value with its most significant byte first. For 1,
    ''' GetBytes gives 01 00 00 00 00 00 00 00, and Data becomes 00 00 00 00 00 00 00 01.
    ''' </summary>
    Shared Function GetSsaMessageItem(ByVal tag As Byte(), ByVal data As UInt64) As SsaMessageItem
        Dim byt(7) As Byte
        GetSsaMessageItem = New SsaMessageItem With {.ItemTag = tag, .DataType = CMessage2.ItemDataTypes.QWord}
        byt = BitConverter.GetBytes(data)
        GetSsaMessageItem.Data = {byt(7), byt(6), byt(5), byt(4), byt(3), byt(2), byt(1), byt(0)}
    End Function
    Shared Function GetSsaMessageItem(ByVal tag As Byte(), ByVal data As Byte) As SsaMessageItem
        Return New SsaMessageItem With {.ItemTag = tag, .DataType = CMessage2.ItemDataTypes.[Byte], .Data = {data}}

    End Function


End Class
End Namespace
