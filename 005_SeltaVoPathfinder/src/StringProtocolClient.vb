''' <summary>
''' A byte protocol client whose traffic is text: received bytes are decoded and raised as
''' StringRx, then handed to ParseString; Submit_String encodes and queues.
''' </summary>
<Sap2.SapObject()>
Public MustInherit Class StringProtocolClient
    Inherits ByteProtocolClient
    Implements IStringProtocolClient

    Protected m_Encoding As System.Text.Encoding = System.Text.Encoding.ASCII

    Public Sub New(Optional connection As IConnection = Nothing)
        MyBase.New(connection)
    End Sub

    Public Event StringRx As EventHandler(Of ReceivedStringEventArgs) Implements IStringProtocolClient.StringRx

    Public ReadOnly Property Encoding As System.Text.Encoding Implements IStringProtocolClient.Encoding
        Get
            Return m_Encoding
        End Get
    End Property

    Protected Overrides Sub ParseBytes(e As TimestampedBytesEventArgs)
        Dim received As New ReceivedStringEventArgs(m_Encoding.GetString(e.Bytes))
        RaiseEvent StringRx(Me, received)
        ParseString(received)
    End Sub

    Protected MustOverride Sub ParseString(e As ReceivedStringEventArgs)

    Public Overridable Sub Submit_String(stringToSend As String) Implements IStringProtocolClient.Submit_String
        Submit_Bytes(m_Encoding.GetBytes(stringToSend))
    End Sub

    ''' <summary>
    ''' Sends only when nothing is waiting in the queue; otherwise the string is dropped.
    ''' </summary>
    Public Sub Submit_String_If_Send_Buffer_Empty(stringToSend As String) Implements IStringProtocolClient.Submit_String_If_Send_Buffer_Empty
        Dim empty As Boolean = False
        If m_ThreadLocker.TryEnterReadLock(-1) Then
            empty = m_TransmissionQueue.Count = 0
            m_ThreadLocker.ExitReadLock()
        End If
        If empty Then Submit_String(stringToSend)
    End Sub

End Class
