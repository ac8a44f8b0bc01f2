' Keeps an in-memory tree that mirrors objects and their properties as named in incoming messages,
' and exposes it through the message-object interfaces. UpdateObject walks a message's object path
' one depth per call, matching each level by full name and creating missing children, then hands
' the last level to UpdateProperties, which adds or overwrites named properties and stamps the
' update time. Change notifications from child objects and properties bubble upward: each level
' appends itself to the event's object path and re-raises it, and a cancellation of the changing
' event reaches the original arguments. Scalar fields are read and written through a per-instance
' reader/writer lock that the constructor creates first. A helper module finds an entry in a
' collection by its full name.
Imports NLog
Imports SeltaVo.Threading
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.ComponentModel
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.Analogues
    ''' <summary>
    ''' Each instance is one node of the tree: its own name and id, its child nodes and its
    ''' properties.
    ''' </summary>
    <SapObject>
    Public Class LwcpObjectAnalogue
        Implements ILwcpObjectAnalogue

#Region "Fields & Properties - Private"
        Private Shared m_Logger As Logger
        Private m_ObjectName As String
        Private m_ObjectId As String
        ''' <summary>
        ''' WithEvents lets the Handles clauses below subscribe to this collection's bubbling
        ''' events, and they follow whatever instance the field holds.
        ''' </summary>
        Private WithEvents m_ObjectChildren As BubblingNotifyingCollection(Of ILwcpObjectAnalogue)
        Private WithEvents m_ObjectProperties As BubblingNotifyingCollection(Of LwcpPropertyAnalogue)
        ''' <summary>
        ''' Stays DateTimeOffset.MinValue until UpdateProperties first finishes, so MinValue means
        ''' the properties have never been updated.
        ''' </summary>
        Private m_LastUpdated As DateTimeOffset
        ''' <summary>
        ''' Set only by Verify and never cleared inside this class, so once true it stays true for
        ''' the instance.
        ''' </summary>
        Private m_Verified As Boolean
        Private m_Threadlocker As System.Threading.ReaderWriterLockSlim ' This value must be set during class construction ("public sub new()")." in case a class has been inheirited from this one.

