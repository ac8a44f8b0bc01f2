' Turns a concurrent queue into a node of the SAP object tree, so that child add and remove
' notifications are passed on to its own listeners. When an item that implements ISapObject enters
' or leaves the queue, the CollectionChanged handler subscribes to or unsubscribes from that
' child's SubObjectAdded and SubObjectRemoved events, then announces the change itself.
' Notifications coming up from children pass through Child_SubObjectAdded/Removed into
' _SubObjectAdded/_SubObjectRemoved, which can append this queue to the ObjectPath before raising
' them again. AppendSelf decides whether the queue appears in those paths. Friendly name, property
' listing and name-with-id are delegated to shared helpers on SapObject.
Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent.Generic

Namespace Sap2



    Public Class SapObjectQueue(Of T)
        Inherits SAConcurrentQueue(Of T)
        Implements ISapObjectList, ISapObject

#Region "Variables"

#End Region

#Region "ISapObjectList"
        ''' <summary>
        ''' AppendSelf is read on every notification rather than captured once, so changing it after
        ''' construction affects the next add, the next remove or the next forwarded child event.
        ''' </summary>
        Public Property AppendSelf As Boolean Implements ISapObjectList.AppendSelf
            Get
                Return m_AppendSelf
            End Get
            Set(value As Boolean)
                m_AppendSelf = value
            End Set
        End Property
        Private m_AppendSelf As Boolean = False
#End Region

