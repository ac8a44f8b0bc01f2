' Describes a CMessage2 payload as a tagged list of typed items, where an item may nest another
' CMessage2, along with the byte codes for item data types.
Namespace Net.Rudp.CMessage2
    Public Interface ICMessage2
        Inherits IRudpPayload

        Property MessageTag As Byte()

        ReadOnly Property DoubleCapacity As Boolean
        Property Items As List(Of ICMessage2Item)

        ''' <summary>
        ''' The two overloads look up an item by its tag given as text or as raw bytes.
        ''' </summary>
        Function FindDataItem(tag As String) As ICMessage2Item

        Function FindDataItem(tag As Byte()) As ICMessage2Item

    End Interface

    Public Interface ICMessage2Item

        Property ItemTag As Byte()
        Property DataType As ItemDataTypes
        Property Data As Byte()

        ReadOnly Property DoubleCapacity As Boolean
        Property NestedCMessage2 As ICMessage2

        Function ToBytes() As Byte()
        ''' <summary>
        ''' ShallowCopy returns the item interface, so the copy can be used without a cast.
        ''' </summary>
        Function ShallowCopy() As Pathfinder.Net.Rudp.CMessage2.ICMessage2Item

    End Interface

    ''' <summary>
    ''' Type codes start at 1, so a zero byte matches no named member.
    ''' </summary>
    Public Enum ItemDataTypes As Byte
        DWord = CByte(1)
        [String] = CByte(2)
        ByteArray = CByte(3)
        WordArray = CByte(4)
        DWordArray = CByte(5)
        Nested = CByte(6)
        [Byte] = CByte(7)
        Word = CByte(8)
        QWord = CByte(9)
    End Enum
End Namespace