#End Region

        Public Event PropertyChanging As PropertyChangingEventHandler Implements ILwcpObjectAnalogue.PropertyChanging
        Public Event PropertyChanged As PropertyChangedEventHandler Implements ILwcpObjectAnalogue.PropertyChanged
        Public Event BubblePropertyChanging As BubblePropertyChangingEventHandler Implements ILwcpObjectAnalogue.BubblePropertyChanging
        Public Event BubblePropertyChanged As BubblePropertyChangedEventHandler Implements ILwcpObjectAnalogue.BubblePropertyChanged

        ''' <summary>
        ''' These overridable raise points let a subclass observe or act on a notification before
        ''' listeners receive it.
        ''' </summary>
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

        Shared Sub New()
            ' Runs once per type, so every instance shares one logger named after the class's full
            ' type name.
            m_Logger = NLog.LogManager.GetLogger(GetType(LwcpObjectAnalogue).FullName)
        End Sub

        Public Sub New()
            ' The lock must exist before any field is set, because every locked accessor reads
            ' through it; on a fresh instance the write lock is uncontended, so the infinite wait
            ' is satisfied immediately.
            m_Threadlocker = New System.Threading.ReaderWriterLockSlim
            If m_Threadlocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                m_ObjectName = String.Empty
                m_ObjectId = String.Empty
                m_ObjectChildren = New BubblingNotifyingCollection(Of ILwcpObjectAnalogue)
                m_ObjectProperties = New BubblingNotifyingCollection(Of LwcpPropertyAnalogue)
                m_LastUpdated = DateTimeOffset.MinValue

                ' This thread initialization is important should we inheirit from this class.
                m_Threadlocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal objectFullName As String)
            ' Chains to the parameterless constructor first so the lock and both collections exist
            ' before the FullName setter stores the parsed name and id.
            Me.New()
            FullName = LwcpMessageObjectFullName.Parse(objectFullName)
        End Sub

        Private Sub m_ObjectChildren_BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs) Handles m_ObjectChildren.BubblePropertyChanging
            ' The child's changing event is re-raised with this object added to its path; if any
            ' listener cancels the appended arguments, the original arguments are cancelled too,
            ' so the cancellation travels back down to the source.
            Dim appendedEventArgs As IBubblePropertyChangingEventArgs = e.AppendObjectPath(Me)
            OnBubblePropertyChanging(appendedEventArgs)
            If appendedEventArgs.Cancelled Then e.Cancel()
        End Sub

        Private Sub m_ObjectChildren_BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs) Handles m_ObjectChildren.BubblePropertyChanged
            ' Completed changes carry no cancellation, so they are only re-raised with this object
            ' added to the path.
            OnBubblePropertyChanged(e.CopyAndAppendObjectPath(Me))
        End Sub

        Private Sub m_ObjectProperties_BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs) Handles m_ObjectProperties.BubblePropertyChanging
            ' Same handling as for child objects, applied to events rising from this object's own
            ' properties.
            Dim appendedEventArgs As IBubblePropertyChangingEventArgs = e.AppendObjectPath(Me)
            OnBubblePropertyChanging(appendedEventArgs)
            If appendedEventArgs.Cancelled Then e.Cancel()
        End Sub

        Private Sub m_ObjectProperties_BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs) Handles m_ObjectProperties.BubblePropertyChanged
            OnBubblePropertyChanged(e.CopyAndAppendObjectPath(Me))
        End Sub

        Public Sub Verify()
            ' A timeout of -1 waits without limit for the write lock.
            ThreadLocker.TryDuringWriteLock(Sub() m_Verified = True, -1)
        End Sub

        ''' <summary>
        ''' Update the object with information, if not already loaded.
        ''' </summary>
        Public Sub UpdateObject(ByVal message As ILwcpMessage, ByVal treeDepth As Integer) Implements ILwcpObjectAnalogue.UpdateObject
            ' The message's path lists object names from the top down; treeDepth is the index of
            ' the child this call should descend into. With path A, B, C (maxDepth 2), calling A
            ' with depth 1 checks A at index 0, finds or creates child B, and calls B with depth
            ' 2, which checks B, finds or creates C, and updates C's properties.
            Dim objectList As IList(Of String) = message.GetEnumeratedObjectPath(False)
            Dim maxDepth = objectList.Count - 1
            Dim shouldProcess As Boolean
            Dim hModule As LwcpObjectAnalogue = Nothing
            ' A depth past the end of the path makes this object itself the target, and it takes
            ' the properties directly.
            If treeDepth > maxDepth Then
                hModule = Me
                shouldProcess = True
            ElseIf treeDepth > 0 Then
                ' Index treeDepth - 1 must name this object; the walk stops here if it does not,
                ' even when a matching child exists.
                Dim matchObject = objectList.Item(treeDepth - 1)

                shouldProcess = String.Equals(FullName.ToString, matchObject, StringComparison.CurrentCultureIgnoreCase)

                hModule = Nothing

                Dim requestName = objectList.Item(treeDepth)
                ' The loop variable's type casts each child, so every entry in ObjectChildren is
                ' expected to be an LwcpObjectAnalogue.
                For Each lChild As LwcpObjectAnalogue In ObjectChildren
                    If String.Equals(lChild.FullName.ToString, requestName, StringComparison.CurrentCultureIgnoreCase) Then
                        hModule = lChild
                        Exit For
                    End If
                Next

                ' A missing child is created and added only when the parent name matches.
                If hModule Is Nothing AndAlso shouldProcess Then
                    hModule = New LwcpObjectAnalogue
                    hModule.FullName = LwcpMessageObjectFullName.Parse(requestName)
                    ObjectChildren.TryAdd(hModule)
                End If
            Else
                ' A depth of zero or less does nothing.
                shouldProcess = False
            End If
            If shouldProcess Then
                ' The selected node receives the properties once treeDepth has reached the last
                ' index; otherwise the walk moves one level down.
                If treeDepth >= maxDepth Then
                    hModule.UpdateProperties(message)
                Else
                    hModule.UpdateObject(message, treeDepth + 1)
                End If
            End If
        End Sub

        Public Sub UpdateProperties(ByVal message As ILwcpMessage) Implements ILwcpObjectAnalogue.UpdateProperties
            ' Each property string is parsed and matched by name, ignoring case under the current
            ' culture; a match has its value overwritten and an unmatched name is added as a new
            ' property.
            For Each propertyString As String In message.PropertyList
                Dim sourceProperty As LwcpMessageProperty = LwcpMessageProperty.Parse(Of LwcpMessageProperty)(propertyString)
                Dim hProperty As LwcpPropertyAnalogue = Nothing
                Dim result As Boolean
                For Each lProperty As LwcpPropertyAnalogue In ObjectProperties
                    result = String.Equals(lProperty.Name, sourceProperty.Name, StringComparison.CurrentCultureIgnoreCase)
                    If result Then
                        hProperty = lProperty
                        Exit For
                    End If
                Next
                If Not result Then
                    hProperty = New LwcpPropertyAnalogue
                    ' The new property is added to the collection before its name and value are
                    ' assigned.
                    ObjectProperties.TryAdd(hProperty)
                    hProperty.Name = sourceProperty.Name
                End If
                If hProperty IsNot Nothing Then
                    hProperty.Value = sourceProperty.Value
                End If
            Next
            ' The time is stamped after all properties are applied, under the write lock with an
            ' unlimited wait.
            ThreadLocker.TryDuringWriteLock(Sub() m_LastUpdated = DateTimeOffset.Now, -1)
        End Sub

        Public Overrides Function ToString() As String
            Dim sourceObject = Me
            Return LwcpObjectAnalogue.ToString(sourceObject)
        End Function

        ''' <summary>
        ''' Produces the full name followed, when properties exist, by a space and each property's
        ''' text separated by commas.
        ''' </summary>
        Public Shared Overloads Function ToString(ByRef source As LwcpObjectAnalogue) As String
            Dim textLine As String = String.Empty

            textLine &= source.FullName.ToString

            If source.ObjectProperties.Count > 0 Then
                textLine &= " "
                For Each sourceProperty As LwcpPropertyAnalogue In source.ObjectProperties
                    textLine &= LwcpMessageProperty.ToString(sourceProperty, False)
                    textLine &= ", "
                Next
                ' Trims the separator appended after the last property.
                textLine = textLine.Trim(", ")
            End If

            Return textLine
        End Function

        Public Function GetChildren() As System.Collections.Generic.IEnumerable(Of ILwcpMessageObject) Implements ILwcpMessageObject.GetChildren
            ' Returns an array of the current children, so callers iterate over a fixed set even
            ' if the collection changes afterwards.
            Return ObjectChildren.ToArray
        End Function

        Public Function GetChild(name As String) As ILwcpMessageObject Implements ILwcpMessageObject.GetChild
            Return GetChildren.GetChildByName(name)
        End Function

        Public Function GetProperties() As System.Collections.Generic.IEnumerable(Of ILwcpMessageProperty) Implements ILwcpMessageObject.GetProperties
            ' Like GetChildren, the properties are returned as an array built at the time of the
            ' call.
            Return ObjectProperties.ToArray
        End Function

        Public Function GetProperty(name As String) As ILwcpMessageProperty Implements ILwcpMessageObject.GetProperty
            Dim source = GetProperties()
            Dim result = source.GetPropertyByName(name)
            Return result
        End Function

        ''' <summary>
        ''' Shared helper that only forwards to LwcpMessageObjectFullName.Parse, for callers that
        ''' need a parsed name without building an object.
        ''' </summary>
        Public Shared Function ParseFullName(ByVal fullName As String) As LwcpMessageObjectFullName
            Return LwcpMessageObjectFullName.Parse(fullName)
        End Function

        Public ReadOnly Property ThreadLocker As System.Threading.ReaderWriterLockSlim Implements ILwcpObjectAnalogue.ThreadLocker
            Get
                Return m_Threadlocker
            End Get
        End Property

        <SapObjectId>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
        Public Property FullName As LwcpMessageObjectFullName Implements ILwcpMessageObject.FullName
            Get
                ' A new name value is built on every read from Name and Id, each taken under the
                ' read lock.
                Return New LwcpMessageObjectFullName(Name, Id)
            End Get
            Set(ByVal value As LwcpMessageObjectFullName)
                ' Name and id are stored only when either differs or is still Nothing; the setter
                ' raises none of this class's change events.
                If Name Is Nothing OrElse Name <> value.Name OrElse
                    Id Is Nothing OrElse Id <> value.Id Then
                    m_ObjectName = value.Name
                    m_ObjectId = value.Id
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
        Public ReadOnly Property Name As String Implements ILwcpMessageObject.Name
            Get
                Dim result As String = String.Empty
                ' result starts as String.Empty, which is returned if the locked read does not
                ' fill it.
                ThreadLocker.TryDuringReadLock(Function() m_ObjectName, result, -1)
                Return result
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
        Public ReadOnly Property Id As String Implements ILwcpMessageObject.Id
            Get
                Dim result As String = String.Empty
                ThreadLocker.TryDuringReadLock(Function() m_ObjectId, result, -1)
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Private implementation of the interface member; each read builds a new list from
        ''' ObjectChildren.
        ''' </summary>
        Private ReadOnly Property Children As IList(Of ILwcpMessageObject) Implements ILwcpMessageObject.Children
            Get
                Return ObjectChildren.Cast(Of ILwcpMessageObject).ToList
            End Get
        End Property

        Public ReadOnly Property ObjectChildren As BubblingNotifyingCollection(Of ILwcpObjectAnalogue)
            Get
                ' Returns the live collection itself, so additions made through it become children
                ' of this node and their events bubble through this object.
                Return m_ObjectChildren
            End Get
        End Property

        Private ReadOnly Property Properties As IList(Of ILwcpMessageProperty) Implements ILwcpObjectAnalogue.Properties
            Get
                ' Each read builds a new list from the property collection.
                Return m_ObjectProperties.Cast(Of ILwcpMessageProperty).ToList
            End Get
        End Property

        <SapSubObjectList(GetType(LwcpPropertyAnalogue))>
        Public ReadOnly Property ObjectProperties As BubblingNotifyingCollection(Of LwcpPropertyAnalogue)
            Get
                Dim result As BubblingNotifyingCollection(Of LwcpPropertyAnalogue) = Nothing
                ' The live property collection is read under the read lock with an unlimited wait.
                m_Threadlocker.TryDuringReadLock(Function() m_ObjectProperties, result, -1)
                Return result
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
        Public ReadOnly Property LastUpdated As DateTimeOffset
            Get
                Dim result As DateTimeOffset
                ' Reads DateTimeOffset.MinValue until UpdateProperties has run at least once.
                ThreadLocker.TryDuringReadLock(Function() m_LastUpdated, result, -1)
                Return result
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
        Public ReadOnly Property Verified As Boolean
            Get
                Dim result As Boolean
                ' Reads False until Verify has been called.
                ThreadLocker.TryDuringReadLock(Function() m_Verified, result, -1)
                Return result
            End Get
        End Property

    End Class

    Public Module LwcpObjectAnalogueListExtensions

        ''' <summary>
        ''' Find a child modele within a module, provided as a fully qualified linac object expression.
        ''' </summary>
        ''' <param name="objectList">This identifies the object from which the search look child should be searched</param>
        ''' <param name="objectFullName">This is the full name of the child expression required to be found.</param>
        ''' <returns>A linacMessageObject if the child is found, otherwise nothing</returns>
        <System.Runtime.CompilerServices.Extension()>
        Public Function FindChildObject(ByVal objectList As BubblingNotifyingCollection(Of LwcpObjectAnalogue), ByVal objectFullName As String) As LwcpObjectAnalogue
            Dim result As LwcpObjectAnalogue = Nothing

            ' Scans in order and returns the first entry whose full-name text matches, ignoring
            ' case under the current culture; an empty list or no match gives Nothing.
            For Each lObject As LwcpObjectAnalogue In objectList
                If String.Equals(lObject.FullName.ToString, objectFullName, StringComparison.CurrentCultureIgnoreCase) Then
                    result = lObject
                    Exit For
                End If
            Next

            Return result
        End Function


        ''' <summary>
        ''' Find a child modele within a module, provided as a fully qualified linac object expression.
        ''' </summary>
        ''' <param name="objectList">This identifies the object from which the search look child should be searched</param>
        ''' <param name="objectFullName">This is the full name of the child expression required to be found.</param>
        ''' <returns>A linacMessageObject if the child is found, otherwise nothing</returns>
        <System.Runtime.CompilerServices.Extension()>
        Public Function FindChildObject(ByVal objectList As BubblingNotifyingCollection(Of ILwcpObjectAnalogue), ByVal objectFullName As String) As ILwcpObjectAnalogue
            Dim result As ILwcpObjectAnalogue = Nothing

            ' Same search as the overload above, for collections typed by the interface, as used
            ' for ObjectChildren.
            For Each lObject As ILwcpObjectAnalogue In objectList
                If String.Equals(lObject.FullName.ToString, objectFullName, StringComparison.CurrentCultureIgnoreCase) Then
                    result = lObject
                    Exit For
                End If
            Next

            Return result
        End Function

    End Module
End Namespace
