Imports System.Net
Imports System.Text

Namespace Net.Rudp.CMessage2
Public Class CMessage2
    Implements ICMessage2

    Private m_Source As Byte()

    '''<summary>CMessage2 payload version (do not edit this).</summary>
    Public Property PayloadVersion As Byte Implements ICMessage2.PayloadVersion
    '''<summary>RUDP processing layer (set to 3).</summary>
    Public Property RudpLayer As Byte Implements ICMessage2.RudpLayer
    '''<summary>C-Message tag.</summary>
    '''<remarks>Always prefer an overload of FindDataItem(), over direct searching in the Items collection.  CMessage2 does not enforce Tag uniqueness.</remarks>
    Public Property MessageTag As Byte() Implements ICMessage2.MessageTag

        Get
            Return m_MessageTag
        End Get

        Set(value As Byte())

            If value.Length >= 4 Then
                m_MessageTag = value.Take(4).ToArray()
            Else

                For i As Integer = 0 To 3

                    If i < value.Length Then
                        m_MessageTag(i) = value(i)
                    Else
                        m_MessageTag(i) = 0
                    End If

                Next

            End If

        End Set

    End Property
    Private m_MessageTag As Byte() = New Byte(3) {}
    '''<summary>Whether this CMessage2 uses double capacity.</summary>
    Public ReadOnly Property DoubleCapacity As Boolean Implements ICMessage2.DoubleCapacity
        Get
            Return m_DoubleCapacity
        End Get
    End Property
    Private m_DoubleCapacity As Boolean = False
    '''<summary>The sequence of Items in this CMessage2.</summary>
    Public Property Items As List(Of ICMessage2Item) Implements ICMessage2.Items
    '''<summary>Default constructor, initializes defaults.</summary>
    Sub New()

        PayloadVersion = 2
        RudpLayer = 3
        Me.MessageTag = New Byte(3) {0, 0, 0, 0}
        Items = New List(Of ICMessage2Item)

    End Sub
    '''<summary>Serializes to ready to transmit bytestream in the CMessage2RUDP Version 3 format.</summary>
    Public Overloads Function ToBytes() As Byte() Implements ICMessage2.ToBytes
        Return ToBytes(Me, False)
    End Function
    '''<summary>Returns a human-readable string representation of the CMessage2 (primarily for debugging).</summary>
    Public Overloads Function ToReadoutString() As String Implements ICMessage2.ToReadoutString
        Return ToReadoutString(Me)
    End Function
    '''<summary>Generates a CMessage2 from a wrapped payload.</summary>
    Public Overloads Function FromBytes(ByVal source As Byte()) As IRudpPayload Implements ICMessage2.FromBytes
        Return FromBytes(source, False)
    End Function

    '''<summary>Return the first item found matching the given string tag, or Nothing if no match.</summary>
    Public Overloads Function FindDataItem(tag As String) As ICMessage2Item Implements ICMessage2.FindDataItem
        Return FindDataItem(Me, tag)
    End Function

    '''<summary>Return the first item found matching the given byte array tag, or Nothing if no match.</summary>
    Public Overloads Function FindDataItem(tag As Byte()) As ICMessage2Item Implements ICMessage2.FindDataItem
        Return FindDataItem(Me, tag)
    End Function

    '''<summary>Static access of FindDataItem(tag)</summary>
    Public Overloads Shared Function FindDataItem(source As ICMessage2, tag As String) As ICMessage2Item

        Dim asciiEncoding As New UTF8Encoding
        Return FindDataItem(source, asciiEncoding.GetBytes(tag))

    End Function

    '''<summary>Static access of FindDataItem(tag)</summary>
    Public Overloads Shared Function FindDataItem(source As ICMessage2, tag As Byte()) As ICMessage2Item

        Dim foundItem As ICMessage2Item = Nothing

        For Each item In source.Items

            If item.ItemTag.SequenceEqual(tag) Then

                foundItem = item
                Exit For

            End If

        Next

        Return foundItem

    End Function

    '''<summary>Returns a human-readable string representation of the CMessage2 (primarily for debugging).</summary>
    Public Overloads Shared Function ToReadoutString(source As ICMessage2) As String

        Dim s As String = ""

        If source IsNot Nothing Then

            s = s & [String].Concat("CMessage2 ", ControlChars.CrLf)
            s = s & [String].Concat(" Tag: .... ", [String].Format("{0:X2} {1:X2} {2:X2} {3:X2} ", source.MessageTag(0), source.MessageTag(1), source.MessageTag(2), source.MessageTag(3)), ControlChars.CrLf, [String].Format("  Ascii: . {0}", System.Text.Encoding.ASCII.GetString(source.MessageTag)), ControlChars.CrLf)
            s = s & [String].Concat(" Items: .. ", ControlChars.CrLf)

            Dim item As CMessage2Item
            Dim sItem As String
            Dim lines As String()

            For Each item In source.Items

                sItem = item.ToReadoutString()

                lines = sItem.Split(New String() {ControlChars.CrLf}, StringSplitOptions.None)

                For Each line In lines

                    s = s & [String].Concat("  ", line, ControlChars.CrLf)

                Next

            Next

        Else
            Throw New ArgumentNullException("source")
        End If

        Return s

    End Function

    '''<summary>Generates a CMessage2 from a wrapped payload.</summary>
    Public Overloads Shared Function FromBytes(ByVal source As Byte(), Optional doubleCapacity As Boolean = False) As CMessage2
