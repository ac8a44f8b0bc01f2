Imports System.Reflection
Imports SeltaVo.ComponentModel
Imports SeltaVo.Threading
Imports SeltaVo.Pathfinder.Lwcp.Analogues
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot

    ''' <summary>
    ''' Demonstrate as concrete type the behavior provided to derived types through the queried static object analogue type.
    ''' </summary>
    <SapObject()>
    Public MustInherit Class StaticObjectAnalogue
        Implements ILwcpObjectAnalogue

        ''' <summary>
        ''' The object that provides the thread synchronization support.
        ''' </summary>
        Protected m_ThreadLocker As System.Threading.ReaderWriterLockSlim

        ''' <summary>
        ''' Provides the object that provides the thread synchronization support.
        ''' </summary>
        Public ReadOnly Property ThreadLocker As System.Threading.ReaderWriterLockSlim Implements IThreadsafeBubblingNotifier.ThreadLocker
            Get
                Return Me.m_ThreadLocker
            End Get
        End Property

        ''' <summary>
        ''' Create a new instance of the static object analogue.
        ''' </summary>
        Public Sub New()
            Me.m_ThreadLocker = New System.Threading.ReaderWriterLockSlim

            ' With an infinite timeout this waits until the lock is held. If it ever returned
            ' False, both collections would stay Nothing.
            Dim locked As Boolean = Me.m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite)
            If (locked) Then

                Me.m_ObjectId = String.Empty
                ' Assigning the WithEvents fields attaches the Handles methods, so events from
                ' children and properties bubble through this object from construction on.
                Me.m_ObjectChildren = New SeltaVo.Collections.Concurrent.Generic.BubblingNotifyingCollection(Of ILwcpObjectAnalogue)
                Me.m_ObjectProperties = New SeltaVo.Collections.Concurrent.Generic.BubblingNotifyingCollection(Of LwcpPropertyAnalogue)

                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' The static logging provider repository object.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(StaticObjectAnalogue).FullName)

        ''' <summary>
        ''' The unique name(LWCP message object id) for this object.
        ''' </summary>
        Private m_ObjectId As String

#Region "INotify"

        ''' <summary>
        ''' The collection of sub objects (Children) owned directly by this LWCP object.
        ''' </summary>
        Protected WithEvents m_ObjectChildren As SeltaVo.Collections.Concurrent.Generic.BubblingNotifyingCollection(Of ILwcpObjectAnalogue)

        ''' <summary>
        ''' The collection of properties owned directly by this LWCP object.
        ''' </summary>
        Private WithEvents m_ObjectProperties As SeltaVo.Collections.Concurrent.Generic.BubblingNotifyingCollection(Of LwcpPropertyAnalogue)

        ''' <summary>
        ''' The path is appended before our own event is raised, and cancellation is read from the
        ''' appended arguments afterwards. This lets handlers above this object veto a child's
        ''' change, and the veto is passed back to the original arguments.
        ''' </summary>
        Private Sub m_ObjectChildren_BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs) Handles m_ObjectChildren.BubblePropertyChanging
            ' Re-bubble the bubbling event providing our current self (compound object path).
            Dim bubbling As IBubblePropertyChangingEventArgs = e.AppendObjectPath(Me)

            Me.OnBubblePropertyChanging(bubbling)

            If DirectCast(bubbling, IPropertyChangingEventArgs).Cancelled Then
                ' We need to inform the original producer that the bubbling event source has indicated a cancelation.
                DirectCast(e, IPropertyChangingEventArgs).Cancel()
            End If
        End Sub

        Private Sub m_ObjectChildren_BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs) Handles m_ObjectChildren.BubblePropertyChanged
            ' Re-bubble the bubbling event providing our current self (compound object path).
            Me.OnBubblePropertyChanged(e.CopyAndAppendObjectPath(Me))
        End Sub

        ''' <summary>
        ''' The same cancellation relay applies to changes raised by this object's own defined
        ''' properties.
        ''' </summary>
        Private Sub m_ObjectProperties_BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs) Handles m_ObjectProperties.BubblePropertyChanging
            ' Re-bubble the bubbling event providing our current self (compound object path).
            Dim bubbling As IBubblePropertyChangingEventArgs = e.AppendObjectPath(Me)

            Me.OnBubblePropertyChanging(bubbling)

            If DirectCast(bubbling, IPropertyChangingEventArgs).Cancelled Then
                ' We need to inform the original producer that the bubbling event source has indicated a cancelation.
                DirectCast(e, IPropertyChangingEventArgs).Cancel()
            End If
        End Sub

        Private Sub m_ObjectProperties_BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs) Handles m_ObjectProperties.BubblePropertyChanged
            ' Re-bubble the bubbling event providing our current self (compound object path).
            Me.OnBubblePropertyChanged(e.CopyAndAppendObjectPath(Me))
        End Sub

        Public Event BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs) Implements IBubbleNotifyPropertyChanged.BubblePropertyChanged

        Public Event BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs) Implements IBubbleNotifyPropertyChanging.BubblePropertyChanging

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As IPropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        Public Event PropertyChanging(ByVal sender As Object, ByVal e As IPropertyChangingEventArgs) Implements INotifyPropertyChanging.PropertyChanging

        Protected Overridable Sub OnPropertyChanging(ByVal e As IPropertyChangingEventArgs)
            RaiseEvent PropertyChanging(Me, e)
        End Sub

        Protected Overridable Sub OnPropertyChanged(ByVal e As IPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, e)
        End Sub

        Protected Overridable Sub OnBubblePropertyChanging(ByVal e As IBubblePropertyChangingEventArgs)
            RaiseEvent BubblePropertyChanging(Me, e)
        End Sub

        Protected Overridable Sub OnBubblePropertyChanged(ByVal e As IBubblePropertyChangedEventArgs)
            RaiseEvent BubblePropertyChanged(Me, e)
        End Sub

