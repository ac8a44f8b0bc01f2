' Holds the top of a tree of LWCP objects exchanged with the coprocessor, and guards its own name
' and id with a reader-writer lock. SeedUpdate parses a message, finds or creates the top-level
' child named by the first path segment, and passes the whole message to it. ExecuteUpdate
' resolves the message's path through FindObject, which creates missing nested objects but only
' beneath an existing top-level child. When that child is absent, ExecuteUpdate raises
' FoundUnseededObject and searches again, so a handler that seeds the object lets the update go
' ahead. Reflection helpers walk dotted paths through properties and Integer indexers.
Imports NLog

Namespace Lwcp.DataRoot

    ''' <summary>
    ''' Object that represents data transmitted back and forth with the CoProcessor.
    ''' </summary>
    <Sap2.SapObject()> _
    Public Class LwcpRoot : Inherits Sap2.SapObject : Implements ILwcpRoot : Implements ILwcpMessageObject


        ''' <summary>
        ''' Declared WithEvents so the SubObjectAdded and SubObjectRemoved handlers near the end of
        ''' the class are wired to it. The constructor creates it, and Children hands out this same
        ''' instance.
        ''' </summary>
        Protected WithEvents m_ObjectChildren As Sap2.SapObjectList(Of ILwcpObject)

        ''' <summary>
        ''' Read and written only under m_Threadlocker. The constructor does not set it, so it stays
        ''' Nothing until a Name or FullName assignment.
        ''' </summary>
        Protected m_Name As String


        Protected m_Id As String


        ''' <summary>
        ''' ReaderWriterLockSlim defaults to no recursion, so a thread that already holds this lock
        ''' and enters it again gets a LockRecursionException. The accessors therefore each take the
        ''' lock once and release it before returning.
        ''' </summary>
        Protected m_Threadlocker As New System.Threading.ReaderWriterLockSlim

#Region "Event defs"

        Public Event _devNewDeviceName As EventHandler Implements ILwcpRoot._devNewDeviceName

#End Region


        ''' <summary>
        ''' One logger is shared by all instances and named after the class's full type name.
        ''' </summary>
        Protected Shared sm_Logger As Logger = LogManager.GetLogger(GetType(LwcpRoot).FullName)


        ''' <summary>
        ''' Name and Id are read under a single read lock, so the returned pair comes from the same
        ''' moment even while another thread is writing.
        ''' </summary>
        Public Property FullName As LwcpMessageObjectFullName Implements ILwcpMessageObject.FullName
            Get
                Dim nameValue As String = String.Empty
                Dim idValue As String = String.Empty

                ' A timeout of -1 waits indefinitely. If the lock is somehow not entered, both
                ' parts stay empty strings.
                If Me.m_Threadlocker.TryEnterReadLock(-1) Then
                    nameValue = Me.m_Name
                    idValue = Me.m_Id
                    Me.m_Threadlocker.ExitReadLock()
                End If

                Dim returnValue As New LwcpMessageObjectFullName(nameValue, idValue)

                Return returnValue
            End Get
            Set(value As LwcpMessageObjectFullName)
                ' Name and Id are written under one lock acquisition, so readers see both or neither.
                Dim newName As String = value.Name
                Dim newId As String = value.Id

                If Me.m_Threadlocker.TryEnterWriteLock(-1) Then
                    ' Fields are written only when either part differs. Setting an equal value
                    ' still takes and releases the write lock.
                    If Me.m_Name <> newName OrElse Me.m_Id <> newId Then
                        Me.m_Name = newName
                        Me.m_Id = newId
                    End If
                    Me.m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The identifier is the FullName string, or "0" when that string is empty, for example on
        ''' a fresh root whose name and id are both unset.
        ''' </summary>
        Public Overrides ReadOnly Property SapId As String
            Get
                Dim returnValue As String = FullName.ToString

                If returnValue.IsNullOrEmpty Then
                    returnValue = "0"
                End If

                Return returnValue
            End Get
        End Property