#Region "ISapObject"
        ''' <summary>
        ''' Returns an empty string unless a derived class overrides it. GetPropertyValueByName
        ''' returns this same value for both the SapId property name and "SapObjectId".
        ''' </summary>
        Public Overridable ReadOnly Property SapId As String Implements ISapObject.SapId
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The value comes from the overridable GetSapObjectName, which by default is the runtime
        ''' type name. For this generic class that is the CLR name with its arity suffix, for
        ''' example SapObjectQueue`1.
        ''' </summary>
        Public ReadOnly Property SapObjectType As String Implements ISapObject.SapObjectType
            Get
                Return Me.GetSapObjectName()
            End Get
        End Property
        ''' <summary>
        ''' m_HostsMountPoints is private and nothing in this class assigns it after initialisation,
        ''' so this reads False.
        ''' </summary>
        Public ReadOnly Property HostsMountPoints As Boolean _
        Implements ISapObject.HostsMountPoints
            Get
                Return m_HostsMountPoints
            End Get
        End Property
        Private m_HostsMountPoints As Boolean = False

        Public Property PrimaryObjectPath As String Implements ISapObject.PrimaryObjectPath
            Get
                Return m_PrimaryObjectPath
            End Get
            Set(value As String)
                m_PrimaryObjectPath = value
            End Set
        End Property
        Protected m_PrimaryObjectPath As String = String.Empty

        ''' <summary>
        ''' Starts at DateTimeOffset.MinValue until something sets it. It is overridable, so a
        ''' derived class may supply its own storage.
        ''' </summary>
        Public Overridable Property SubVersion As DateTimeOffset Implements ISapObject.SubVersion
            Get
                Return m_SubVersion
            End Get
            Set(value As DateTimeOffset)
                m_SubVersion = value
            End Set
        End Property
        Private m_SubVersion As DateTimeOffset = DateTimeOffset.MinValue

        Public ReadOnly Property MountedAtPaths As System.Collections.Concurrent.ConcurrentDictionary(Of String, String) Implements ISapObject.MountedAtPaths
            Get
                Return cm_MountedAtPaths
            End Get
        End Property
        ''' <summary>
        ''' A dictionary is created for each instance and handed out by reference through
        ''' MountedAtPaths, so callers and derived classes all work on the same map.
        ''' </summary>
        Protected cm_MountedAtPaths As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)
        Public Event SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) _
        Implements ISapObject.SubObjectAdded
        Public Event SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) _
        Implements ISapObject.SubObjectRemoved
        Public Event BeingRemoved(sender As Object, e As EventArgs) _
        Implements ISapObject.BeingRemoved
        Public Event SapObjectPropertyChanged(sender As Object, e As SapObjectPropertyChangedEventArgs) _
        Implements ISapObject.SapObjectPropertyChanged
        Public Event NeedSapObjectForMounting(Sender As Object, e As NeedSapObjectForMountingEventArgs) _
        Implements ISapObject.NeedSapObjectForMounting

        ''' <summary>
        ''' These raisers are private, so derived classes reach listeners through _SubObjectAdded
        ''' and _SubObjectRemoved, which they can override.
        ''' </summary>
        Private Sub OnSubObjectAdded(ByVal e As SubObjectAddRemoveEventArgs)
            RaiseEvent SubObjectAdded(Me, e)
        End Sub
        Private Sub OnSubObjectRemoved(ByVal e As SubObjectAddRemoveEventArgs)
            RaiseEvent SubObjectRemoved(Me, e)
        End Sub
        Protected Sub OnBeingRemoved()
            RaiseEvent BeingRemoved(Me, New EventArgs())
        End Sub

        Protected Sub OnSapObjectPropertyChanged(ByVal propertyName As String, Optional ByVal originatingMessage As SapMessage = Nothing)
            RaiseEvent SapObjectPropertyChanged(Me, New SapObjectPropertyChangedEventArgs(Me, propertyName, originatingMessage))
        End Sub
        Protected Sub OnNeedSapObjectForMounting(e As NeedSapObjectForMountingEventArgs)
            RaiseEvent NeedSapObjectForMounting(Me, e)
        End Sub
#End Region


#Region "Constructors"
        Public Sub New()
            MyBase.New()

        End Sub
        ''' <summary>
        ''' Sets the starting value of AppendSelf, which the parameterless constructor leaves False.
        ''' </summary>
        Public Sub New(ByVal appendSelf As Boolean)
            MyBase.New()

            m_AppendSelf = appendSelf

        End Sub
#End Region

#Region "ISapObjectList Functions"
        Public ReadOnly Property FriendlyName As String Implements ISapObject.FriendlyName
            Get
                Return SapObject.GetFriendlyName(Me)
            End Get
        End Property

        ''' <summary>
        ''' Runs on the base queue's own CollectionChanged event. For an added child it subscribes
        ''' to the child's sub-object events, so grandchildren changes also bubble up through this
        ''' queue. It then raises SubObjectAdded for the child itself. A deleted child is handled in
        ''' the reverse order: unsubscribe first, then raise SubObjectRemoved.
        ''' </summary>
        Private Sub SapObjectList_CollectionChanged(sender As Object, e As ISACollectionChangedEventArgs) Handles Me.CollectionChanged
            'need to create an handler to process sub object addition and removal
            Dim divertable = TryCast(Me, IDivertsToDeviceBranch)
            If e.ChangedItem IsNot Nothing Then
                Dim changedObject = TryCast(e.ChangedItem, ISapObject)
                ' Items that are not ISapObject are ignored completely: no subscription and no
                ' event.
                If changedObject IsNot Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        'The object was added add handler for event
                        AddHandler changedObject.SubObjectAdded, AddressOf Child_SubObjectAdded
                        AddHandler changedObject.SubObjectRemoved, AddressOf Child_SubObjectRemoved
                        ' With AppendSelf the initial path is just this queue, otherwise it is
                        ' empty. skipCopy is True because the path is already built here and must
                        ' not have this queue appended a second time.
                        If AppendSelf Then
                            Me._SubObjectAdded(sender, New SubObjectAddRemoveEventArgs(changedObject, New List(Of ISapObject) From {Me},
                                                                                    divertable,
                                                                                    e.OriginatingData), True)
                        Else
                            Me._SubObjectAdded(sender, New SubObjectAddRemoveEventArgs(changedObject, New List(Of ISapObject),
                                                                                       divertable,
                                                                                                    e.OriginatingData), True)
                        End If
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        'handle deleted items first removes event handler
                        RemoveHandler changedObject.SubObjectAdded, AddressOf Child_SubObjectAdded
                        RemoveHandler changedObject.SubObjectRemoved, AddressOf Child_SubObjectRemoved
                        If AppendSelf Then
                            Me._SubObjectRemoved(sender, New SubObjectAddRemoveEventArgs(changedObject, New List(Of ISapObject) From {Me},
                                                                                    divertable,
                                                                                                    e.OriginatingData), True)
                        Else
                            Me._SubObjectRemoved(sender, New SubObjectAddRemoveEventArgs(changedObject, New List(Of ISapObject),
                                                                                    divertable,
                                                                                                    e.OriginatingData), True)
                        End If
                    End If
                End If
            End If
        End Sub
        Private Sub Child_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs)
            ' Loop guard: if this queue is already in the path, the event has passed through here
            ' once and is dropped, which stops cycles and duplicates.
            If Not e.ObjectPath.Contains(Me) Then
                ' With AppendSelf the args go through the copy-and-append path so this queue is
                ' added to ObjectPath. Otherwise the same args object is forwarded unchanged.
                If AppendSelf Then
                    Me._SubObjectAdded(sender, e)
                Else
                    Me._SubObjectAdded(sender, e, True)
                End If
            End If
        End Sub

        Private Sub Child_SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs)
            If Not e.ObjectPath.Contains(Me) Then
                If AppendSelf Then
                    Me._SubObjectRemoved(sender, e)
                Else
                    Me._SubObjectRemoved(sender, e, True)
                End If
            End If
        End Sub
        ''' <summary>
        ''' By default the args are passed through
        ''' SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath with this queue before raising. With
        ''' skipCopy True the given args are raised as they are. Overrides can intercept every add
        ''' notification, both direct and from children.
        ''' </summary>
        Protected Overridable Sub _SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs, Optional skipCopy As Boolean = False)
            If Not skipCopy Then
                Me.OnSubObjectAdded(SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me))
            Else
                OnSubObjectAdded(e)
            End If
        End Sub
        Protected Overridable Sub _SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs, Optional skipCopy As Boolean = False)
            'this event should come from our list of objects telling us one has been removed so we can updated our collection
            'and tell listeners
            If Not skipCopy Then
                Me.OnSubObjectRemoved(SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me))
            Else
                Me.OnSubObjectRemoved(e)
            End If
        End Sub
        ''' <summary>
        ''' Returns an empty dictionary, so GetSapSubObjects finds nothing unless a derived class
        ''' overrides this to expose its lists.
        ''' </summary>
        Public Overridable Function GetSapSubObjectLists() As Dictionary(Of String, System.Collections.IEnumerable) _
        Implements ISapObject.GetSapSubObjectLists
            Return New Dictionary(Of String, System.Collections.IEnumerable)
        End Function
        Public Overridable Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean,
                                                     ByVal includeMounts As Boolean) As List(Of ISapObject) _
        Implements ISapObject.GetSapSubObjects
            Dim re As New List(Of ISapObject)
            If includeSubObjectLists Then
                ' Each list returned by GetSapSubObjectLists is flattened into one result list, in
                ' dictionary enumeration order.
                For Each subObjectList In Me.GetSapSubObjectLists().Values
                    re.AddRange(subObjectList.GetSapObjectsFromList())
                Next
            End If
            Return re
        End Function

        ''' <summary>
        ''' GetType reflects the runtime type, so subclasses report their own names without
        ''' overriding this method.
        ''' </summary>
        Public Overridable Function GetSapObjectName() As String Implements ISapObject.GetSapObjectName
            Return Me.GetType.Name
        End Function

        Public Overridable Function ConvertPropertyValueBeforeDivertToDevice(ByVal propertyName As String, ByVal value As String) As String Implements ISapObject.ConvertPropertyValueBeforeDivertToDevice
            Return value
        End Function
        Public Function GetSapProperties(
                                        Optional ByVal excludeList As Dictionary(Of String, SapMessageProperty) = Nothing) _
        As List(Of SapMessageProperty) Implements ISapObject.GetSapProperties
            Return SapObject.GetSapProperties(Me, excludeList)
        End Function

        Public Function GetPropertyNames() As List(Of String) Implements ISapObject.GetPropertyNames
            Return SapObject.GetPropertyNames(Me.GetType)
        End Function

        Public Function GetSapObjectNameWithId() As String Implements ISapObject.GetSapObjectNameWithId
            Return SapObject.GetSapObjectNameWithId(Me)
        End Function
        ''' <summary>
        ''' Downade classes will overide this method to perform an required actions for removal.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub ExecuteRemoval() Implements ISapObject.ExecuteRemoval
            ' An override that does not call the base implementation skips raising BeingRemoved
            ' for listeners.
            Me.OnBeingRemoved()
        End Sub
        Public Overridable Sub RaiseSapPropertyChanged(ByVal propertyName As String, Optional ByVal originatingMessage As SapMessage = Nothing) Implements ISapObject.RaiseSapPropertyChanged
            OnSapObjectPropertyChanged(propertyName, originatingMessage)
        End Sub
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
            Return False
        End Function

        Public Function IsObjectMounted(subObject As ISapObject) As Boolean Implements ISapObjectMounting.IsObjectMounted
            Return False
        End Function
#End Region

#Region "LWCP Protocol Property Function"
        Public Overridable Function GetPropertyValueByName(ByVal PropertyName As String) As Object _
        Implements ISapObject.GetPropertyValueByName
            Dim re As Object = Nothing
            ' Names are compared case-insensitively in this order. The first match wins, and an
            ' unmatched name returns Nothing, so overrides can fall back to this method for those
            ' names.
            If String.Equals(PropertyName, SapObject.sm_SapId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                re = Me.SapId
            ElseIf String.Equals(PropertyName, "SapObjectId", StringComparison.OrdinalIgnoreCase) Then
                re = Me.SapId
            ElseIf String.Equals(PropertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                re = Me.FriendlyName
            ElseIf String.Equals(PropertyName, SapObject.sm_SapObjectType_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                re = Me.SapObjectType
            ElseIf String.Equals(PropertyName, SapObject.sm_SubVersion_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                re = Me.SubVersion
            End If
            Return re
        End Function

        ''' <summary>
        ''' Returns an empty list. In SapRedirectorClient the returned list holds the names of
        ''' properties that were not set.
        ''' </summary>
        Public Overridable Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String) Implements ISapObject.SetPropertyValueByName
            Return New List(Of String)
        End Function
#End Region

    End Class

End Namespace
