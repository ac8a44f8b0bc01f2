Imports System.Collections.Concurrent
Imports SeltaVo.Pathfinder.Sap2


Namespace Clustering
    ''' <summary>
    ''' Tracks whether each internal cross-check transaction has been answered. The set of ids is
    ''' fixed in the constructor, and completion is judged only over that set.
    ''' </summary>
    Public Class InternalCrossCheck

        ''' <summary>
        ''' Collection of InternalCrossCheckItems that identifies if the InternalCrossChecks have completed.
        ''' </summary>
        ''' <remarks></remarks>
        Private m_CrossCheckComplete As Boolean
        Private cm_InternalCrossChecks As ConcurrentDictionary(Of String, InternalCrossCheckItem)

        Public ReadOnly Property InternalCrossChecks As ConcurrentDictionary(Of String, InternalCrossCheckItem)
            Get
                Return cm_InternalCrossChecks
            End Get
        End Property


        ''' <summary>
        ''' Evaluates the crosscheck ids responses and decides if complete.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CrossCheckComplete As Boolean
            Get
                ' Complete only when every tracked item has Responded set. With no items this
                ' returns True.
                For Each cci In cm_InternalCrossChecks.Values

                    If cci.Responded = False Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property


        ''' <summary>
        ''' Check if Internal Crosscheck complete.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event CrossCheckIsComplete As EventHandler(Of EventArgs)
        Private Sub OnCrossCheckIsComplete()
            RaiseEvent CrossCheckIsComplete(Me, New EventArgs())
        End Sub


        ''' <summary>
        ''' Primary constructor - identifies default list of internal crosscheck transaction ids.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            cm_InternalCrossChecks = New ConcurrentDictionary(Of String, InternalCrossCheckItem)

            ' Each key equals the item's TransactionId, so an incoming Trxi value finds its item
            ' by key lookup.
            cm_InternalCrossChecks.TryAdd("20151231", New InternalCrossCheckItem("MemorySlots#0", "20151231"))
            cm_InternalCrossChecks.TryAdd("20170418", New InternalCrossCheckItem("LegacyPanels#0", "20170418"))
            cm_InternalCrossChecks.TryAdd("20170824", New InternalCrossCheckItem("Timers#0", "20170824"))
        End Sub

        ''' <summary>
        ''' Sets all internal crosscheck responses to false.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ClearResponses()
            ' Only the Responded flags are reset. SubversionDateTime values keep whatever was last
            ' stored.
            For Each cci As InternalCrossCheckItem In cm_InternalCrossChecks.Values
                cci.Responded = False
            Next
        End Sub


        ''' <summary>
        ''' Checks if an incoming cross check transaction is a part of the InternalCrossCheckItems.
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsCrossCheckId(id As String) As Boolean
            Return cm_InternalCrossChecks.ContainsKey(id)
        End Function


        ''' <summary>
        ''' Process SCADES responses from NODES for InternalCrossCheckIds and sets their Responded value to True.
        ''' </summary>
        ''' <param name="message"></param>
        ''' <remarks></remarks>
        Public Sub ProcessCrossCheckIdMessage(message As SapMessage)
            Dim localTimeStamp As DateTimeOffset

            Dim crosscheck As InternalCrossCheckItem = Nothing
            Dim timeStamp As SapMessageProperty = Nothing

            ' Messages without a transaction id are ignored. Of the rest, only those flagged Done
            ' count as a response.
            Select Case message.SystemItem_Trxi
                Case String.Empty

                Case Else
                    If message.SystemItem_Done Then
                        'if internal crosscheckids are incomplete AND message results in completed The do event.
                        Dim wasInternalCheckComplete As Boolean = Me.CrossCheckComplete

                        If cm_InternalCrossChecks.TryGetValue(message.SystemItem_Trxi, crosscheck) Then
                            ' Responded is set even when the object path differs. Only the
                            ' timestamp update requires a matching path.
                            crosscheck.Responded = True

                            If String.Equals(message.ObjectPath, crosscheck.CrossCheckPath, StringComparison.OrdinalIgnoreCase) Then

                                'Get the current On Disk TimeStamp for comparison just incase ... (Should Not take longer than the validated start time...)
                                If message.TryGetProperty(SapObject.sm_SubVersion_PropertyName, timeStamp) AndAlso
                                        SapMessage.TryParseDateTime(timeStamp.Value, True, False, localTimeStamp) Then
                                    ' Overwritten only when the property exists and parses.
                                    ' Otherwise the earlier value, initially MinValue, stays.
                                    crosscheck.SubversionDateTime = localTimeStamp
                                End If
                            End If
                        End If

                        ' Comparing with the state read before this message means the event is
                        ' raised on the change to complete, not again for repeated responses
                        ' afterwards.
                        If Not wasInternalCheckComplete Then
                            If Me.CrossCheckComplete Then
                                OnCrossCheckIsComplete()
                            End If
                        End If

                    End If

            End Select

        End Sub

        ''' <summary>
        '''    This should be called on the remote Axia while the cluster is turning on to check if they are already ahead of the nodes on their timers, etc.
        ''' </summary>
        ''' <remarks></remarks>
        Public Function GetCrossCheckMessages(isLocal As Boolean, ByRef localItems As ConcurrentDictionary(Of String, InternalCrossCheckItem)) As List(Of SapMessage)

            'For each message to send
            Dim crossCheckMessages As New List(Of SapMessage)

            Dim sapSystemItem As SapMessageSystemItem
            Dim localCrossCheck As InternalCrossCheckItem = Nothing
            For Each cci As InternalCrossCheckItem In cm_InternalCrossChecks.Values

                ' Each request is a Get on the item's path, tagged with its transaction id so the
                ' reply can be matched by ProcessCrossCheckIdMessage.
                Dim msg As New SapMessage(SapMessage.Operations.Get, cci.CrossCheckPath)
                msg.SystemItem_Done = True
                msg.SystemItem_Trxi = cci.TransactionId

                ' For the local node every item is requested in full. For a remote node, an item
                ' found in localItems is requested only for changes after that entry's timestamp.
                ' An item not found there is marked as answered at once, though its message is
                ' still returned.
                If Not isLocal Then
                    If localItems IsNot Nothing AndAlso localItems.TryGetValue(cci.TransactionId, localCrossCheck) Then
                        msg.SystemItem_MaxDepth = -1
                        ' A local item whose timestamp was never set still holds
                        ' DateTimeOffset.MinValue, and that is the value sent in the filter.
                        sapSystemItem = New SapMessageSystemItem(SapMessageSystemItem.Types.LastUpdate, localCrossCheck.SubversionDateTime.ToSapDateTimeString, ">")
                        'Only get the updated ones...
                        msg.SystemItemList.Add(sapSystemItem)
                    Else

                        'This has a value that is not updated, so therefore does not need to crosscheck these...
                        cci.Responded = True

                        ' Completion can be reached here rather than in ProcessCrossCheckIdMessage
                        ' when the other items are already answered.
                        If Me.CrossCheckComplete Then
                            OnCrossCheckIsComplete()
                        End If
                    End If
                End If

                crossCheckMessages.Add(msg)
            Next

            Return crossCheckMessages
        End Function
    End Class

    ''' <summary>
    ''' One tracked transaction. It starts with SubversionDateTime at MinValue and Responded False
    ''' until a Done reply arrives.
    ''' </summary>
    Public Class InternalCrossCheckItem

        Public Property CrossCheckPath As String

        Public Property TransactionId As String

        Public Property SubversionDateTime As DateTimeOffset

        Public Property Responded As Boolean


        Public Sub New(crossCheckPath As String, transactionId As String)
            Me.CrossCheckPath = crossCheckPath
            Me.TransactionId = transactionId
            Me.SubversionDateTime = DateTimeOffset.MinValue
            Me.Responded = False
        End Sub
    End Class
End Namespace
