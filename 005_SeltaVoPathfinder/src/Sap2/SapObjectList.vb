' A concurrent indexed collection that also acts as a SAP object and passes add/remove
' notifications from its items, and from their descendants, up to its own listeners. When the base
' collection reports an item added or deleted, the list subscribes to or unsubscribes from that
' item's sub-object events and raises its own SubObjectAdded or SubObjectRemoved. The object path
' in those events includes this list only when AppendSelf is set. Events coming up from children
' go back out through _SubObjectAddedBase and _SubObjectRemovedBase, which append this list to the
' path unless told to skip. The property, sub-object and mounting members return fixed defaults or
' delegate to shared SapObject helpers, and derived classes supply richer behavior through
' overrides.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports SeltaVo.Collections.Tree
Imports SeltaVo.Collections.Concurrent.Indexed
Imports SeltaVo.Collections.Concurrent.Indexed.Generic
Imports System.Collections.Concurrent


Namespace Sap2


    ''' <summary>
    ''' The base ISapObject class.
    ''' </summary>
    Public Class SapObjectList(Of T)
        Inherits ConcurrentIndexedCollection(Of T)
        Implements ISapObjectList

        ''' <summary>
        ''' Defines whether to append the parent to the list of objects.
        ''' </summary>
        Private m_AppendSelf As Boolean = False

        ''' <summary>
        ''' Starts False and is only exposed read-only through HostsMountPoints.
        ''' </summary>
        Private m_HostsMountPoints As Boolean = False

        ''' <summary>
        ''' Protected, so derived lists can set it directly as well as through PrimaryObjectPath.
        ''' </summary>
        Protected m_PrimaryObjectPath As String = String.Empty
        ''' <summary>
        ''' MountedAtPaths returns this same dictionary instance, so entries callers add or remove
        ''' change the list's own state.
        ''' </summary>
        Protected cm_MountedAtPaths As New ConcurrentDictionary(Of String, String)

        ''' <summary>
        ''' Defines the sub version of the object.
        ''' </summary>
        Private m_SubVersion As DateTimeOffset = DateTimeOffset.MinValue

        ''' <summary>
        ''' Overridable default of an empty id, which GetPropertyValueByName also returns for both
        ''' id property names.
        ''' </summary>
        Public Overridable ReadOnly Property SapId() As String Implements ISapObject.SapId
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Read each time an event is raised, so changing it affects only later notifications, not
        ''' ones already sent.
        ''' </summary>
        Public Property AppendSelf() As Boolean Implements ISapObjectList.AppendSelf
            Get
                Return m_AppendSelf
            End Get
            Set(ByVal value As Boolean)
                m_AppendSelf = value
            End Set
        End Property

        Public Overridable ReadOnly Property FriendlyName As String Implements ISapObject.FriendlyName
            Get
                ' Delegates to the shared helper, passing this list as the object.
                Return SapObject.GetFriendlyName(Me)
            End Get
        End Property

        Public ReadOnly Property SapObjectType() As String Implements ISapObjectList.SapObjectType
            Get
                ' Mirrors GetSapObjectName, so overriding that function changes this value too; by
                ' default a SapObjectList(Of String) reports its generic type name
                ' "SapObjectList`1".
                Return GetSapObjectName()
            End Get
        End Property

        Public ReadOnly Property HostsMountPoints() As Boolean Implements ISapObjectList.HostsMountPoints
            Get
                Return m_HostsMountPoints
            End Get
        End Property

        Public Property PrimaryObjectPath() As String Implements ISapObjectList.PrimaryObjectPath
            Get
                Return m_PrimaryObjectPath
            End Get
            Set(ByVal value As String)
                m_PrimaryObjectPath = value
            End Set
        End Property

        ''' <summary>
        ''' This is the Version of the Sub Object.
        ''' </summary>
        Public Overridable Property SubVersion() As DateTimeOffset Implements ISapObject.SubVersion
            Get
                Return m_SubVersion
            End Get
            Set(ByVal value As DateTimeOffset)
                m_SubVersion = value
            End Set
        End Property


        Public ReadOnly Property MountedAtPaths() As System.Collections.Concurrent.ConcurrentDictionary(Of String, String) Implements ISapObjectList.MountedAtPaths
            Get
                Return cm_MountedAtPaths
            End Get
        End Property

        ''' <summary>
        '''  Occurs when a sub object is added.
        ''' </summary>
        ''' <param name="sender">The object sending the event.</param>
        ''' <param name="e">Event Arguments specifying what changed.</param>
        Public Event SubObjectAdded As System.EventHandler(Of SubObjectAddRemoveEventArgs) Implements ISapObject.SubObjectAdded
        ''' <summary>
        ''' Occurs when a subobject is removed.
        ''' </summary>
        ''' <param name="sender">The object sending the event.</param>
        ''' <param name="e">Event Arguments specifying what changed.</param>
        Public Event SubObjectRemoved As System.EventHandler(Of SubObjectAddRemoveEventArgs) Implements ISapObject.SubObjectRemoved
        ''' <summary>
        ''' Occurs when the object (not sub object) is removed.
        ''' </summary>
        ''' <param name="sender">The object sending the event.</param>
        ''' <param name="e">Event Arguments specifying what changed.</param>
        Public Event BeingRemoved As System.EventHandler(Of EventArgs) Implements ISapObject.BeingRemoved

        Public Event SapObjectPropertyChanged As EventHandler(Of SapObjectPropertyChangedEventArgs) Implements ISapObject.SapObjectPropertyChanged

        Public Event NeedSapObjectForMounting As EventHandler(Of NeedSapObjectForMountingEventArgs) Implements ISapObjectList.NeedSapObjectForMounting

        ''' <summary>
        ''' Fires and event when the object is added.
        ''' </summary>
        ''' <param name="e">Parameters float and define what object was added and where.
        ''' </param>
        Private Sub OnSubObjectAdded(ByVal e As SubObjectAddRemoveEventArgs)
            ' In Visual Basic, RaiseEvent with no subscribers does nothing, so these raisers are
            ' harmless when nobody listens.
            RaiseEvent SubObjectAdded(Me, e)
        End Sub

        ''' <summary>
        '''  Fires and event when the object is removed.
        ''' </summary>
        ''' <param name="e">Parameters float and define what object was removed and from where.
        ''' </param>
        Private Sub OnSubObjectRemoved(ByVal e As SubObjectAddRemoveEventArgs)
            RaiseEvent SubObjectRemoved(Me, e)
        End Sub

        Protected Sub OnBeingRemoved()
            RaiseEvent BeingRemoved(Me, New EventArgs)
        End Sub

        Protected Sub OnSapObjectPropertyChanged(propertyName As String, Optional originatingMessage As SapMessage = Nothing)
            RaiseEvent SapObjectPropertyChanged(Me, New SapObjectPropertyChangedEventArgs(Me, propertyName, originatingMessage))
        End Sub

        Protected Sub OnNeedSapObjectForMounting(e As NeedSapObjectForMountingEventArgs)
            RaiseEvent NeedSapObjectForMounting(Me, e)
        End Sub


        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Implicitly runs the parameterless base constructor before storing the flag.
        ''' </summary>
        Public Sub New(ByVal appendSelf As Boolean)
            m_AppendSelf = appendSelf
        End Sub

        Protected Overridable Sub SapObjectList_CollectionChanged(sender As Object, e As Collections.ISACollectionChangedEventArgs) Handles MyBase.CollectionChanged
            ' Nothing unless the runtime class implements IDivertsToDeviceBranch; the value is
            ' carried into every event argument built below.
            Dim divertsObjPath As IDivertsToDeviceBranch = TryCast(Me, IDivertsToDeviceBranch)

            ' Null items and items that are not ISapObject are ignored: no subscription and no
            ' event. List change types other than add and delete are also ignored.
            If e.ChangedItem IsNot Nothing Then
                Dim sapChangedItem As ISapObject = TryCast(e.ChangedItem, ISapObject)
                If sapChangedItem IsNot Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then

                        ' Subscribing here lets changes deep inside the new item bubble up through
                        ' Child_SubObjectAdded and Child_SubObjectRemoved.
                        AddHandler sapChangedItem.SubObjectAdded, AddressOf Child_SubObjectAdded
                        AddHandler sapChangedItem.SubObjectRemoved, AddressOf Child_SubObjectRemoved

                        If AppendSelf Then
                            ' The path starts as {Me} or empty depending on AppendSelf. skipCopy
                            ' is True because the arguments are freshly built, and copying would
                            ' append this list a second time.
                            Me._SubObjectAddedBase(sender, New SubObjectAddRemoveEventArgs(sapChangedItem, New List(Of ISapObject) From {Me}, divertsObjPath, e.OriginatingData), True)
                        Else
                            Me._SubObjectAddedBase(sender, New SubObjectAddRemoveEventArgs(sapChangedItem, New List(Of ISapObject), divertsObjPath, e.OriginatingData), True)
                        End If


                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        ' Detached before the removal is announced, so the removed item no longer
                        ' forwards its sub-object events to this list.
                        RemoveHandler sapChangedItem.SubObjectAdded, AddressOf Child_SubObjectAdded
                        RemoveHandler sapChangedItem.SubObjectRemoved, AddressOf Child_SubObjectRemoved

                        If AppendSelf Then
                            Me._SubObjectRemovedBase(sender, New SubObjectAddRemoveEventArgs(sapChangedItem, New List(Of ISapObject) From {Me}, divertsObjPath, e.OriginatingData), True)
                        Else
                            Me._SubObjectRemovedBase(sender, New SubObjectAddRemoveEventArgs(sapChangedItem, New List(Of ISapObject), divertsObjPath, e.OriginatingData), True)
                        End If

                        ' Runs the removed item's own removal step only after this list's
                        ' listeners have been told of the deletion.
                        sapChangedItem.ExecuteRemoval()
                    End If
                End If
            End If

        End Sub

        Private Sub Child_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs)
            ' Drops any event whose path already contains this list. For example, a path of {A,
            ' Me} is not raised again, which stops the same event looping when this list is
            ' reachable more than once.
            If Not e.ObjectPath.Contains(Me) Then
                ' With AppendSelf the arguments are copied with this list appended to the path.
                ' Without it, the child's arguments are forwarded unchanged.
                If AppendSelf Then
                    Me._SubObjectAddedBase(sender, e)
                Else
                    Me._SubObjectAddedBase(sender, e, True)
                End If
            End If
        End Sub

        Private Sub Child_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs)
            If Not e.ObjectPath.Contains(Me) Then
                If AppendSelf Then
                    Me._SubObjectRemovedBase(sender, e)
                Else
                    Me._SubObjectRemovedBase(sender, e, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Overridable hook for both own-item and child events. When skipCopy is False, it raises
        ''' arguments built by CopyAndAppendObjectPath(e, Me) rather than the incoming e.
        ''' </summary>
        Protected Overridable Sub _SubObjectAddedBase(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs, Optional ByVal skipCopy As Boolean = False)
            If Not skipCopy Then
                OnSubObjectAdded(SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me))
            Else
                OnSubObjectAdded(e)
            End If

        End Sub

        ''' <summary>
        ''' Same rule as _SubObjectAddedBase, applied to removals.
        ''' </summary>
        Protected Overridable Sub _SubObjectRemovedBase(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs, Optional ByVal skipCopy As Boolean = False)
            If Not skipCopy Then
                OnSubObjectRemoved(SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me))
            Else
                OnSubObjectRemoved(e)
            End If
        End Sub


#Region "SAP Functions"

        ''' <summary>
        ''' The default has no named sub-object lists, so GetSapSubObjects returns an empty list
        ''' unless this is overridden.
        ''' </summary>
        Public Overridable Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable) Implements ISapObject.GetSapSubObjectLists
            Return New Dictionary(Of String, IEnumerable)
        End Function

        ''' <summary>
        ''' Gets a list of the lists subobjects.
        ''' </summary>
        Public Overridable Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean, ByVal includeMounts As Boolean) As List(Of ISapObject) Implements ISapObject.GetSapSubObjects
            ' The result is built only from the lists in GetSapSubObjectLists; the items held by
            ' this collection itself are not added here.
            Dim tmpList As New List(Of ISapObject)

            If includeSubObjectLists Then
                For Each tmpSapObjectList As IEnumerable In Me.GetSapSubObjectLists.Values
                    ' Each enumerable is flattened to its SAP objects through the
                    ' GetSapObjectsFromList extension and appended in dictionary order.
                    tmpList.AddRange(tmpSapObjectList.GetSapObjectsFromList)
                Next
            End If

            Return tmpList
        End Function

        ''' <summary>
        ''' Returns the name used to identify this object in SAP
        ''' </summary>
        Public Overridable Function GetSapObjectName() As String Implements ISapObject.GetSapObjectName
            ' Uses the runtime type, so a derived list reports its own class name without
            ' overriding.
            Return Me.GetType().Name
        End Function

        ''' <summary>
        ''' The default passes the value through untouched for every property.
        ''' </summary>
        Public Overridable Function ConvertPropertyValueBeforeDivertToDevice(propertyName As String, value As String) As String Implements ISapObject.ConvertPropertyValueBeforeDivertToDevice
            Return value
        End Function

        Public Function GetSapProperties(Optional ByVal excludeList As Dictionary(Of String, SapMessageProperty) = Nothing) As List(Of SapMessageProperty) Implements ISapObject.GetSapProperties
            ' excludeList is passed to the shared helper as given, including Nothing.
            Return SapObject.GetSapProperties(Me, excludeList)
        End Function

        Public Function GetPropertyNames() As System.Collections.Generic.List(Of String) Implements ISapObject.GetPropertyNames
            ' Names come from the runtime type, so properties declared on derived lists are
            ' included.
            Return SapObject.GetPropertyNames(Me.GetType)
        End Function

        ''' <summary>
        ''' Gets a string of the name of this object with the sap id
        ''' </summary>
        Public Function GetSapObjectNameWithId() As String Implements ISapObject.GetSapObjectNameWithId
            Return SapObject.GetSapObjectNameWithId(Me)
        End Function

        Public Overridable Sub ExecuteRemoval() Implements ISapObject.ExecuteRemoval
            ' Raises BeingRemoved; a parent SapObjectList calls this after announcing the item's
            ' deletion.
            Me.OnBeingRemoved()
        End Sub

        Public Overridable Sub RaiseSapPropertyChanged(propertyName As String, Optional originatingMessage As SapMessage = Nothing) Implements ISapObject.RaiseSapPropertyChanged
            Me.OnSapObjectPropertyChanged(propertyName, originatingMessage)
        End Sub

        ''' <summary>
        ''' The mounting callbacks have no effect in this class. AddMountedBy and RemoveMountedBy
        ''' are Overridable so derived lists can supply behavior.
        ''' </summary>
        Public Sub DiscoveredSapObjectForMounting(discoveredObject As ISapObject, objectPath As String) Implements ISapObjectMounting.DiscoveredSapObjectForMounting

        End Sub

        Public Sub RemoveMountedSapObject(removeObject As ISapObject) Implements ISapObjectMounting.RemoveMountedSapObject

        End Sub

        Public Sub RequestMountObjects(Optional OnlyAddToPending As Boolean = False) Implements ISapObjectMounting.RequestMountObjects

        End Sub

        Public Overridable Sub AddMountedBy(mountingObject As ISapObject) Implements ISapObjectMounting.AddMountedBy

        End Sub

        Public Overridable Sub RemoveMountedBy(mountingObject As ISapObject) Implements ISapObjectMounting.RemoveMountedBy

        End Sub

        Public Function IsPathMounted(objectPath As String) As Boolean Implements ISapObjectMounting.IsPathMounted
            ' Reports False for every path, matching the empty mounting callbacks above.
            Return False
        End Function

        Public Function IsObjectMounted(subObject As ISapObject) As Boolean Implements ISapObjectMounting.IsObjectMounted
            Return False
        End Function

        Public Overridable Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String) Implements ISapObject.SetPropertyValueByName
            ' Sets nothing and returns an empty list for any name and value.
            Return New List(Of String)
        End Function

        Public Overridable Function GetPropertyValueByName(ByVal PropertyName As String) As Object Implements ISapObject.GetPropertyValueByName
            Dim tmpObj As Object = Nothing

            ' Names are compared case-insensitively, and the first match wins. For example,
            ' "sapobjectid" hits the literal alias and returns SapId, which is an empty string by
            ' default. SubVersion comes back boxed as a DateTimeOffset, MinValue unless set, and
            ' any unmatched name returns Nothing.
            If String.Equals(PropertyName, SapObject.sm_SapId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                tmpObj = Me.SapId
            ElseIf String.Equals(PropertyName, "SapObjectId", StringComparison.OrdinalIgnoreCase) Then
                tmpObj = Me.SapId
            ElseIf String.Equals(PropertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                tmpObj = Me.FriendlyName
            ElseIf String.Equals(PropertyName, SapObject.sm_SapObjectType_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                tmpObj = Me.SapObjectType
            ElseIf String.Equals(PropertyName, SapObject.sm_SubVersion_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                tmpObj = Me.SubVersion
            End If

            Return tmpObj
        End Function

#End Region

    End Class


End Namespace
