Imports SeltaVo.Collections.Generic

Namespace Sap2
    ''' <summary>
    ''' Holds the system items of one message and keeps one shortcut property per known type. The
    ''' shortcuts are set and cleared as items are added and removed. Types are matched ordinally
    ''' and ignore case.
    ''' </summary>
    Public Class ListOfSystemItems
        Inherits ListThatRaisesChangeEvent(Of Lwcp.ILwcpMessageSystemItem)

        ''' <summary>
        ''' The logger is created once for the type and shared by every instance. It is named after
        ''' the full type name and is used only by the fallback scan in GetSystemItemByName.
        ''' </summary>
        Shared Sub New()
            sm_Logger = NLog.LogManager.GetLogger(GetType(ListOfSystemItems).FullName)
        End Sub

        Public Sub New()
            ' A fresh empty list is passed, so the loop in the other constructor adds nothing and
            ' a list built this way starts empty with every shortcut Nothing.
            Me.new(New List(Of Lwcp.ILwcpMessageSystemItem))
        End Sub

        ''' <summary>
        ''' Each item goes through Add, not the base constructor, so items in listData get the same
        ''' handling as later additions.
        ''' </summary>
        Public Sub New(listData As IList(Of Lwcp.ILwcpMessageSystemItem))
            ' The base list starts empty rather than from listData. Nothing in this class calls
            ' ProcessAddition or ProcessRemoval itself, so the shortcuts rely on the base list
            ' invoking those overrides when items are added or removed.
            MyBase.New

            ' All shortcuts start as Nothing, so any that are set afterwards come only from items
            ' in listData.
            Me.Ack = Nothing
            Me.Indi = Nothing
            Me.MaxDepth = Nothing
            Me.Trxi = Nothing
            Me.Trxid = Nothing
            Me.Txid = Nothing
            Me.Done = Nothing

            Me.PropAttribute = Nothing
            Me.ShowCluster = Nothing
            Me.ClusterChanges = Nothing
            Me.ClusterQuiet = Nothing
            Me.ClusterNoSync = Nothing
            Me.LastUpdate = Nothing
            Me.Unsorted = Nothing
            Me.ContainsProp = Nothing
            Me.ExcludeProps = Nothing
            Me.Operation = Nothing
            Me.IncludeMounts = Nothing
            Me.Json = Nothing

            ' Items enter in listData's order, so with duplicate types the last one becomes the
            ' shortcut. For example, given Ack items A then B, both stay in the list and Ack ends
            ' as B. A Nothing listData throws here.
            For Each item As Lwcp.ILwcpMessageSystemItem In listData
                Me.Add(item)
            Next
        End Sub

        ''' <summary>
        ''' These are plain auto-properties with public setters. Assigning one directly changes
        ''' neither the list nor any other shortcut, so the two can disagree afterwards.
        ''' </summary>
        Public Property Ack As Lwcp.ILwcpMessageSystemItem
        Public Property Indi As Lwcp.ILwcpMessageSystemItem
        Public Property MaxDepth As Lwcp.ILwcpMessageSystemItem
        Public Property Trxi As Lwcp.ILwcpMessageSystemItem
        Public Property Trxid As Lwcp.ILwcpMessageSystemItem
        Public Property Txid As Lwcp.ILwcpMessageSystemItem
        Public Property Done As Lwcp.ILwcpMessageSystemItem
        Public Property PropAttribute As Lwcp.ILwcpMessageSystemItem
        Public Property ShowCluster As Lwcp.ILwcpMessageSystemItem
        Public Property ClusterChanges As Lwcp.ILwcpMessageSystemItem
        Public Property ClusterQuiet As Lwcp.ILwcpMessageSystemItem
        Public Property ClusterNoSync As Lwcp.ILwcpMessageSystemItem
        Public Property LastUpdate As Lwcp.ILwcpMessageSystemItem
        Public Property Unsorted As Lwcp.ILwcpMessageSystemItem
        Public Property ContainsProp As Lwcp.ILwcpMessageSystemItem
        Public Property ExcludeProps As Lwcp.ILwcpMessageSystemItem
        Public Property Operation As Lwcp.ILwcpMessageSystemItem
        Public Property IncludeMounts As Lwcp.ILwcpMessageSystemItem
        Public Property Json As Lwcp.ILwcpMessageSystemItem

        ''' <summary>
        ''' A later item of the same type replaces the shortcut, but the earlier item stays in the
        ''' list. An item with an unknown or null Type is kept without a shortcut. A Nothing item
        ''' throws when Type is read.
        ''' </summary>
        Protected Overrides Sub ProcessAddition(item As Lwcp.ILwcpMessageSystemItem)
            ' The branches are tried in order and the first match wins, so one item sets at most
            ' one shortcut. A Type of Nothing matches no constant that holds text and falls
            ' through every branch.
            If String.Equals(item.Type, SapMessageSystemItem.Types.MaxDepth, StringComparison.OrdinalIgnoreCase) = True Then
                Me.MaxDepth = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Indi, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Indi = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Trxi, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Trxi = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Txid, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Txid = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Trxid, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Trxid = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Ack, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Ack = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Done, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Done = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.PropAttribute, StringComparison.OrdinalIgnoreCase) = True Then
                Me.PropAttribute = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ShowCluster, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ShowCluster = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ClusterChanges, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ClusterChanges = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ClusterQuiet, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ClusterQuiet = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ClusterNoSync, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ClusterNoSync = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.LastUpdate, StringComparison.OrdinalIgnoreCase) = True Then
                Me.LastUpdate = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Unsorted, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Unsorted = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ContainsProp, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ContainsProp = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ExcludeProps, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ExcludeProps = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Operation, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Operation = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.IncludeMounts, StringComparison.OrdinalIgnoreCase) = True Then
                Me.IncludeMounts = item
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Json, StringComparison.OrdinalIgnoreCase) = True Then
                ' An item that passes this last branch unmatched is still in the list, but only
                ' the scan in GetSystemItemByName can find it again.
                Me.Json = item
            End If
        End Sub

        ''' <summary>
        ''' Removing any item of a type clears its shortcut, even when another item of that type is
        ''' still in the list.
        ''' </summary>
        Protected Overrides Sub ProcessRemoval(item As Lwcp.ILwcpMessageSystemItem)
            ' The match is on Type, not on identity, so the removed item need not be the one the
            ' shortcut holds. For example, the list holds Ack items A then B and the shortcut is
            ' B. Removing A sets Ack to Nothing while B stays, and GetSystemItemByName for that
            ' type then returns Nothing because known types never scan the list.
            If String.Equals(item.Type, SapMessageSystemItem.Types.MaxDepth, StringComparison.OrdinalIgnoreCase) = True Then
                Me.MaxDepth = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Indi, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Indi = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Trxi, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Trxi = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Txid, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Txid = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Trxid, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Trxid = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Ack, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Ack = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Done, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Done = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.PropAttribute, StringComparison.OrdinalIgnoreCase) = True Then
                Me.PropAttribute = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ShowCluster, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ShowCluster = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ClusterChanges, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ClusterChanges = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ClusterQuiet, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ClusterQuiet = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ClusterNoSync, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ClusterNoSync = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.LastUpdate, StringComparison.OrdinalIgnoreCase) = True Then
                Me.LastUpdate = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Unsorted, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Unsorted = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ContainsProp, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ContainsProp = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.ExcludeProps, StringComparison.OrdinalIgnoreCase) = True Then
                Me.ExcludeProps = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Operation, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Operation = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.IncludeMounts, StringComparison.OrdinalIgnoreCase) = True Then
                Me.IncludeMounts = Nothing
            ElseIf String.Equals(item.Type, SapMessageSystemItem.Types.Json, StringComparison.OrdinalIgnoreCase) = True Then
                Me.Json = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The shortcuts are reset here before the base list is emptied, so none still points at a
        ''' removed item.
        ''' </summary>
        Public Overrides Sub Clear()
            ' This block lists every shortcut that ProcessAddition can set. A new type must be
            ' added here, in both Process overrides, in GetSystemItemByName and in the
            ' constructor, or its shortcut will drift from the list.
            Me.MaxDepth = Nothing
            Me.Indi = Nothing
            Me.Trxi = Nothing
            Me.Trxid = Nothing
            Me.Txid = Nothing
            Me.Ack = Nothing
            Me.Done = Nothing
            Me.PropAttribute = Nothing
            Me.ShowCluster = Nothing
            Me.ClusterQuiet = Nothing
            Me.ClusterNoSync = Nothing
            Me.ClusterChanges = Nothing
            Me.LastUpdate = Nothing
            Me.Unsorted = Nothing
            Me.ContainsProp = Nothing
            Me.ExcludeProps = Nothing
            Me.Operation = Nothing
            Me.IncludeMounts = Nothing
            Me.Json = Nothing
            MyBase.Clear()
        End Sub

        ''' <summary>
        ''' Returns Nothing when nothing matches. For the known types only the shortcut is read and
        ''' the list is never scanned. Other names fall through to a scan that returns the first
        ''' match.
        ''' </summary>
        Public Function GetSystemItemByName(name As String) As Lwcp.ILwcpMessageSystemItem
            ' This stays Nothing when a known type has no shortcut set or when the scan finds no
            ' match.
            Dim result As Lwcp.ILwcpMessageSystemItem = Nothing

            ' Case is ignored, so a name that differs from a Types constant only in case reads the
            ' same shortcut. For a known type the answer is the last item added of that type,
            ' since ProcessAddition overwrites the shortcut each time.
            If String.Equals(name, SapMessageSystemItem.Types.MaxDepth, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.MaxDepth
            ElseIf String.Equals(name, SapMessageSystemItem.Types.Indi, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.Indi
            ElseIf String.Equals(name, SapMessageSystemItem.Types.Trxi, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.Trxi
            ElseIf String.Equals(name, SapMessageSystemItem.Types.Trxid, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.Trxid
            ElseIf String.Equals(name, SapMessageSystemItem.Types.Txid, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.Txid
            ElseIf String.Equals(name, SapMessageSystemItem.Types.Ack, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.Ack
            ElseIf String.Equals(name, SapMessageSystemItem.Types.Done, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.Done
            ElseIf String.Equals(name, SapMessageSystemItem.Types.PropAttribute, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.PropAttribute
            ElseIf String.Equals(name, SapMessageSystemItem.Types.ShowCluster, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.ShowCluster
            ElseIf String.Equals(name, SapMessageSystemItem.Types.ClusterChanges, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.ClusterChanges
            ElseIf String.Equals(name, SapMessageSystemItem.Types.ClusterQuiet, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.ClusterQuiet
            ElseIf String.Equals(name, SapMessageSystemItem.Types.ClusterNoSync, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.ClusterNoSync
            ElseIf String.Equals(name, SapMessageSystemItem.Types.LastUpdate, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.LastUpdate
            ElseIf String.Equals(name, SapMessageSystemItem.Types.Unsorted, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.Unsorted
            ElseIf String.Equals(name, SapMessageSystemItem.Types.ContainsProp, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.ContainsProp
            ElseIf String.Equals(name, SapMessageSystemItem.Types.ExcludeProps, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.ExcludeProps
            ElseIf String.Equals(name, SapMessageSystemItem.Types.Operation, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.Operation
            ElseIf String.Equals(name, SapMessageSystemItem.Types.IncludeMounts, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.IncludeMounts
            ElseIf String.Equals(name, SapMessageSystemItem.Types.Json, StringComparison.OrdinalIgnoreCase) = True Then
                result = Me.Json
            Else
                ' The scan walks the list in order and stops at the first match. For an unknown
                ' type that appears twice, the earliest item is returned, which is the opposite of
                ' the known types. A name of Nothing matches no constant that holds text, reaches
                ' this scan and then matches the first item whose Type is also Nothing.
                For Each item As Lwcp.ILwcpMessageSystemItem In Me
                    If item Is Nothing = False Then
                        If String.Equals(item.Type, name, StringComparison.OrdinalIgnoreCase) = True Then
                            result = item
                            ' Leaving here keeps the first match. Without it, a later item of the
                            ' same type would overwrite result.
                            Exit For
                        End If
                    Else
                        ' A null entry is logged and skipped, and the scan goes on.
                        sm_Logger.Error("System Item is nothing.  Possibly the list changed in message:" & name)
                    End If
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' Only adds items whose type is not already present, so items already in the list win over
        ''' incoming ones. A Nothing list or item throws.
        ''' </summary>
        Public Sub MergeAbsentSystemItems(systemItems As IList(Of Lwcp.ILwcpMessageSystemItem))
            ' Lookups see items added earlier in this same loop, so when systemItems holds two
            ' items of one absent type only the first is added. For example, the list has no Ack
            ' and systemItems is [Ack1, Ack2]. Ack1 is added and sets the shortcut, and Ack2 then
            ' finds it and is skipped.
            For Each item As Lwcp.ILwcpMessageSystemItem In systemItems
                ' The lookup ignores case, so an incoming item whose type differs from an existing
                ' one only in case is skipped. For known types the lookup trusts the shortcut
                ' alone. An item whose shortcut was cleared by removing a duplicate therefore
                ' counts as absent, and a new item of that type is added beside it.
                If Me.GetSystemItemByName(item.Type) Is Nothing = True Then
                    Add(item)
                End If
            Next
        End Sub

    End Class

End Namespace