#End Region

#Region "ILwcpObjectAnalogue"

        ''' <summary>
        ''' The full name (object type name and id) of this object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")>
        Public Property FullName() As LwcpMessageObjectFullName Implements ILwcpMessageObject.FullName

            Get
                ' Provide full name.
                Dim objectFullName = New LwcpMessageObjectFullName(Me.GetType.Name, Me.Id)
                ' The full name is rebuilt on every read from the runtime type name and Id. A
                ' derived class's name is therefore its object type name, and it is what
                ' UpdateObject compares against.
                Return objectFullName
            End Get

            Set(value As LwcpMessageObjectFullName)
                ' Check if our current state is already the same as the provided value.
                If (Me.Id Is Nothing) OrElse (Me.Id <> value.Id) Then
                    ' Reset the state of this object.
                    Me.Id = value.Id
                End If
            End Set

        End Property

        ''' <summary>
        ''' The basic name of the instanced object type.
        ''' </summary>
        ''' <remarks></remarks>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")>
        Property Name As String Implements ILwcpMessageObject.Name
            Get
                ' Provide syntax object's name (warning the variable name might not match syntax object name'

                Return Me.GetType.Name

            End Get
            Set(value As String)
            End Set
        End Property

        ''' <summary>
        ''' Defines a symbolic ID for this object (object tree path).
        ''' </summary>
        ''' <remarks></remarks>
        <SapObjectId()>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")>
        Property Id() As String Implements ILwcpMessageObject.Id

            Get
                ' Provide object syntax Id.

                Dim objectId As String = String.Empty

                ' Execute the lambda action on a read lock.
                Me.ThreadLocker.TryDuringReadLock(
                    Function() Me.m_ObjectId,
                    objectId,
                    System.Threading.Timeout.Infinite
                )

                ' This stays String.Empty if the read lock is not obtained.
                Return objectId

            End Get
            Set(value As String)
            End Set
        End Property

        ''' <summary>
        ''' Gets the child objects.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Children As IList(Of ILwcpMessageObject) Implements ILwcpMessageObject.Children
            Get
                ' Provide children collection.
                Return Me.ObjectChildren.Cast(Of ILwcpMessageObject).ToList
            End Get
        End Property

        ''' <summary>
        ''' Gets the properties associated with this object.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Properties As IList(Of ILwcpMessageProperty) Implements ILwcpObjectAnalogue.Properties
            Get
                ' Provide properties collection.
                Return Me.m_ObjectProperties.Cast(Of ILwcpMessageProperty).ToList
            End Get

        End Property

        ''' <summary>
        ''' Provides access to the children collection as correct type.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property ObjectChildren As SeltaVo.Collections.Concurrent.Generic.BubblingNotifyingCollection(Of ILwcpObjectAnalogue)
            Get
                Dim oc As SeltaVo.Collections.Concurrent.Generic.BubblingNotifyingCollection(Of ILwcpObjectAnalogue) = Nothing

                ' The read lock only covers reading the field reference; callers enumerate the
                ' returned collection outside it. Failing to get the lock throws.
                If (False = Me.m_ThreadLocker.TryDuringReadLock(
                    Function() Me.m_ObjectChildren,
                    oc,
                    System.Threading.Timeout.Infinite
                )) Then
                    Throw New System.ApplicationException(String.Format("Could not access Me.m_ObjectChildren !"))
                End If

                Return oc
            End Get
        End Property

        ''' <summary>
        ''' Provides access to the properties collection as correct type.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ObjectProperties As SeltaVo.Collections.Concurrent.Generic.BubblingNotifyingCollection(Of LwcpPropertyAnalogue)
            Get
                Dim op As SeltaVo.Collections.Concurrent.Generic.BubblingNotifyingCollection(Of LwcpPropertyAnalogue) = Nothing

                ' Unlike ObjectChildren, a failed read lock returns Nothing here instead of
                ' throwing.
                Me.m_ThreadLocker.TryDuringReadLock(
                    Function() Me.m_ObjectProperties,
                    op,
                    System.Threading.Timeout.Infinite
                )

                Return op
            End Get
        End Property

        ''' <summary>
        ''' Provide all known sub objects.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetChildren() As IEnumerable(Of ILwcpMessageObject) Implements ILwcpMessageObject.GetChildren
            ' ToArray returns a snapshot, so later changes to the children do not show in it.
            Return Me.ObjectChildren.ToArray
        End Function

        ''' <summary>
        ''' Provide named sub object.
        ''' </summary>
        ''' <param name="name"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetChild(ByVal name As String) As ILwcpMessageObject Implements ILwcpMessageObject.GetChild
            Return Me.GetChildren.GetChildByName(name)
        End Function

        ''' <summary>
        ''' Provide all known internal properties.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetProperties() As IEnumerable(Of ILwcpMessageProperty) Implements ILwcpMessageObject.GetProperties
            Dim result As New List(Of ILwcpMessageProperty)

            ' Use base objects sap enumerable properties.
            Dim sapNames As List(Of String) = StaticObjectAnalogue.GetSapDecoratedPropertyNames(Me, True)

            ' Reflection runs on every call. GetProperty calls this as well, and ToString calls it
            ' twice.
            For Each pi As System.Reflection.PropertyInfo In Me.GetType.GetProperties
                If (sapNames.Contains(pi.Name)) Then
                    ' ToString on the value throws when a decorated property returns Nothing, so
                    ' every SAP-decorated property must yield a value.
                    Dim prop As New LwcpMessageProperty(pi.Name, pi.GetValue(Me, Nothing).ToString)
                    result.Add(prop)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Provide named internal property.
        ''' </summary>
        ''' <param name="name"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetProperty(ByVal name As String) As ILwcpMessageProperty Implements ILwcpMessageObject.GetProperty
            GetProperty = Me.GetProperties().GetPropertyByName(name)
        End Function

        ''' <summary>
        ''' Provide collection of property names with SapPropertyAttribute decorations.
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="boolSkipGenerics"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetSapDecoratedPropertyNames(ByVal target As Object, ByVal boolSkipGenerics As Boolean) As List(Of String)
            ' Declare return object.
            Dim result As New List(Of String)
            ' Declare helper variables.
            Dim attributes() As Object
            ' cycle property infos of props that can be read...
            For Each pi As System.Reflection.PropertyInfo In target.GetType().GetProperties()
                ' scan all attributes of pi
                attributes = pi.GetCustomAttributes(GetType(SapPropertyAttribute), False)
                ' if any found than...
                If (attributes.Count > 0) Then
                    ' Skip the properties we dont want.
                    If (pi.Name.StartsWith("Object")) Then Continue For
                    ' Only properties decorated with SapPropertyAttribute are listed, and names
                    ' starting with "Object" are excluded even when decorated.
                    result.Add(pi.Name)
                End If
            Next pi
            ' Provide result.
            Return result
        End Function

        ''' <summary>
        ''' Update the object addressed by the message object path at the given tree depth.
        ''' </summary>
        ''' <param name="message"></param>
        ''' <param name="treeDepth"></param>
        ''' <remarks></remarks>
        Public Sub UpdateObject(
            ByVal message As ILwcpMessage,
            ByVal treeDepth As Integer
        ) Implements ILwcpObjectAnalogue.UpdateObject
            Dim targetObject As ILwcpObjectAnalogue = Nothing

            Dim enumeratedObjectPath As IList(Of String) = message.GetEnumeratedObjectPath(False)

            Dim maximumTreeDepth As Integer = enumeratedObjectPath.Count - 1
            Dim doUpdate As Boolean

            ' treeDepth indexes the message's object path. For a path of three names
            ' maximumTreeDepth is 2: depth 1 or 2 selects a child, and any depth above 2 makes
            ' this object the target. An empty path gives -1, so even depth 0 updates this
            ' object's own properties.
            If treeDepth > maximumTreeDepth Then
                targetObject = Me : doUpdate = True

            ElseIf treeDepth > 0 Then
                ' The walk only continues when this object's full name equals the path entry one
                ' level up, compared case-insensitively under the current culture.
                Dim parentFullName As String = enumeratedObjectPath(treeDepth - 1)
                doUpdate = String.Equals(Me.FullName.ToString, parentFullName, StringComparison.CurrentCultureIgnoreCase)

                targetObject = Nothing
                Dim objectFullName As String = enumeratedObjectPath(treeDepth)
                ' Cycle children for matching name.
                For Each oa As ILwcpObjectAnalogue In Me.ObjectChildren
                    If (String.Equals(oa.FullName.ToString, objectFullName, StringComparison.CurrentCultureIgnoreCase)) Then
                        targetObject = oa : Exit For
                    End If
                Next

                ' A missing child is created and added here only when the parent entry matches
                ' this object.
                If doUpdate AndAlso targetObject Is Nothing Then
                    targetObject = StaticObjectAnalogue.GetNewObject(objectFullName)
                    targetObject.FullName = LwcpMessageObjectFullName.Parse(objectFullName)

                    Me.ObjectChildren.TryAdd(targetObject)
                End If
            Else
                ' Depth 0 or below with a non-empty path does nothing; the walk has to start at
                ' depth 1.
                doUpdate = False
            End If

            If doUpdate Then
                ' At the last path entry the target receives the properties. Otherwise the child
                ' repeats the walk one level deeper, where its own name matches the entry it was
                ' found by.
                If treeDepth >= maximumTreeDepth Then
                    ' Invoke the update properties method.
                    targetObject.UpdateProperties(message)
                Else
                    ' Invoke the update object method.
                    targetObject.UpdateObject(message, treeDepth + 1)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Update properties of this object based upon their property names and values defined.
        ''' </summary>
        ''' <param name="message"></param>
        ''' <remarks></remarks>
        Public Sub UpdateProperties(ByVal message As ILwcpMessage) Implements ILwcpObjectAnalogue.UpdateProperties
            For Each propertyString As String In message.PropertyList
                Dim lwcpProperty As LwcpMessageProperty = LwcpMessageProperty.Parse(Of LwcpMessageProperty)(propertyString)
                Dim matchingDefinedProperty As LwcpPropertyAnalogue = Nothing
                Dim matchingProperty As PropertyInfo = Nothing

                Dim compare As Boolean

                ' ---
                For Each property_ As PropertyInfo In Me.GetType().GetProperties
                    ' Public CLR properties are searched first. A message property whose name
                    ' matches one of them, ignoring case, is written by reflection and never
                    ' becomes a defined property.
                    compare = String.Equals(property_.Name, lwcpProperty.Name, StringComparison.CurrentCultureIgnoreCase)
                    If (compare) Then
                        matchingProperty = property_ : Exit For
                    End If
                Next

                ' ---
                If matchingProperty Is Nothing Then
                    For Each definedProperty_ As LwcpPropertyAnalogue In Me.ObjectProperties
                        compare = String.Equals(definedProperty_.Name, lwcpProperty.Name, StringComparison.CurrentCultureIgnoreCase)
                        If (compare) Then
                            matchingDefinedProperty = definedProperty_ : Exit For
                        End If
                    Next
                End If

                ' compare holds the result of the last name test, and both loops exit on a match,
                ' so it is False here only when neither loop found one.
                If Not (compare) Then
                    ' An unknown name creates a defined property that stays in ObjectProperties;
                    ' this method never removes one.
                    matchingDefinedProperty = New LwcpPropertyAnalogue
                    Me.ObjectProperties.TryAdd(matchingDefinedProperty)

                    matchingDefinedProperty.Name = lwcpProperty.Name

                End If

                If (matchingProperty IsNot Nothing) Then
                    ' The message value goes to SetValue unchanged; the matched property must be
                    ' writable and accept that value's type, or reflection throws.
                    matchingProperty.SetValue(Me, lwcpProperty.Value, Nothing)
                ElseIf (matchingDefinedProperty IsNot Nothing) Then
                    ' NOTE: Once a defined property is created it should exist until deleted intentionally.
                    matchingDefinedProperty.Value = lwcpProperty.Value
                End If
            Next
        End Sub

        ''' <summary>
        ''' Create a new instance of specified object name.
        ''' </summary>
        ''' <param name="objectName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetNewObject(ByVal objectName As String) As ILwcpObjectAnalogue
            Dim result As Object, rootObjectName As String, objectId As String

            Dim objectAnalogue As ILwcpObjectAnalogue = Nothing

            If ((objectName IsNot Nothing) AndAlso (objectName <> String.Empty)) Then
                ' The first part of the split name picks the class and the second, if present, is
                ' passed as the constructor's id; any further parts are ignored.
                Dim nameSeparators = objectName.Split(LwcpMessageBase.GetIdSeparator)
                rootObjectName = nameSeparators(0)
                objectId = String.Empty
                If (nameSeparators.Count > 1) Then
                    objectId = nameSeparators(1)
                End If

                ' Only classes in this assembly whose namespace contains the DataRoot namespace
                ' text qualify, so sub-namespaces match too; the first case-insensitive name match
                ' wins.
                For Each candidateType As Type In Assembly.GetExecutingAssembly.GetTypes
                    If (candidateType.IsClass AndAlso
                        (candidateType.Namespace IsNot Nothing) AndAlso
                        candidateType.Namespace.Contains("SeltaVo.Pathfinder.Lwcp.DataRoot") AndAlso
                        String.Equals(candidateType.Name, rootObjectName, StringComparison.InvariantCultureIgnoreCase)
                    ) Then
                        ' The matched class needs a public constructor taking one String, or
                        ' Activator throws. An instance that is not an ILwcpObjectAnalogue is
                        ' dropped and the fallback below is used.
                        result = Activator.CreateInstance(candidateType, New Object() {objectId})
                        objectAnalogue = TryCast(result, ILwcpObjectAnalogue)
                        Exit For
                    End If
                Next
            End If

            If (objectAnalogue Is Nothing) Then
                ' The fallback receives the whole unsplit name, including any id part, and also
                ' handles a null or empty name.
                objectAnalogue = New LwcpObjectAnalogue(objectName)
            End If

            Return objectAnalogue
        End Function

        ''' <summary>
        ''' The object name and definied properties.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Return StaticObjectAnalogue.ToString(Me)
        End Function

        ''' <summary>
        ''' The object name and definied properties.
        ''' </summary>
        ''' <param name="source"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Overloads Function ToString(ByRef source As StaticObjectAnalogue) As String
            Dim result As String = String.Empty

            result &= source.FullName.ToString

            If (source.GetProperties.Count > 0) Then
                result &= " "c & String.Empty

                For Each x As ILwcpMessageProperty In source.GetProperties
                    result &= LwcpMessageProperty.ToString(x, False)
                    result &= ", "
                Next

                ' Trim removes the trailing ", " left by the loop. It would also remove commas or
                ' spaces at the end of the last property's own text. With two properties A and B
                ' the result is the full name, a space, then "A, B".
                result = result.Trim(","c, " "c)
            End If

            Return result
        End Function

#End Region

    End Class

End Namespace
