' A concrete LWCP message holding an operation verb, an object path, the requested property names
' and optional system items. The constructors fill these fields, and Parse and ParseMultiple
' produce this type from text through the generic base parser. Operations supplies the verb
' strings, and CommonMessages supplies a ready-made SUPV state query.
Imports SeltaVo.Ralbeto.Extensions

Namespace Lwcp
    Public Class LwcpMessage
        Inherits LwcpMessageBase

        Protected m_SystemItemList As IList(Of ILwcpMessageSystemItem)
        Protected m_PropertyList As IList(Of String)

        Public Overrides ReadOnly Property SystemItemList As System.Collections.Generic.IList(Of ILwcpMessageSystemItem)
            Get
                Return m_SystemItemList
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyList As System.Collections.Generic.IList(Of String)
            Get
                Return m_PropertyList
            End Get
        End Property

        Public Sub New()
            m_SystemItemList = New List(Of ILwcpMessageSystemItem)
            m_PropertyList = New List(Of String)
        End Sub

        ''' <summary>
        ''' The property list is stored as given rather than copied, so later changes made by the
        ''' caller appear in the message. A Nothing system list keeps the empty list created by the
        ''' parameterless constructor.
        ''' </summary>
        Public Sub New(ByVal operation As String, ByVal objectPath As String, ByVal propertyList As IList(Of String), Optional ByVal systemItemList As IList(Of ILwcpMessageSystemItem) = Nothing)
            Me.New()
            Me.Operation = operation
            Me.ObjectPath = objectPath
            m_PropertyList = propertyList
            If systemItemList IsNot Nothing Then
                m_SystemItemList = systemItemList
            End If
        End Sub

        ''' <summary>
        ''' This overload copies both arrays into new lists, so the message shares no storage with
        ''' the caller's arrays.
        ''' </summary>
        Public Sub New(ByVal operation As String, ByVal objectPath As String, ByVal propertyList() As String, Optional ByVal systemItemList() As ILwcpMessageSystemItem = Nothing)
            Me.New()
            Me.Operation = operation
            Me.ObjectPath = objectPath
            m_PropertyList = propertyList.ToList
            If systemItemList IsNot Nothing Then
                m_SystemItemList = systemItemList.ToList
            End If
        End Sub

        Public Shared Shadows Function Parse(ByVal message As String) As LwcpMessage
            Return LwcpMessageBase.Parse(Of LwcpMessage)(message)
        End Function

        ''' <summary>
        ''' leftOver is passed by reference straight through to the base parser, so whatever it sets
        ''' there reaches the caller.
        ''' </summary>
        Public Shared Shadows Function ParseMultiple(ByVal messages As String, Optional ByRef leftOver As ParsingLeftover = Nothing) As IList(Of LwcpMessage)
            Return LwcpMessageBase.ParseMultiple(Of LwcpMessage)(messages, leftOver)
        End Function

        Public Class Operations
            Public Shared Property Login As String = "LOGIN"
            Public Shared Property [Set] As String = "SET"
            Public Shared Property [Get] As String = "GET"
            Public Shared Property Indi As String = "INDI"
            Public Shared Property [Event] As String = "EVENT"
            Public Shared Property [Sub] As String = "SUB"
            Public Shared Property Unsub As String = "UNSUB"
            Public Shared Property Ack As String = "ACK"
        End Class

        Public Class CommonMessages
            ''' <summary>
            ''' A single shared instance serves every caller, so a change to its lists would affect
            ''' every later use of it.
            ''' </summary>
            Public Shared ReadOnly Get_Supv_State As LwcpMessage = New LwcpMessage(LwcpMessage.Operations.Get, "SUPV", New String() {"STATE"})
        End Class

    End Class
End Namespace
