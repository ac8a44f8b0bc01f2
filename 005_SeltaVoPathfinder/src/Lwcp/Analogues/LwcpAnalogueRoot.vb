#If NET_4_0 = True OrElse NET_3_5 = True Then
Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.ComponentModel
Imports SeltaVo.Microsoft.Pathfinder
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Threading
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Dynamic
Imports System.Reflection
Imports System.Threading

Namespace Lwcp.Analogues
    <SapObject>
    Partial Public Class LwcpAnalogueRoot
        Implements ILwcpRoot
        Implements ILwcpMessageObject

#Region "Private Fields"
        ''' <summary>
        ''' WithEvents lets the handlers below relay changes bubbling up from the children with this
        ''' root added to their path.
        ''' </summary>
        Private WithEvents m_ObjectChildren As BubblingNotifyingCollection(Of ILwcpObjectAnalogue)
        Private m_Name As String
        Private m_Id As String
        ''' <summary>
        ''' Guards the reads of m_Name and m_Id; the children collection is not accessed under this
        ''' lock.
        ''' </summary>
        Private m_Threadlocker As New System.Threading.ReaderWriterLockSlim
        Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwcpAnalogueRoot).FullName)
#End Region

        Public ReadOnly Property ThreadLocker As ReaderWriterLockSlim Implements ILwcpRoot.ThreadLocker
            Get
                Return m_Threadlocker
            End Get
        End Property

#Region "Public Shared Members"
#End Region

        Public Property FullName As LwcpMessageObjectFullName Implements ILwcpMessageObject.FullName
            Get
                Return New LwcpMessageObjectFullName(Me.Name, Me.Id)
            End Get
            Set(value As LwcpMessageObjectFullName)
                If Me.Name IsNot Nothing AndAlso Me.Name = value.Name AndAlso Not Me.Id Is Nothing AndAlso Me.Id = value.Id Then
                    Return
                End If
                Me.m_Name = value.Name
                Me.m_Id = value.Id
            End Set
        End Property

        Public ReadOnly Property Name As String Implements ILwcpRoot.Name
            Get
                ' String.Empty is returned whenever TryDuringReadLock does not assign tName.
                Dim tName As String = String.Empty
                Me.m_Threadlocker.TryDuringReadLock(Function() m_Name, tName)
                Return tName
            End Get
        End Property

        Public ReadOnly Property Id As String Implements ILwcpRoot.UniqueId
            Get
                Dim tId As String = String.Empty
                Me.m_Threadlocker.TryDuringReadLock(Function() m_Id, tId)
                Return tId
            End Get
        End Property

        Private ReadOnly Property LwcpMessageObjectChildrenAsList As IList(Of ILwcpMessageObject) Implements ILwcpMessageObject.Children
            Get
                ' A new list is built on every call, so changes to it do not reach the root's
                ' children.
                Return (From item In Me.Children Select DirectCast(item, ILwcpMessageObject)).ToList
            End Get
        End Property

        Private ReadOnly Property LwcpRootChildren As IConcurrentCollection(Of ILwcpMessageObject) Implements ILwcpRoot.Children
            Get
                ' A fresh collection is built on each call, so adding or removing items does not
                ' change this root.
                Dim tChildren As IConcurrentCollection(Of ILwcpMessageObject) = New ConcurrentBindingCollection(Of ILwcpMessageObject)
                For Each itm As ILwcpMessageObject In Me.Children
                    tChildren.Add(itm)
                Next
                Return tChildren
            End Get
        End Property

        <SapSubObjectList(GetType(LwcpObjectAnalogue))>
        Public ReadOnly Property Children As BubblingNotifyingCollection(Of ILwcpObjectAnalogue)
            Get
                Return Me.m_ObjectChildren
            End Get
        End Property

#Region "Interface Implementations"