#Region "SortUp"
        Dim result As New CMessage2

        If source IsNot Nothing Then
            Dim position As Integer = 0
            Dim nextPosition As Integer = 4
            Dim localPosition As Integer = 0
            Dim itemCount As Int16 = 0
            Dim nextItemBytes As Byte() = New Byte() {}
            Dim nextItem As New CMessage2Item
            Dim end_nextItem As Integer = 0

            result.m_Source = source
            result.m_DoubleCapacity = doubleCapacity

            Do Until result.m_Source.Length < position + nextPosition

                ' set initial locations
                localPosition = nextPosition

                If position = 0 Then ' tag

                    Array.ConstrainedCopy(result.m_Source, position, result.MessageTag, 0, nextPosition)
                    nextPosition = 2

                ElseIf position = 4 Then ' count

                    itemCount = IPAddress.NetworkToHostOrder(BitConverter.ToInt16(result.m_Source, 4))
                    nextPosition = 5

                Else ' item

                    ' take what's left of the payload for analysis
                    end_nextItem = result.m_Source.Length - position
                    ReDim nextItemBytes(0 To end_nextItem - 1)
                    Array.ConstrainedCopy(result.m_Source, position, nextItemBytes, 0, end_nextItem)

                    nextItem = CMessage2Item.FromBytes(nextItemBytes, doubleCapacity)

                    localPosition = 5 + nextItem.Data.Length

                    If nextItem.DataType = ItemDataTypes.Nested _
                        OrElse nextItem.DataType = ItemDataTypes.String _
                        OrElse nextItem.DataType = ItemDataTypes.ByteArray _
                        OrElse nextItem.DataType = ItemDataTypes.WordArray _
                        OrElse nextItem.DataType = ItemDataTypes.DWordArray Then

                        localPosition += 2

                    End If

                    result.Items.Add(nextItem)

                End If

                position += localPosition

            Loop

        Else
            Throw New ArgumentNullException("source")
        End If

        Return result

#End Region
    End Function

    '''<summary>Serializes a human-readable CMessage2 to internal or I/O bytestream.</summary>
    Public Overloads Shared Function ToBytes(source As CMessage2, Optional doubleCapacity As Boolean = False) As Byte()
        Dim result As Byte() = New Byte(65535) {}

        If source IsNot Nothing Then

            Dim itemsSerialized As Int16 = 0

            Array.ConstrainedCopy(source.MessageTag, 0, result, 0, 4)

            Dim position As Integer = 6 ' serialization of source will start at Item data

            For Each sourceItem In source.Items

                Dim sourceItemData As Byte() = sourceItem.ToBytes
                Dim sourceItemLength As Integer = sourceItemData.Length

                If Not sourceItemLength = 0 Then

                    Array.ConstrainedCopy(sourceItemData, 0, result, position, sourceItemLength)
                    position += sourceItemLength
                    itemsSerialized += 1

                End If

            Next

            Dim countData As Byte() = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(itemsSerialized))

            Array.ConstrainedCopy(countData, 0, result, 4, 2)

            ReDim Preserve result(0 To position - 1)

        Else
            Throw New ArgumentNullException("source")
        End If

        Return result
    End Function

End Class
End Namespace