#Region " Name Property"

        Public Property Name As String Implements ILwcpMessageObject.Name
            Get
                Dim returnValue As String = String.Empty

                If Me.m_Threadlocker.TryEnterReadLock(-1) Then
                    returnValue = Me.m_Name
                    Me.m_Threadlocker.ExitReadLock()
                End If

                Return returnValue
            End Get
            Set(value As String)
                If Me.m_Threadlocker.TryEnterWriteLock(-1) Then
                    Me.m_Name = value
                    Me.m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

#End Region

#Region "Id property."


        Public Property Id As String Implements ILwcpMessageObject.Id
            Get
                Dim returnValue As String = String.Empty

                If Me.m_Threadlocker.TryEnterReadLock(-1) Then
                    returnValue = Me.m_Id
                    Me.m_Threadlocker.ExitReadLock()
                End If

                Return returnValue
            End Get
            Set(value As String)
                If Me.m_Threadlocker.TryEnterWriteLock(-1) Then
                    Me.m_Id = value
                    Me.m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

#End Region

#Region "Children property."

        ''' <summary>
        ''' Returns a new List built by casting each child. Adding to or removing from that list
        ''' leaves Children unchanged.
        ''' </summary>
        Private ReadOnly Property ILwcpMessageObject_Children As IList(Of ILwcpMessageObject) Implements ILwcpMessageObject.Children
            Get
                Return Me.Children.Cast(Of ILwcpMessageObject)().ToList()
            End Get
        End Property

        ''' <summary>
        ''' Builds a fresh concurrent collection on each call, so callers get a snapshot taken at
        ''' the time of the call.
        ''' </summary>
        Private ReadOnly Property ILwcpRoot_Children As Collections.Concurrent.Generic.IConcurrentCollection(Of ILwcpMessageObject) Implements ILwcpRoot.Children
            Get
                Dim returnValue As Collections.Concurrent.Generic.IConcurrentCollection(Of ILwcpMessageObject) _
                    = New Collections.Concurrent.Generic.SAConcurrentCollection(Of ILwcpMessageObject)

                For Each itm As ILwcpMessageObject In Me.Children
                    returnValue.Add(itm)
                Next

                Return returnValue
            End Get
        End Property

        ''' <summary>
        ''' The attribute lists LwcpObject as the sub-object type for this list.
        ''' GetSapSubObjectLists publishes the same list under the key "Children".
        ''' </summary>
        <Sap2.SapSubObjectList(New Type() {GetType(LwcpObject)})> _
        Public ReadOnly Property Children As Sap2.SapObjectList(Of ILwcpObject)
            Get
                Return m_ObjectChildren
            End Get
        End Property
#End Region

#Region "Constructor(s)"

        ''' <summary>
        ''' The write lock is taken even during construction, and the list is created before any
        ''' handler could touch it.
        ''' </summary>
        Public Sub New()
            If Me.m_Threadlocker.TryEnterWriteLock(-1) Then
                Me.m_Id = String.Empty

                Me.m_ObjectChildren = New Sap2.SapObjectList(Of ILwcpObject)

                m_Threadlocker.ExitWriteLock()

            End If

        End Sub

