' Connects to a SAP server, records which root objects it serves, and republishes each received
' message with an absolute object path. The path is made absolute by folding the server's endpoint
' into the root object's id. BackgroundConnectAndSync must run first: until its callback sees a
' connected client, m_ParseIncoming stays False and received text is ignored. Once connected, it
' turns parsing on and asks for the root listing. From then on, each StringRx chunk is split into
' messages, roots are recorded in ProxiedRootObjects, and messages with a path are raised through
' SapMessageRx.
Imports System.Net

Namespace Sap2

    '''<summary>Maintains the root objects</summary>
    Public Class SapRootObjectProxy


        Private WithEvents m_Client As SapClient
        ''' <summary>
        ''' Holds each root full name once, in first-seen order; the property returns this same
        ''' list, so callers see later additions.
        ''' </summary>
        Private m_ProxiedRootObjects As List(Of String)

        ''' <summary>
        ''' The same field is handed to every ParseMultiple call, so each call works with the
        ''' parser's leftover state from the previous chunks.
        ''' </summary>
        Private m_LeftOverInput As Lwcp.ParsingLeftover

        Private m_ParseIncoming As Boolean

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapRootObjectProxy).FullName)

        Public ReadOnly Property ProxiedRootObjects As List(Of String)
            Get
                Return m_ProxiedRootObjects
            End Get
        End Property

        Public Event SapMessageRx As Lwcp.MessageReceivedEventHandler

        Private Sub OnSapMessageRx(e As Lwcp.IMessageReceivedEventArgs)
            ' The args must actually be MessageReceivedEventArgs(Of SapMessage); any other
            ' implementation throws InvalidCastException at this cast.
            OnSapMessageRx(CType(e, Lwcp.MessageReceivedEventArgs(Of SapMessage)))
        End Sub


        Private Sub OnSapMessageRx(e As Lwcp.MessageReceivedEventArgs(Of SapMessage))
            RaiseEvent SapMessageRx(Me, e)
        End Sub


        Public Sub New(ipAddress As System.Net.IPAddress, Optional port As Integer = 9600)
            m_Client = New SapClient(ipAddress, port, Nothing)
            m_ProxiedRootObjects = New List(Of String)()
            ' Parsing starts off, so text that arrives before the connect callback has finished is
            ' ignored.
            m_ParseIncoming = False
        End Sub

        Private Sub m_Client_StringRx(sender As Object, e As TimestampedStringEventArgs) Handles m_Client.StringRx
            If m_ParseIncoming Then
                Dim OriginalInput As String = e.String
                Dim SapMessages As List(Of Sap2.SapMessage) = Sap2.SapMessage.ParseMultiple(e.String, m_LeftOverInput)

                For Each SapMsg As Sap2.SapMessage In SapMessages
                    'Determine if the root objects need to be registered.
                    Dim ObjectPathList = SapMsg.GetEnumeratedObjectPath(False)
                    ' Only a message whose non-absolute path has exactly one element names a root.
                    ' That name is lowercased and paired with the remote endpoint URI as its id,
                    ' so a root is recorded once per server regardless of case.
                    If ObjectPathList.Count = 1 Then
                        Dim Fullname = Lwcp.LwcpMessageObjectFullName.Parse(ObjectPathList.Item(0))
                        Dim RootObjectName As String = Fullname.Name.ToLower()
                        Dim SapMsgObj As New Lwcp.LwcpMessageObject()
                        SapMsgObj.Name = RootObjectName
                        SapMsgObj.Id = m_Client.GetRemoteEndpointUri().ToString()
                        If Not m_ProxiedRootObjects.Contains(SapMsgObj.FullName.ToString()) Then
                            m_ProxiedRootObjects.Add(SapMsgObj.FullName.ToString())
                        End If
                    End If
                Next

                For Each SapMsg As Sap2.SapMessage In SapMessages
                    'Make all object paths absolute.
                    If Not String.IsNullOrEmpty(SapMsg.ObjectPath) Then
                        Dim ObjectPathStringList As IList(Of String) = SapMsg.GetEnumeratedObjectPath(True)
                        Dim rootObjPath = ObjectPathStringList.First()
                        Dim absRootObjPath As Lwcp.LwcpMessageObjectFullName = Lwcp.LwcpMessageObjectFullName.Parse(rootObjPath)
                        ' The root's own id becomes the leading path segment of the endpoint URI,
                        ' and that URI then replaces the root element's id while its name is kept.
                        Dim uriBuilder As New System.UriBuilder(m_Client.GetRemoteEndpointUri())

                        'Insert the root object ID task into the path of root object path.
                        uriBuilder.Path = String.Format("/{0}/{1}", absRootObjPath.Id, uriBuilder.Path)
                        ObjectPathStringList(0) = New Lwcp.LwcpMessageObjectFullName(absRootObjPath.Name, uriBuilder.ToString()).ToString()

                        Dim absMsg = SapMsg.ShallowCopy()
                        ' The elements are joined by plain concatenation in order, and the result
                        ' is set on the copy from ShallowCopy, which is what listeners receive.
                        absMsg.ObjectPath = ObjectPathStringList.Aggregate(Function(first As String, second As String) first & second)

                        OnSapMessageRx(New Lwcp.MessageReceivedEventArgs(Of SapMessage)(absMsg, Nothing))
                    End If
                Next
            End If
        End Sub

        Public Sub BackgroundConnectAndSync()
            m_Client.BeginConnect(Sub(asyncResult As IAsyncResult)
                                      ' AsyncState is the client passed as the last BeginConnect
                                      ' argument.
                                      With CType(asyncResult.AsyncState, SapClient)
                                          Try
                                              .EndConnect(asyncResult)
                                          Catch ex As Exception
                                              ' A failed connect is logged and leaves parsing off;
                                              ' nothing here retries.
                                              sm_Logger.Error("Connect failed: " & ex.Message)
                                              Return
                                          End Try

                                          If m_Client.Connected Then
                                              ' Parsing is switched on before Get_Root is sent, so
                                              ' the reply to that request is not ignored.
                                              Me.m_ParseIncoming = True

                                              'Begin Requesting Information for the Proxy purposes.
                                              m_Client.Submit_Message(SapMessage.CommonMessages.Get_Root)
                                          End If
                                      End With
                                  End Sub, m_Client)
        End Sub

        Public Sub Submit_Message(sapMessage As SapMessage)
            ' When the client is not connected, the message is dropped without raising an error.
            If m_Client.Connected Then
                m_Client.Submit_Message(sapMessage)
            End If
        End Sub

        Public Sub Disconnect()
            m_Client.Disconnect()
        End Sub

    End Class

End Namespace
