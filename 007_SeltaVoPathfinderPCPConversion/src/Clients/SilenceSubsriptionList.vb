' Builds and compares sets of silence-subscription keys for one router. GetSilenceListFromMessage
' turns a PCP message's comma-separated "row_column" pairs into keys of the form "router_row_0" or
' "router_0_column". CompareSilenceLists then diffs the currently held list against a newly built
' one, so a caller knows which keys to subscribe, unsubscribe or keep.
Namespace Clients

    Public Class SilenceSubsriptionList
        Inherits List(Of String)

        ''' <summary>
        ''' Result of a diff; each list starts empty and holds no duplicates.
        ''' </summary>
        Public NotInheritable Class CompareResults

            Public Property SubscribeTo As SilenceSubsriptionList = New SilenceSubsriptionList

            Public Property UnsubscribeFrom As SilenceSubsriptionList = New SilenceSubsriptionList

            Public Property NoChange As SilenceSubsriptionList = New SilenceSubsriptionList

        End Class

        Public Shared Function GetSilenceListFromMessage(message As PcpCommand) As SilenceSubsriptionList
            Dim returnValue As SilenceSubsriptionList = New SilenceSubsriptionList
            Dim rInt As Integer = 0
            Dim colInt As Integer = 0
            ' An empty or null Data field yields an empty list.
            If Not String.IsNullOrEmpty(message.Data) Then
                For Each mappingPair As String In message.Data.Split(","c)
                    Dim parts() As String = mappingPair.Split("_"c)
                    ' Pairs without exactly one underscore are skipped, and a zero or non-numeric
                    ' side adds no key. With RouterId 3 and Data "2_5,0_7", the keys are "3_2_0",
                    ' "3_0_5" and "3_0_7".
                    If parts.Count = 2 Then
                        If Integer.TryParse(parts(0), rInt) AndAlso rInt > 0 Then
                            returnValue.Add(String.Format("{0}_{1}_0", message.RouterId, rInt.ToString))
                        End If
                        If Integer.TryParse(parts(1), colInt) AndAlso colInt > 0 Then
                            returnValue.Add(String.Format("{0}_0_{1}", message.RouterId, colInt.ToString))
                        End If
                    End If
                Next
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Keys are matched with the list's default case-sensitive string equality.
        ''' </summary>
        Public Shared Function CompareSilenceLists(oldList As SilenceSubsriptionList,
                                                   newList As SilenceSubsriptionList) As CompareResults
            Dim returnValue As CompareResults = New CompareResults
            ' An old key that is still present goes to NoChange, and a key that has gone goes to
            ' UnsubscribeFrom.
            For Each indexValue As String In oldList
                If newList.Contains(indexValue) Then
                    If Not (returnValue.NoChange.Contains(indexValue)) Then
                        returnValue.NoChange.Add(indexValue)
                    End If
                Else
                    If Not (returnValue.UnsubscribeFrom.Contains(indexValue)) Then
                        returnValue.UnsubscribeFrom.Add(indexValue)
                    End If
                End If
            Next
            ' Only keys that are new relative to the old list go to SubscribeTo.
            For Each indexValue As String In newList
                If Not (oldList.Contains(indexValue)) AndAlso
                   Not (returnValue.SubscribeTo.Contains(indexValue)) Then
                    returnValue.SubscribeTo.Add(indexValue)
                End If
            Next
            Return returnValue
        End Function

    End Class

End Namespace