#Region "Events and Related"

        Public Event PropertyChanging As SeltaVo.ComponentModel.PropertyChangingEventHandler Implements IPropertyChanging.PropertyChanging
        Public Event PropertyChanged As SeltaVo.ComponentModel.PropertyChangedEventHandler Implements IPropertyChanged.PropertyChanged
        Public Event _devNewDeviceName As EventHandler

        Public Event BubblePropertyChanging(sender As Object, e As IBubblePropertyChangingEventArgs) Implements IBubblePropertyChanging.BubblePropertyChanging
        Public Event BubblePropertyChanged(sender As Object, e As IBubblePropertyChangedEventArgs) Implements IBubblePropertyChanged.BubblePropertyChanged

        Protected Overridable Sub OnPropertyChanging(e As IPropertyChangingEventArgs) Implements IPropertyChanging.OnPropertyChanging
            RaiseEvent PropertyChanging(Me, e)
        End Sub

        Protected Overridable Sub OnPropertyChanged(e As IPropertyChangedEventArgs) Implements IPropertyChanged.OnPropertyChanged
            RaiseEvent PropertyChanged(Me, e)
        End Sub

        Protected Overridable Sub OnBubblePropertyChanging(e As IBubblePropertyChangingEventArgs) Implements IBubblePropertyChanging.OnBubblePropertyChanging
            RaiseEvent BubblePropertyChanging(Me, e)
        End Sub

        Protected Overridable Sub OnBubblePropertyChanged(e As IBubblePropertyChangedEventArgs) Implements IBubblePropertyChanged.OnBubblePropertyChanged
            RaiseEvent BubblePropertyChanged(Me, e)
        End Sub
#End Region

#End Region