#End Region

        ''' <summary>
        ''' Parses the raw update string and hands the message to the shared overload with this root
        ''' as the target.
        ''' </summary>
        Public Overridable Sub SeedUpdate(update As String) Implements ILwcpRoot.SeedUpdate

            SeedUpdate(Me, LwcpMessage.Parse(update))

        End Sub

        Protected Shared Sub SeedUpdate(ByRef target As LwcpRoot, message As LwcpMessage)
            If message IsNot Nothing Then
                Dim objectNameString As String
                Dim objectToSeed As ILwcpObject = Nothing
                Dim objectFullName As LwcpMessageObjectFullName

                ' Only the first path segment picks the top-level child. An empty object path uses
                ' "." as the name for both lookup and creation.
                If message.ObjectPath.Length > 0 Then
                    objectNameString = message.GetEnumeratedObjectPath(False).First
                Else
                    objectNameString = "."
                End If

                For Each itm As ILwcpObject In target.Children
                    ' Children match when their FullName string equals the segment, ignoring case.
                    If String.Equals(itm.FullName.ToString, objectNameString, StringComparison.OrdinalIgnoreCase) Then
                        objectToSeed = itm
                        Exit For
                    End If
                Next


                ' A new object is built by StaticObject from the segment string, and its FullName
                ' is parsed from the same string, so a later seed with the same segment finds it.
                If objectToSeed Is Nothing Then
                    'We didn't find the object make it and set the full name.
                    objectFullName = LwcpMessageObjectFullName.Parse(objectNameString)
                    objectToSeed = StaticObject.GetNewObject(objectNameString)
                    objectToSeed.FullName = objectFullName

                    target.Children.TryAdd(objectToSeed, Nothing)
                End If

                'Seed The object.
                objectToSeed.UpdateObject(message, LwcpSymbol.UPDATE_DATATYPES.STRING)

            End If

        End Sub

        ''' <summary>
        ''' Walks the message path one segment at a time. The first segment must name an existing
        ''' top-level child, or the walk is marked invalid and Nothing is returned. Deeper segments
        ''' create a plain LwcpObject when missing. For "A.B.C", if A exists but lacks B, B is
        ''' created under A and C under B, and C is returned. With no segments, the root itself is
        ''' the last entry and is returned.
        ''' </summary>
        Private Function FindObject(message As LwcpMessage) As Sap2.ISapObject
            Dim objectToSeed As ILwcpObject = Nothing
            Dim objectsLoaded As New List(Of Object)
            Dim returnValue As Sap2.ISapObject = Nothing
            Dim invalid As Boolean = False

            objectsLoaded.Add(Me)

            If message IsNot Nothing Then

                'In this loop, we want to keep loading objects into our list.
                ' Saving each object willnot only serve as a reference to that object,
                ' but when iered with the rest of the objects in the list it will serve
                ' as the full path of the object we will be seeding.
                For Each spath As String In message.GetEnumeratedObjectPath(False)
                    ' A count of 1 means only the root is loaded, so this is the first segment.
                    If objectsLoaded.Count = 1 Then
                        objectToSeed = Me.Children.FindChildObject(spath)
                        If objectToSeed Is Nothing Then
                            invalid = True
                        End If
                    Else
                        'Otherwise, we have loaded in more than just our first node.
                        'At this point, we will veloidate it based on the last node
                        ' in the list.

                        Dim tempObjectToSeed As ILwcpObject = TryCast(objectsLoaded.Last, ILwcpObject)

                        ' After a failed first segment, the last entry is Nothing, the cast fails,
                        ' and invalid stays set for every later segment.
                        If tempObjectToSeed IsNot Nothing Then
                            objectToSeed = tempObjectToSeed.ObjectChildren.FindChildObject(spath)

                            If objectToSeed Is Nothing Then
                                'We didnot find an object with that name/index.
                                objectToSeed = New LwcpObject(spath)

                                tempObjectToSeed.ObjectChildren.TryAdd(objectToSeed, Nothing)
                            End If
                        Else
                            invalid = True
                        End If

                    End If

                    ' Nothing is appended too, which is why the next iteration's cast fails after
                    ' a miss.
                    objectsLoaded.Add(objectToSeed)
                Next

                'Seed The object.
                If Not invalid Then
                    returnValue = TryCast(objectsLoaded.Last, Sap2.ISapObject)
                End If

            End If

            Return returnValue

        End Function
        ''' <summary>
        ''' Returns a new list each call, not the live collection.
        ''' </summary>
        Public Function GetLwcpRootObjects() As IList(Of ILwcpMessageObject) Implements ILwcpRoot.GetLwcpRootObjects
            Return Me.Children.Cast(Of ILwcpMessageObject).ToList
        End Function

        Public Function GetLwcpObjectPath(objectPath As String) As String Implements ILwcpRoot.GetLwcpObjectPath
            Return GetLwcpObjectPath(Me, objectPath)
        End Function

        Public Function GetObjectValue(path As String) As Object Implements ILwcpRoot.GetObjectValue
            Return GetObjectValue(Me, path)
        End Function

        ''' <summary>
        ''' Follows names one level at a time with GetChildByName. A missing segment stops the walk
        ''' and returns Nothing, and so does an empty path, because the loop never runs.
        ''' </summary>
        Public Function GetLwcpObject(objectPath As String) As ILwcpMessageObject Implements ILwcpRoot.GetLwcpObject
            Dim pathParts As IList(Of String) = LwcpMessageBase.GetEnumeratedObjectPath(objectPath, False, "."c)
            Dim returnKey As ILwcpMessageObject = Nothing
            Dim tempList As IEnumerable(Of ILwcpMessageObject) = Me.Children.ToArray()

            For Each str As String In pathParts
                returnKey = tempList.GetChildByName(str)

                If returnKey Is Nothing Then
                    Exit For
                Else
                    tempList = returnKey.GetChildren()
                End If
            Next

            Return returnKey
        End Function

        ''' <summary>
        ''' Returns Nothing when the object path does not resolve, without asking any object.
        ''' </summary>
        Public Function GetLwcpProperty(objectPath As String, propertyName As String) As ILwcpMessageProperty
            Dim targetObject As ILwcpMessageObject = Me.GetLwcpObject(objectPath)
            Dim returnKey As ILwcpMessageProperty

            If targetObject IsNot Nothing Then
                returnKey = targetObject.GetProperty(propertyName)
            Else
                returnKey = Nothing
            End If

            Return returnKey
        End Function

        ''' <summary>
        ''' An unresolved object or property gives an empty string, indistinguishable from a
        ''' property whose value is empty.
        ''' </summary>
        Public Function GetLwcpPropertyValue(objectPath As String, propertyName As String) As String Implements ILwcpRoot.GetLwcpPropertyValue
            Dim propertyKey As ILwcpMessageProperty = Me.GetLwcpProperty(objectPath, propertyName)
            Dim returnValue As String

            If propertyKey IsNot Nothing Then
                returnValue = propertyKey.Value
            Else
                returnValue = String.Empty
            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' When the object or property cannot be found, the call does nothing and reports nothing.
        ''' </summary>
        Public Sub SetLwcpPropertyValue(objectPath As String, propertyName As String, propertyValue As String) Implements ILwcpRoot.SetLwcpPropertyValue
            Dim property01 As ILwcpMessageProperty = Me.GetLwcpProperty(objectPath, propertyName)

            If property01 IsNot Nothing Then
                property01.Value = propertyValue
            End If
        End Sub