#Region "Event Handlers"

        ''' <summary>
        ''' Handles the BubblePropertyChanging event of the m_ObjectChildren control.
        ''' </summary>
        ''' <param name="sender">The source of the event.</param>
        ''' <param name="e">The <see cref="BubblePropertyChangingEventArgs" /> instance containing the event data.</param>
        Private Sub m_ObjectChildren_BubblePropertyChanging(sender As Object, e As IBubblePropertyChangingEventArgs) Handles m_ObjectChildren.BubblePropertyChanging
            ' Cancellation by listeners of this root is passed back to the child's args, so the
            ' object that raised the change sees the veto.
            Dim bubbleEventArgs = e.AppendObjectPath(Me)
            OnBubblePropertyChanging(bubbleEventArgs)
            If bubbleEventArgs.Cancelled Then
                e.Cancel()
            End If
        End Sub

        ''' <summary>
        ''' Handles the BubblePropertyChanged event of the m_ObjectChildren control.
        ''' </summary>
        ''' <param name="sender">The source of the event.</param>
        ''' <param name="e">The <see cref="BubblePropertyChangedEventArgs" /> instance containing the event data.</param>
        Private Sub m_ObjectChildren_BubblePropertyChanged(sender As Object, e As IBubblePropertyChangedEventArgs) Handles m_ObjectChildren.BubblePropertyChanged
            OnBubblePropertyChanged(e.CopyAndAppendObjectPath(Me))
        End Sub

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="LwcpAnalogueRoot" /> class.
        ''' </summary>
        Public Sub New()
            ' A timeout of -1 waits without limit, so the fields are always set under the write
            ' lock before any read lock can observe them.
            If Me.m_Threadlocker.TryEnterWriteLock(-1) Then
                ' Init the local name and child collection.
                Me.m_Name = "."
                Me.m_Id = String.Empty
                Me.m_ObjectChildren = New BubblingNotifyingCollection(Of ILwcpObjectAnalogue)
                Me.m_Threadlocker.ExitWriteLock()
            End If
        End Sub

#End Region

#Region "Public Methods"

        Public Overridable Sub SeedUpdate(update As String) Implements ILwcpRoot.SeedUpdate
            SeedUpdate(Me, LwcpMessage.Parse(update))
        End Sub

        ''' <summary>
        ''' Seeds the update.
        ''' </summary>
        ''' <param name="message">The message.</param>
        Protected Shared Sub SeedUpdate(ByRef target As LwcpAnalogueRoot, message As LwcpMessage)
            ' A Nothing message is ignored and leaves the tree unchanged.
            If message Is Nothing Then
                Return
            End If
            Dim objName As String
            ' Only the first path segment chooses the top-level object, and an empty path targets
            ' an object named ".". UpdateObject receives the whole message and deals with the
            ' rest.
            If message.ObjectPath.Length > 0 Then
                objName = message.GetEnumeratedObjectPath(False).First
            Else
                objName = "."
            End If

            Dim objectFound As LwcpObjectAnalogue = Nothing
            ' Every child must be an LwcpObjectAnalogue here, because the typed loop variable
            ' throws InvalidCastException for any other ILwcpObjectAnalogue.
            For Each objItem As LwcpObjectAnalogue In target.Children
                If objItem.FullName.ToString = objName Then
                    objectFound = objItem
                    Exit For
                End If
            Next

            ' An unknown top-level name creates a new object from the parsed full name before the
            ' update is applied to it.
            If objectFound Is Nothing Then
                Dim newObject As New LwcpObjectAnalogue
                Dim tmpFullmame = LwcpMessageObjectFullName.Parse(objName)
                newObject.FullName = tmpFullmame
                target.Children.TryAdd(newObject)
                objectFound = newObject
            End If

            objectFound.UpdateObject(message)
        End Sub


        ''' <summary>
        ''' Builds changing-event args holding the old and new value of every property in the
        ''' message without assigning any value, so listeners can inspect or cancel before the
        ''' update is applied. Missing nested objects and properties are still added to the tree as
        ''' a side effect. T must be String, MessageReceivedEventArgs(Of LwcpMessage) or
        ''' LwcpMessage; anything else gives an empty list.
        ''' </summary>
        Public Overridable Function PrepareUpdate(Of T)(update As T) As IList(Of IBubblePropertyChangingEventArgs) Implements ILwcpRoot.PrepareUpdate
            Dim message As LwcpMessage = Nothing
            Dim objectChain As New List(Of Object)
            Dim parentObject As ILwcpObjectAnalogue
            Dim messageProperty As ILwcpMessageProperty

            ' The test uses the static type T, so a string passed as Object goes to the last
            ' branch, fails the LwcpMessage cast and yields an empty list.
            If GetType(T) Is GetType(String) Then
                Dim strUpdate = TryCast(CObj(update), String)
                If strUpdate.IsNullOrEmpty Then
                    Return New List(Of IBubblePropertyChangingEventArgs)
                End If
                message = LwcpMessage.Parse(strUpdate)
            ElseIf GetType(T) Is GetType(MessageReceivedEventArgs(Of LwcpMessage)) Then
                Dim eventMessage = TryCast(CObj(update), MessageReceivedEventArgs(Of LwcpMessage))
                message = eventMessage.TypedMessage
            Else
                message = TryCast(CObj(update), LwcpMessage)
            End If

            ' The root is the first chain entry, so a count of 1 means the current segment is a
            ' top-level object.
            objectChain.Add(Me)

            Dim bubbleEventArgs As IBubblePropertyChangingEventArgs

            Dim updateEventArgs As New List(Of IBubblePropertyChangingEventArgs)
            If message IsNot Nothing Then
                For Each objectPath In message.GetEnumeratedObjectPath
                    ' Top-level objects are only looked up here; levels below the first are
                    ' created when missing.
                    If objectChain.Count = 1 Then
                        parentObject = Me.Children.FindChildObject(objectPath)
                        If parentObject Is Nothing Then Exit For
                    Else
                        Dim tObj = TryCast(objectChain.Last, LwcpObjectAnalogue)
                        parentObject = tObj.ObjectChildren.FindChildObject(objectPath)
                        If parentObject Is Nothing Then
                            parentObject = New LwcpObjectAnalogue(objectPath)
                            tObj.ObjectChildren.TryAdd(parentObject)
                        End If
                    End If
                    objectChain.Add(parentObject)
                Next
                Dim messageObject As LwcpObjectAnalogue = TryCast(objectChain.Last, LwcpObjectAnalogue)
                If messageObject IsNot Nothing Then
                    ' Reversing turns [root, a, b] for path "a.b" into [b, a, root].
                    ' AppendObjectPath is then applied innermost first, the same order a change
                    ' picks up path segments as it bubbles from the object up through each parent
                    ' to this root.
                    objectChain.Reverse()
                    For Each itmProperty In message.PropertyList
                        Dim lwcpProp = LwcpMessageProperty.Parse(itmProperty)
                        messageProperty = messageObject.GetProperty(lwcpProp.Name)
                        If messageProperty Is Nothing Then
                            Dim newObjectProperty = New LwcpPropertyAnalogue(lwcpProp.Name)
                            messageObject.ObjectProperties.TryAdd(newObjectProperty)
                            messageProperty = newObjectProperty
                        End If
                        ' The old value is the property's current value and the new one is the
                        ' parsed message value, so a property created just above reports its
                        ' initial value as old. "PropertyValue" is the property name the event
                        ' reports.
                        bubbleEventArgs = New BubblePropertyChangingEventArgs(Of String)(messageProperty, "PropertyValue", messageProperty.Value, lwcpProp.Value)
                        For Each itmO In objectChain
                            bubbleEventArgs = bubbleEventArgs.AppendObjectPath(itmO)
                        Next
                        updateEventArgs.Add(bubbleEventArgs)
                    Next
                End If
            End If
            Return updateEventArgs
        End Function


        ''' <summary>
        ''' Gets the lwcp root objects.
        ''' </summary>
        ''' <returns>IList(Of ILwcpMessageObject).</returns>
        Public Function GetLwcpRootObjects() As IList(Of ILwcpMessageObject) Implements ILwcpRoot.GetLwcpRootObjects
            Return (From item In Me.Children Select DirectCast(item, ILwcpMessageObject)).ToList
        End Function

        ''' <summary>
        ''' Gets the lwcp object path.
        ''' </summary>
        ''' <param name="objectPath">The object path.</param>
        ''' <returns>System.String.</returns>
        Public Function GetLwcpObjectPath(objectPath As String) As String Implements ILwcpRoot.GetLwcpObjectPath
            Return LwcpAnalogueRoot.GetLwcpObjectPath(Me, objectPath)
        End Function

        ''' <summary>
        ''' Gets the object value.
        ''' </summary>
        ''' <param name="path">The path.</param>
        ''' <returns>System.Object.</returns>
        Public Function GetObjectValue(path As String) As Object Implements ILwcpRoot.GetObjectValue
            Return LwcpAnalogueRoot.GetObjectValue(Me, path)
        End Function

        ''' <summary>
        ''' Gets the lwcp object.
        ''' </summary>
        ''' <param name="objectPath">The object path.</param>
        ''' <returns>ILwcpMessageObject.</returns>
        Public Function GetLwcpObject(objectPath As String) As ILwcpMessageObject Implements ILwcpRoot.GetLwcpObject
            Dim pathList = LwcpMessageBase.GetEnumeratedObjectPath(objectPath, False, "."c)
            Dim found As ILwcpMessageObject = Nothing
            ' Copy the current root object array.
            Dim tobjCol As IEnumerable(Of ILwcpMessageObject) = Me.Children.ToArray
            ' A missing segment stops the walk with found = Nothing, and an empty path also
            ' returns Nothing.
            For Each tNode In pathList
                found = tobjCol.GetChildByName(tNode)
                If found Is Nothing Then
                    ' If a key is not found, then there is no need to check any further levels.
                    Exit For
                End If
                ' Assign the found object as the "parent" object of the next 
                ' key, when progressing down the chain.
                tobjCol = found.GetChildren
            Next
            Return found
        End Function

        ''' <summary>
        ''' Gets the lwcp property.
        ''' </summary>
        ''' <param name="objectPath">The object path.</param>
        ''' <param name="propertyName">Name of the property.</param>
        ''' <returns>ILwcpMessageProperty.</returns>
        Public Function GetLwcpProperty(objectPath As String, propertyName As String) As ILwcpMessageProperty Implements ILwcpRoot.GetLwcpProperty
            Dim obj = GetLwcpObject(objectPath)
            If obj IsNot Nothing Then
                Return obj.GetProperty(propertyName)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Gets the lwcp property value.
        ''' </summary>
        ''' <param name="objectPath">The object path.</param>
        ''' <param name="propertyName">Name of the property.</param>
        ''' <returns>System.String.</returns>
        Public Function GetLwcpPropertyValue(objectPath As String, propertyName As String) As String Implements ILwcpRoot.GetLwcpPropertyValue
            Dim prop = GetLwcpProperty(objectPath, propertyName)
            If prop IsNot Nothing Then
                Return prop.Value
            Else
                ' A missing object or property gives String.Empty, the same result as an empty
                ' value.
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Sets the lwcp property value.
        ''' </summary>
        ''' <param name="objectPath">The object path.</param>
        ''' <param name="propertyName">Name of the property.</param>
        ''' <param name="propertyValue">The property value.</param>
        Public Sub SetLwcpPropertyValue(objectPath As String, propertyName As String, propertyValue As String) Implements ILwcpRoot.SetLwcpPropertyValue
            Dim prop = GetLwcpProperty(objectPath, propertyName)
            ' Does nothing when the object or property is missing; nothing is created.
            If prop IsNot Nothing Then
                prop.Value = propertyValue
            End If
        End Sub


#End Region

#Region "Shared Methods"

        ''' <summary>
        ''' Gets the object value.
        ''' </summary>
        ''' <param name="source">The source.</param>
        ''' <param name="objectPath">The object path.</param>
        ''' <returns>System.Object.</returns>
        Shared Function GetObjectValue(source As LwcpAnalogueRoot, objectPath As String) As Object
            ' Walks CLR properties by reflection starting at source, not LWCP object names. An
            ' empty path returns source itself, and any unresolved segment or Nothing value along
            ' the way returns Nothing.
            Dim blnGiveUp As Boolean
            Dim localPathList = objectPath.Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
            Dim t = source.GetType
            ' Init the return value.
            Dim retObj As Object = source
            For Each obj In localPathList
                Dim blnExpectingList As Boolean = False
                ' Get the child object.
                Dim prp = t.GetProperty(obj)
                If prp Is Nothing Then
                    ' Fallback to see if we are dealing with a default member.
                    Dim arrMems = t.GetDefaultMembers
                    Dim idx As Integer
                    If arrMems.Count > 0 AndAlso Integer.TryParse(obj, idx) Then
                        Dim defName = arrMems.First.Name
                        ' Use the name of the default member.
                        prp = t.GetProperty(defName, {GetType(Integer)})
                        blnExpectingList = True
                    End If
                End If
                If prp IsNot Nothing Then
                    ' The next segment is resolved against the declared property type, not the
                    ' runtime type of retObj, so members that exist only on a derived runtime type
                    ' are not found.
                    t = prp.PropertyType
                    If t IsNot Nothing Then
                        If Not blnExpectingList Then
                            retObj = prp.GetValue(retObj, {})
                        Else
                            retObj = prp.GetValue(retObj, {Integer.Parse(obj)})
                        End If
                        If retObj Is Nothing Then
                            blnGiveUp = True
                        End If
                    Else
                        blnGiveUp = True
                    End If
                Else
                    blnGiveUp = True
                End If
                If blnGiveUp Then
                    ' Assign the current return object to nothing, because we could have
                    ' gotten part way in the chain then found a property with the requested
                    ' name which returns Nothing - this would be a false positive.
                    retObj = Nothing
                    Exit For
                End If
            Next
            Return retObj
        End Function

        ''' <summary>
        ''' Gets the lwcp object path.
        ''' </summary>
        ''' <param name="source">The source.</param>
        ''' <param name="objectPath">The object path.</param>
        ''' <returns>System.String.</returns>
        Shared Function GetLwcpObjectPath(source As LwcpAnalogueRoot, objectPath As String) As String
            ' Walks the same reflection path as GetObjectValue but returns the full names of the
            ' objects reached through indexers, joined with "." characters. For "Children.0" it
            ' returns the full name of the first child, and plain property steps add nothing to
            ' the result.
            Dim blnGiveUp As Boolean
            Dim retVal As String = String.Empty
            Dim localPathList = objectPath.Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
            Dim t = source.GetType
            ' Init the return value.
            Dim retObj As Object = source
            For Each obj In localPathList
                Dim blnExpectingList As Boolean = False
                ' Get the child object.
                Dim prp = t.GetProperty(obj)
                If prp Is Nothing Then
                    ' Fallback to see if we are dealing with a default member.
                    Dim arrMems = t.GetDefaultMembers
                    Dim idx As Integer
                    If arrMems.Count > 0 AndAlso Integer.TryParse(obj, idx) Then
                        Dim defName = arrMems.First.Name
                        ' Use the name of the default member.
                        prp = t.GetProperty(defName, {GetType(Integer)})
                        blnExpectingList = True
                    End If
                End If
                If prp IsNot Nothing Then
                    t = prp.PropertyType
                    If t IsNot Nothing Then
                        If Not blnExpectingList Then
                            retObj = prp.GetValue(retObj, {})
                        Else
                            retObj = prp.GetValue(retObj, {Integer.Parse(obj)})
                            Dim queueObject = TryCast(retObj, LwcpObjectAnalogue)
                            If queueObject IsNot Nothing Then
                                retVal &= queueObject.FullName.ToString
                                retVal &= "."
                            End If
                        End If
                        If retObj Is Nothing Then
                            blnGiveUp = True
                        End If
                    Else
                        blnGiveUp = True
                    End If
                Else
                    blnGiveUp = True
                End If
                ' Only retObj is cleared on giving up, so retVal keeps the names collected before
                ' the unresolved segment.
                If blnGiveUp Then
                    ' Assign the current return object to nothing, because we could have
                    ' gotten part way in the chain then found a property with the requested
                    ' name which returns Nothing - this would be a false positive.
                    retObj = Nothing
                    Exit For
                End If
            Next
            ' Strip off the trailing separator character.
            If Not retVal.IsNullOrEmpty Then retVal = retVal.Remove(retVal.Length - 1, 1)
            Return retVal
        End Function
#End Region
        ''' <summary>
        ''' Gets child objects of the current instance.
        ''' </summary>
        ''' <returns>IEnumerable(Of ILwcpMessageObject).</returns>
        Public Function GetChildren() As IEnumerable(Of ILwcpMessageObject) Implements ILwcpMessageObject.GetChildren
            ' This is a deferred query that enumerates the live collection each time it is
            ' iterated, unlike the lists built by LwcpMessageObjectChildrenAsList and
            ' GetLwcpRootObjects.
            Return (From item In Me.Children Select DirectCast(item, ILwcpMessageObject))
        End Function

        ''' <summary>
        ''' Gets the child.
        ''' </summary>
        ''' <param name="fullName">The full name.</param>
        ''' <returns>ILwcpMessageObject.</returns>
        Public Function GetChild(fullName As String) As ILwcpMessageObject Implements ILwcpMessageObject.GetChild
            Return Me.Children.FindChildObject(fullName)
        End Function


        ''' <summary>
        ''' Gets the properties of the current instance.
        ''' </summary>
        ''' <returns>IEnumerable(Of ILwcpMessageProperty).</returns>
        Public Function GetProperties() As IEnumerable(Of ILwcpMessageProperty) Implements ILwcpMessageObject.GetProperties
            ' The root holds objects only, so it has no properties: an empty list here and Nothing
            ' from GetProperty.
            Return New List(Of ILwcpMessageProperty)
        End Function

        ''' <summary>
        ''' Gets the property.
        ''' </summary>
        ''' <param name="fullName">The full name.</param>
        ''' <returns>ILwcpMessageProperty.</returns>
        Public Function GetProperty(fullName As String) As ILwcpMessageProperty Implements ILwcpMessageObject.GetProperty
            Return Nothing
        End Function

        ''' <summary>
        ''' Serializes the current instance.
        ''' </summary>
        ''' <returns>System.String.</returns>
        Public Function Serialize() As String Implements ILwcpMessageObject.Serialize
            Return String.Empty
        End Function
    End Class

End Namespace

#End If