#Region " Shared Methods "
        ''' <summary>
        ''' The indexer's value at the segment's number; Nothing when the segment is not a number
        ''' or the indexer has no item there.
        ''' </summary>
        Private Shared Function GetIndexedValue(indexer As System.Reflection.PropertyInfo, target As Object, segment As String) As Object
            Dim index As Integer
            If Not Integer.TryParse(segment, index) Then Return Nothing
            Try
                ' The index is passed as the indexer's single argument. An exception thrown inside
                ' the indexer's getter, such as an out-of-range index, arrives wrapped in
                ' TargetInvocationException and becomes Nothing. Other exceptions propagate.
                Return indexer.GetValue(target, {index})
            Catch ex As System.Reflection.TargetInvocationException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Splits the path on dots and drops empty segments, so an empty path returns the source
        ''' itself. Each segment is tried first as a public property name. Otherwise it is used as
        ''' an index into the type's first default member, looked up as an Integer-indexed property.
        ''' For "Children.0.Name", Children is read, then "0" indexes the list if its type declares
        ''' such a default property, then Name is read from the item. Any failure returns Nothing.
        ''' </summary>
        Public Shared Function GetObjectValue(source As LwcpRoot, objectPath As String) As Object
            Dim properties As String() = objectPath.Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
            Dim currentObject As Object = source
            Dim returnValue As Object
            Dim currentType As Type = source.GetType
            Dim objectEnded As Boolean
            Dim targetProperty As System.Reflection.PropertyInfo
            Dim hasIndexer As Boolean

            For Each proName As String In properties
                hasIndexer = False
                'Don't look for defaults if we have an index already.
                targetProperty = currentType.GetProperty(proName)

                If targetProperty Is Nothing Then
                    Dim defaultMembers() As System.Reflection.MemberInfo = currentType.GetDefaultMembers()
                    ' GetDefaultMembers reports the member named by the type's
                    ' DefaultMemberAttribute, and only the first one is used.
                    If defaultMembers.Count > 0 Then
                        Dim defaultProperty As String = defaultMembers.First().Name

                        ' A non-numeric segment that matches no property ends the walk and
                        ' returns Nothing when the type has an Integer indexer.
                        targetProperty = currentType.GetProperty(defaultProperty, {GetType(Integer)})

                        hasIndexer = True

                    End If
                End If


                If targetProperty IsNot Nothing Then

                    ' Later segments resolve against the property's declared type, not the runtime
                    ' type of the value, so a property that exists only on a derived class is not
                    ' found.
                    currentType = targetProperty.PropertyType

                    If currentType IsNot Nothing Then
                        If Not hasIndexer Then
                            currentObject = targetProperty.GetValue(currentObject, {})
                        Else
                            currentObject = GetIndexedValue(targetProperty, currentObject, proName)
                        End If

                        If currentObject Is Nothing Then
                            objectEnded = True
                        End If
                    Else
                        objectEnded = True
                    End If
                Else
                    'We didn't find the property, lets get outta here!
                    objectEnded = True
                End If

                ' Any failed step clears the result, so a partial walk never returns an
                ' intermediate object.
                If objectEnded Then
                    currentObject = Nothing
                    Exit For
                End If
            Next

            returnValue = currentObject

            Return returnValue

        End Function

        ''' <summary>
        ''' Walks the path the same way as GetObjectValue, but records the FullName of each
        ''' LwcpObject reached through an indexer, joined with dots. Segments resolved as named
        ''' properties add nothing. For "Children.2.Children.0", reaching items whose full names are
        ''' "X" and "Y" gives "X.Y". When a segment fails, the text built so far is still returned.
        ''' </summary>
        Public Shared Function GetLwcpObjectPath(source As LwcpRoot, objectPath As String) As String
            Dim pathString As String = String.Empty
            Dim properties As String() = objectPath.Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
            Dim currentObject As Object = source
            Dim currentType As Type = source.GetType
            Dim objectEnded As Boolean
            Dim targetProperty As System.Reflection.PropertyInfo
            Dim hasIndexer As Boolean
            Dim defaultProperty As String
            Dim currentLwcpObject As LwcpObject

            For Each proName As String In properties
                hasIndexer = False
                'Don't look for defaults if we have an index already.
                targetProperty = currentType.GetProperty(proName)

                If targetProperty Is Nothing Then
                    Dim defaultMembers() As System.Reflection.MemberInfo = currentType.GetDefaultMembers()
                    If defaultMembers.Count > 0 Then
                        defaultProperty = defaultMembers.First().Name

                        targetProperty = currentType.GetProperty(defaultProperty, {GetType(Integer)})

                        hasIndexer = True

                    End If
                End If


                If targetProperty IsNot Nothing Then

                    currentType = targetProperty.PropertyType

                    If currentType IsNot Nothing Then
                        If Not hasIndexer Then
                            currentObject = targetProperty.GetValue(currentObject, {})
                        Else
                            currentObject = GetIndexedValue(targetProperty, currentObject, proName)

                            currentLwcpObject = TryCast(currentObject, LwcpObject)

                            ' Items that are not LwcpObject instances, including other ILwcpObject
                            ' implementations, are indexed through without adding to the path.
                            If currentLwcpObject IsNot Nothing Then
                                pathString &= currentLwcpObject.FullName.ToString
                                pathString &= "."
                            End If

                        End If

                        If currentObject Is Nothing Then
                            objectEnded = True
                        End If
                    Else
                        objectEnded = True
                    End If
                Else
                    'We didn't find the property, lets get outta here!
                    objectEnded = True
                End If

                If objectEnded Then
                    currentObject = Nothing
                    Exit For
                End If
            Next

            ' Each appended name ends with a dot, so the last character is always a trailing dot,
            ' and it is removed here.
            If Not pathString.IsNullOrEmpty Then
                pathString = pathString.Remove(pathString.Length - 1, 1)
            End If

            Return pathString

        End Function

#End Region

        ''' <summary>
        ''' A lazy cast over the live list, so enumeration reflects the children at the time it
        ''' runs.
        ''' </summary>
        Public Function GetChildren() As IEnumerable(Of ILwcpMessageObject) Implements ILwcpMessageObject.GetChildren
            Return Children.Cast(Of ILwcpMessageObject)()
        End Function

        Public Function GetChild(name As String) As ILwcpMessageObject Implements ILwcpMessageObject.GetChild
            Return Me.GetChildren.GetChildByName(name)
        End Function

        ''' <summary>
        ''' The root has no message properties of its own, so it returns an empty list here and
        ''' Nothing from GetProperty.
        ''' </summary>
        Public Function GetProperties() As IEnumerable(Of ILwcpMessageProperty) Implements ILwcpMessageObject.GetProperties
            Return New List(Of ILwcpMessageProperty)
        End Function

        Public Function GetProperty(fullName As String) As ILwcpMessageProperty Implements ILwcpMessageObject.GetProperty
            Return Nothing
        End Function

        Public Function Serialize() As String Implements IDataRoot.Serialize
            Return String.Empty
        End Function

        ''' <summary>
        ''' Both list events are forwarded to the base class helpers with the flag set to False.
        ''' </summary>
        Private Sub m_ObjectChildren_SubObjectAdded(sender As Object, e As Sap2.SubObjectAddRemoveEventArgs) Handles m_ObjectChildren.SubObjectAdded
            _SubObjectAdded(sender, e, False)
        End Sub

        Private Sub m_ObjectChildren_SubObjectRemoved(sender As Object, e As Sap2.SubObjectAddRemoveEventArgs) Handles m_ObjectChildren.SubObjectRemoved
            _SubObjectRemoved(sender, e, False)
        End Sub

        ''' <summary>
        ''' Dictionary.Add throws if the base dictionary already contains a "Children" key.
        ''' </summary>
        Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
            Dim returnValue As Dictionary(Of String, IEnumerable) = MyBase.GetSapSubObjectLists

            returnValue.Add("Children", Me.Children)

            Return returnValue
        End Function

        ''' <summary>
        ''' Executes the logic for the update recieved.  
        ''' The update will depend on what it is so check your flow.
        ''' </summary>
        ''' <param name="update">An LWCP/SAP Formatted Message</param>
        Public Overridable Function ExecuteUpdate(update As MessageReceivedEventArgs(Of LwcpMessage)) As IList(Of SapObjectPropertyChangedEventArgs) Implements ILwcpRoot.ExecuteUpdate
            Dim propertiesChanged As List(Of String)
            Dim returnValue As New List(Of SapObjectPropertyChangedEventArgs)
            Dim targetObject As Sap2.ISapObject = Nothing
            Dim property01 As LwcpMessageProperty
            Dim message As LwcpMessage = update.TypedMessage

            If message IsNot Nothing Then

                ' A miss here means the first path segment named no existing top-level child.
                targetObject = FindObject(message)

                If targetObject Is Nothing Then
                    'Alert our interested parties.
                    Dim unseededObjectArgs As New MessageReceivedEventArgs(Of LwcpMessage)(message)

                    sm_Logger.Debug("Found an Lwcp object that was not seeded - " & message.ObjectPath)

                    ' The event is raised synchronously, so any handler has finished before the
                    ' second search runs.
                    OnFoundUnseededObject(unseededObjectArgs)

                    targetObject = FindObject(message)
                End If

            End If

            ' If the object still cannot be found, no properties are applied and an empty list is
            ' returned. A non-Nothing target implies the message was not Nothing.
            If targetObject IsNot Nothing Then
                TryCast(targetObject, LwcpObject)?.Verify()
                ' Each entry is parsed into a name and value. The object reports which property
                ' names actually changed, and each becomes one change record.
                For Each propString As String In message.PropertyList
                    property01 = LwcpMessageProperty.Parse(propString)

                    propertiesChanged = targetObject.SetPropertyValueByName(property01.Name, property01.Value)

                    For Each propName As String In propertiesChanged
                        returnValue.Add(New SapObjectPropertyChangedEventArgs(targetObject, propName, Nothing))
                    Next

                    ' What the device reports is verified; a property held in the object's own
                    ' list (not one of its typed properties) takes the value there.
                    Dim heldProperty As LwcpProperty = TryCast(TryCast(targetObject, ILwcpObject)?.Properties.GetPropertyByName(property01.Name), LwcpProperty)
                    If heldProperty IsNot Nothing Then
                        ' A record is added only when the held value really differs, but Verify is
                        ' called either way.
                        If heldProperty.Value <> property01.Value Then
                            heldProperty.Value = property01.Value
                            returnValue.Add(New SapObjectPropertyChangedEventArgs(heldProperty, "Value", Nothing))
                        End If
                        heldProperty.Verify()
                    End If

                Next

            End If


            Return returnValue

        End Function

        ''' <summary>
        ''' The value is cleaned before comparing. FullName is accepted but ignored, and Name and Id
        ''' change only when different. The returned list holds the name exactly as passed: ("name",
        ''' "X") with Name "Y" returns ["name"], and an unchanged value or an unknown name returns
        ''' an empty list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Dim propertyAltered As Boolean = False
            Dim cleanString As String = LwcpMessageProperty.CleanString(value)


            If String.Equals(PropertyName, "FullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                If Me.Name <> cleanString Then
                    Me.Name = cleanString

                    propertyAltered = True
                End If
            ElseIf String.Equals(PropertyName, "Id", StringComparison.OrdinalIgnoreCase) Then
                If Me.Id <> cleanString Then
                    Me.Id = cleanString

                    propertyAltered = True
                End If
            End If

            Dim returnValue As New List(Of String)

            If propertyAltered Then
                returnValue.Add(PropertyName)
            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' Names match ignoring case. Any Nothing result falls through to the base lookup,
        ''' including Name on a root whose name was never set.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing

            If String.Equals(propertyName, "FullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.FullName
            ElseIf String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Name
            ElseIf String.Equals(propertyName, "Id", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Id
            ElseIf String.Equals(propertyName, "Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Children
            ElseIf String.Equals(propertyName, Sap2.SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.FriendlyName
            End If

            If returnValue Is Nothing Then
                returnValue = GetBasePropertyValueByName(propertyName)
            End If

            Return returnValue
        End Function

#Region "Events & Raising those events"

        ''' <summary>
        ''' Raised from ExecuteUpdate while an update is in progress, on the caller's thread.
        ''' </summary>
        Public Event FoundUnseededObject As EventHandler(Of MessageReceivedEventArgs(Of LwcpMessage))

        Protected Sub OnFoundUnseededObject(e As MessageReceivedEventArgs(Of LwcpMessage))
            RaiseEvent FoundUnseededObject(Me, e)
        End Sub
#End Region
    End Class

End Namespace
