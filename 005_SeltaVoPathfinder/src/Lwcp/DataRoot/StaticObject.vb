Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Sap2
Imports System.Threading
Imports NLog

Namespace Lwcp.DataRoot

    ''' <summary>
    ''' StaticObject is a kind sap object that is implemented with a known at compile time and is 
    ''' derived from inheritance which establishes it.
    ''' </summary>
    ''' <remarks>It is an abstract class</remarks>
    <SapObjectAttribute()> _
    Public MustInherit Class StaticObject
        Inherits SapObject
        Implements ILwcpObject

        ''' <summary>
        ''' This is locking object that all classes will use
        ''' </summary>
        ''' <remarks>the first implementation used locks(this) which sucked.
        ''' Locks(this) which calls each object got its own mutex and there
        ''' was contention.  Also, note that locks are applicatively slow compared
        ''' to spin locks.  Locks are fine to use when your just as often wait for
        ''' the object to unlock.  Spin locks are better when the objects is locked
        ''' for less time than it takes to task switch which means.. you can't count
        ''' on the time the object is locked by another thread.  Now we use
        ''' ReaderWriterSlim() so several consumers can read the object directly 
        ''' from the same thread.  However, for a write lock next thread will
        ''' have to wait.
        ''' </remarks>
        Protected m_ThreadLocker As ReaderWriterLockSlim = New ReaderWriterLockSlim()

        ''' <summary>
        ''' Holds ObjectId
        ''' </summary>
        ''' <remarks></remarks>
        Private m_ObjectId As String

        Private Shared sm_Logger As Logger = NLog.LogManager.GetLogger(GetType(StaticObject).FullName)

        ''' <summary>
        ''' List of children objects
        ''' </summary>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property ObjectChildren As SapObjectList(Of ILwcpObject) Implements ILwcpObject.ObjectChildren


        ''' <summary>
        ''' List of children objects
        ''' </summary>
        ''' <remarks></remarks>
        Protected WithEvents cm_ObjectChildren As SapObjectList(Of ILwcpObject)

        ''' <summary>
        ''' List of object properties
        ''' </summary>
        ''' <remarks></remarks>
        Private WithEvents cm_ObjectProperties As SapObjectList(Of LwcpProperty)


        ''' <summary>
        ''' Defines objects that have children should shadow
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO,
                     SapPropertyAttribute.SyntaxTypes.TXT,
                     False,
                     False,
                     "",
                     False,
                     "",
                     "")> _
        Public Overridable Property FullName As LwcpMessageObjectFullName Implements ILwcpObject.FullName
            Get
                ' The name part comes from the runtime type, so a subclass reports its own class
                ' name and only the Id is stored. For a VMODE with Id "2" this builds the full
                ' name from "VMODE" and "2".
                Return New LwcpMessageObjectFullName(Me.GetType().Name, Me.Id)
            End Get
            Set(value As LwcpMessageObjectFullName)
                ' Only the Id of the incoming value is kept; its name part is dropped because the
                ' getter rebuilds the name from the type. Is Nothing is tested separately because
                ' VB's <> treats Nothing and "" as equal, so an empty Id would otherwise never
                ' replace Nothing.
                If (Me.Id Is Nothing OrElse Me.Id <> value.Id) Then
                    Me.Id = value.Id
                End If

            End Set
        End Property

        ''' <summary>
        ''' Not sure why you'd control the Name without the ID
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO,
                     SapPropertyAttribute.SyntaxTypes.TXT,
                     False,
                     False,
                     "",
                     False,
                     "",
                     "")> _
        Public Overridable Property Name As String Implements ILwcpObject.Name
            Get
                ' Always the runtime type name. The setter below discards its value, so Name
                ' cannot be changed through this property.
                Return Me.GetType().Name
            End Get
            Set(value As String)
            End Set
        End Property


        ''' <summary>
        ''' Unique identifier of object in scope of object and its parents objects
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO,
                                SapPropertyAttribute.SyntaxTypes.TXT,
                                False,
                                False,
                                "",
                                False,
                                "",
                                "")> _
        <SapObjectId()> _
        Public Property Id() As String Implements ILwcpObject.Id
            Get
                Dim returnval As String = String.Empty
                ' A timeout of -1 waits without limit, so this either returns True or throws. The
                ' lock is created without recursion support, so reading Id on a thread that
                ' already holds this lock throws LockRecursionException.
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    returnval = m_ObjectId
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnval
            End Get
            Set(value As String)
                ' The write lock waits until every reader of this object has left.
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_ObjectId = value
                    m_ThreadLocker.ExitWriteLock()

                End If

            End Set
        End Property

        Public ReadOnly Property Children As IList(Of ILwcpMessageObject) Implements ILwcpObject.Children
            Get
                ' ToList copies the children, so the returned list does not follow later additions
                ' to ObjectChildren.
                Dim returnVal As IList(Of ILwcpMessageObject) = Me.ObjectChildren.Cast(Of ILwcpMessageObject)().ToList()
                Return returnVal
            End Get
        End Property

        Public ReadOnly Property Properties As IList(Of ILwcpMessageProperty) Implements ILwcpObject.Properties
            Get
                ' Reads the field directly and copies it. Only dynamic LwcpProperty entries appear
                ' here, not the reflected decorated properties.
                Dim returnVal As IList(Of ILwcpMessageProperty) = Me.cm_ObjectProperties.Cast(Of ILwcpMessageProperty)().ToList()
                Return returnVal
            End Get
        End Property

        Public ReadOnly Property ObjectProperties As SapObjectList(Of LwcpProperty)
            Get
                ' The live list is returned. UpdateProperties adds to it, and callers see those
                ' additions.
                Return Me.cm_ObjectProperties
            End Get
        End Property

        Public Overrides ReadOnly Property SapId As String
            Get
                ' Objects with no Id yet still get a non-empty key, "0".
                Dim returnval As String = Me.Id
                If (String.IsNullOrEmpty(returnval)) Then
                    returnval = "0"
                End If
                Return returnval
            End Get
        End Property

        ''' <summary>
        ''' This provides an unambiguous way to refer to the sap object which is important in some contexts
        ''' such as reporting and logging.
        ''' </summary>
        ''' <value>String</value>
        ''' <returns>String - A string describing the object in terms of its identification methods if present, "" if 
        ''' no identifiers are present.</returns>
        ''' <remarks>Introduced to enable reporting and error reporting to be more accurate.</remarks>
        ''' <history>
        ''' 3/13/2012
        ''' </history>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO,
                     SapPropertyAttribute.SyntaxTypes.TXT,
                     False,
                     True,
                     "",
                     False,
                     "",
                     "")> _
        Public Overrides ReadOnly Property FriendlyName As String
            Get
                ' Built from FullName, so it changes whenever the Id changes.
                Return Me.FullName.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Default constructor all starter objects should derive this object.
        ''' </summary>
        ''' <remarks></remarks>
        Sub New()
            ' With a -1 timeout the write lock is always taken on a new object, so initialisation
            ' runs in the Else branch.
            If Not Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
            Else
                m_ObjectId = String.Empty
                ' Assigning the WithEvents fields attaches the Handles clauses below. Assigning a
                ' new list later moves those handlers to the new list.
                Me.cm_ObjectChildren = New SapObjectList(Of ILwcpObject)()
                Me.cm_ObjectProperties = New SapObjectList(Of LwcpProperty)()
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub


        ''' <summary>
        ''' Raised when the object has been added to a sub object list
        ''' </summary>
        ''' <param name="sender">sender</param>
        ''' <param name="e">objects added meta data </param>
        ''' <remarks></remarks>
        Private Sub cm_ObjectChildren_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_ObjectChildren.SubObjectAdded, cm_ObjectProperties.SubObjectAdded
            ' Both lists raise into the same base handler; sender tells which list changed.
            Me._SubObjectAdded(sender, e)
        End Sub

        ''' <summary>
        ''' Raise when object is removed from the sub object list
        ''' </summary>
        ''' <param name="sender">sender</param>
        ''' <param name="e">object removed data</param>
        ''' <remarks></remarks>
        Private Sub cm_ObjectChildren_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_ObjectChildren.SubObjectRemoved, cm_ObjectProperties.SubObjectRemoved
            Me._SubObjectRemoved(sender, e)
        End Sub

        ''' <summary>
        ''' Return object children from within the object
        ''' </summary>
        ''' <returns>An enumeratable array</returns>
        ''' <remarks></remarks>
        ''' <history> 11/02/2012
        ''' </history>
        Public Function GetChildren() As IEnumerable(Of ILwcpMessageObject) Implements ILwcpObject.GetChildren
            ' ToArray gives a snapshot that does not follow later changes to the children.
            Return Me.ObjectChildren.ToArray()
        End Function

        ''' <summary>
        ''' Produce a list of all properties of this object
        ''' </summary>
        ''' <returns>An enumeratable list of strings</returns>
        ''' <remarks>It does not look for properties in Properties
        ''' </remarks>
        ''' <history>
        ''' 12/31/2012	Created
        ''' </history>
        Public Function GetChild(name As String) As ILwcpMessageObject Implements ILwcpObject.GetChild
            Return Me.GetChildren().GetChildByName(name)
        End Function

        Public Function GetProperties() As IEnumerable(Of ILwcpMessageProperty) Implements ILwcpObject.GetProperties
            ' Only public properties carrying SapPropertyAttribute are listed, minus the generic
            ' base ones and any whose name starts with "Object". Dynamic entries in
            ' ObjectProperties are not included, and each value is reported as its ToString text.
            Dim returnList As List(Of ILwcpMessageProperty) = New List(Of ILwcpMessageProperty)()
            'Need to get the list of SapDecoratedlist
            Dim propertyDecoratedList As List(Of String) = GetSapDecoratedPropertyNames(Me, True)
            For Each p As System.Reflection.PropertyInfo In [GetType]().GetProperties()
                'is it decorated as a property others maybe added to the object they are
                'not LWCP decorated but a programer for convience because CSharp
                'does not let you pass classes around as easiy as VB
                If propertyDecoratedList.Contains(p.Name) Then
                    Dim lwcpProperty As LwcpMessageProperty = New LwcpMessageProperty(p.Name, Convert.ToString(p.GetValue(Me, Nothing)))
                    returnList.Add(lwcpProperty)

                End If
            Next p
            Return returnList

        End Function

        ''' <summary>
        ''' Returns a Lwcp message property
        ''' </summary>
        ''' <param name="name">The name of the property to look for</param>
        ''' <returns>ILwcpMessageProperty or Null if not found</returns>
        ''' <remarks></remarks>
        Public Function GetProperty(name As String) As ILwcpMessageProperty Implements ILwcpObject.GetProperty
            Dim propertyValues As IEnumerable(Of ILwcpMessageProperty) = Me.GetProperties()
            ' The whole property list is rebuilt by reflection on every call.
            Dim returnProperty As ILwcpMessageProperty = propertyValues.GetPropertyByName(name)
            Return returnProperty
        End Function


        ''' <summary>
        ''' Return a list of properties which SAP deem settable on the object
        ''' </summary>
        ''' <returns>String() - array list of properties</returns>
        ''' <remarks></remarks>
        ''' <history>
        ''' 2/20/2012	Created
        ''' </history>
        Public Shared Function GetSapDecoratedPropertyNames(target As Object, boolSkipGenerics As Boolean) As List(Of String)
            Dim returnList As List(Of String) = New List(Of String)()
            ' PropertyInfo.GetCustomAttributes ignores its inherit argument, so an override that
            ' does not repeat SapPropertyAttribute is not listed. SubVersion is always left out,
            ' whatever boolSkipGenerics says.
            For Each p As System.Reflection.PropertyInfo In target.[GetType]().GetProperties()
                If Not String.Equals(p.Name, SapObject.sm_SubVersion_PropertyName) Then
                    Dim customAttributes As Object() = p.GetCustomAttributes(GetType(SapPropertyAttribute), False)

                    ' StartsWith is case-sensitive here, so only names beginning with exactly
                    ' "Object" are dropped.
                    If customAttributes.Count > 0 AndAlso Not p.Name.StartsWith("Object") Then
                        If boolSkipGenerics Then
                            ' With boolSkipGenerics set, the base identification properties are
                            ' dropped so only the object's own data remains. FriendlyName on this
                            ' class is decorated, so it is listed when the flag is False.
                            ' StaticObject's own FullName, Name and Id are identification too.
                            If Not String.Equals(p.Name, SapObject.sm_FriendlyName) AndAlso Not String.Equals(p.Name, SapObject.sm_SapId_PropertyName) AndAlso Not String.Equals(p.Name, SapObject.sm_SapObjectType_PropertyName) AndAlso Not String.Equals(p.Name, SapObject.sm_SubVersion_PropertyName) AndAlso GetType(StaticObject).GetProperty(p.Name) Is Nothing Then
                                returnList.Add(p.Name)
                            End If
                        Else
                            returnList.Add(p.Name)
                        End If
                    End If
                End If
            Next p
            Return returnList
        End Function

        ''' <summary>
        ''' Handles processing of a message
        ''' </summary>
        ''' <param name="message">LWCP Message Command header and body</param>
        ''' <remarks></remarks>
        Public Sub UpdateObject(message As ILwcpMessage, treeDepth As Integer) Implements ILwcpObject.UpdateObject
            Dim targetObject As ILwcpObject = Nothing
            Dim objectHierarchy As IList(Of String) = message.GetEnumeratedObjectPath(False)
            Dim compairString As String
            Dim candidateName As LwcpMessageObjectFullName
            Dim boolValue As Boolean
            ' treeDepth indexes the path: at depth d, entry d-1 must name this object and entry d
            ' names the child. With the three-entry path [root, child, leaf], maxDepth is 2. The
            ' root, called at depth 1, checks entry 0 and finds the child in entry 1. The child,
            ' called at depth 2, finds the leaf, and because 2 >= maxDepth the leaf's properties
            ' are updated. Depth 0 on a non-empty path does nothing, so the walk must start at 1.
            ' An empty path gives maxDepth -1, and the properties are applied to this object.
            Dim maxDepth As Integer = objectHierarchy.Count - 1

            ''' Is this a command to update the object itself?
            If treeDepth > maxDepth Then
                targetObject = Me
                boolValue = True
            Else
                ''' Is if for one of the children?
                If treeDepth > 0 Then
                    ''' The object name in this case is in the looking Glass tree hierarchy where the object will be the one who recieves the message
                    compairString = objectHierarchy(treeDepth - 1)
                    ' Compares this object's full-name text with its path entry, ignoring case.
                    boolValue = Me.FullName.ToString().Equals(compairString, StringComparison.OrdinalIgnoreCase)
                    targetObject = Nothing

                    ''' Extract the next depth down
                    compairString = objectHierarchy(treeDepth)

                    ''' So.. loopup that child.
                    For Each child As ILwcpObject In Me.ObjectChildren
                        candidateName = child.FullName
                        ' Children are matched by full-name text, ignoring case; the first match
                        ' wins.
                        If candidateName.ToString().Equals(compairString, StringComparison.OrdinalIgnoreCase) Then
                            targetObject = child
                            Exit For
                        End If
                    Next child

                    ''' If there is no child matching this.. create one!
                    If targetObject Is Nothing AndAlso boolValue Then
                        ' This runs only when this object's own name matched above.
                        ' GetNewObject always returns an object, falling back to LwcpObject.
                        targetObject = GetNewObject(compairString)
                        ' For StaticObject subclasses the setter keeps only the Id; their name
                        ' still comes from the created type.
                        targetObject.FullName = LwcpMessageObjectFullName.Parse(compairString)
                        ' The TryAdd result is not checked; the message continues to targetObject
                        ' either way.
                        Me.ObjectChildren.TryAdd(targetObject, Nothing)
                    End If
                Else
                    boolValue = False
                End If
            End If


            ''' So.. if the depth to that is less than the totall depth.. we still have more to iterate on before 
            ''' we find our way to "SetProperty"
            If boolValue Then
                ''' is this a property?
                If treeDepth >= maxDepth Then
                    targetObject.UpdateProperties(message)
                Else
                    ''' Target property is somewhere on the property chain
                    targetObject.UpdateObject(message, treeDepth + 1)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Update a properties value by name from sap property names and values in a message
        ''' </summary>
        ''' <param name="message">ILwcpMessage - contains property names and values</param>
        ''' <remarks></remarks>
        Public Sub UpdateProperties(message As ILwcpMessage) Implements ILwcpObject.UpdateProperties
            Dim sapDecoratedProperty As Boolean
            ' For each property in the message, a public property with SapPropertyAttribute and
            ' the same name, ignoring case, is preferred. Otherwise an existing dynamic entry in
            ' ObjectProperties is used. If neither exists, a new dynamic entry is created.
            For Each lwcpMessageBuffer As String In message.PropertyList
                Dim lwcpMessageProperty As LwcpMessageProperty = LwcpMessageProperty.Parse(Of LwcpMessageProperty)(lwcpMessageBuffer)
                Dim staticLwcpProperty As LwcpProperty = Nothing
                Dim targetPropertySapInfo As System.Reflection.PropertyInfo = Nothing

                ''' When I add a free property to the object I want tohave a place to put it on the object.  These are not sapinfos rather
                ''' LwcpProperty
                For Each p As System.Reflection.PropertyInfo In [GetType]().GetProperties()
                    sapDecoratedProperty = String.Equals(p.Name, lwcpMessageProperty.Name, StringComparison.OrdinalIgnoreCase) AndAlso
                        p.GetCustomAttributes(GetType(SapPropertyAttribute), False).Length > 0
                    If sapDecoratedProperty Then
                        targetPropertySapInfo = p
                        Exit For
                    End If
                Next p

                ''' Iterate through it until we find it.
                If targetPropertySapInfo Is Nothing Then
                    For Each lwcpProperty As LwcpProperty In Me.ObjectProperties
                        ' sapDecoratedProperty is reused. After both searches it is True only if
                        ' one of them matched. If ObjectProperties is empty, it keeps the False
                        ' left by the reflection search.
                        sapDecoratedProperty = String.Equals(lwcpProperty.Name, lwcpMessageProperty.Name, StringComparison.OrdinalIgnoreCase)
                        If sapDecoratedProperty Then
                            staticLwcpProperty = lwcpProperty
                            Exit For
                        End If
                    Next lwcpProperty
                End If


                If Not sapDecoratedProperty Then
                    ' A new entry keeps the name casing of the first message that used it. Later
                    ' messages match it ignoring case.
                    staticLwcpProperty = New LwcpProperty()
                    Me.ObjectProperties.TryAdd(staticLwcpProperty, Nothing)
                    staticLwcpProperty.Name = lwcpMessageProperty.Name
                End If

                ' The raw string is passed without conversion, so only a decorated String property
                ' takes it. A decorated property of another type, such as FullName, or a read-only
                ' one such as FriendlyName, has had no dynamic entry looked up, so its value is
                ' dropped and the message's other properties still follow.
                If targetPropertySapInfo IsNot Nothing AndAlso targetPropertySapInfo.CanWrite AndAlso targetPropertySapInfo.PropertyType Is GetType(String) Then
                    targetPropertySapInfo.SetValue(Me, lwcpMessageProperty.Value, Nothing)
                Else
                    If staticLwcpProperty IsNot Nothing Then
                        staticLwcpProperty.Value = lwcpMessageProperty.Value
                    End If
                End If

            Next lwcpMessageBuffer
        End Sub

        ''' <summary>
        ''' Create a new object
        ''' </summary>
        ''' <param name="objectName">String - name of object must be IN the format of objectName_id</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetNewObject(objectName As String) As ILwcpObject
            Dim returnObject As ILwcpObject = Nothing
            Dim objectInstance As Object
            Dim tempName As String
            Dim tempId As String
            If objectName IsNot Nothing AndAlso objectName <> String.Empty Then
                ' The name is split at the id separator. Part 0 is matched to a class name, and
                ' part 1 (or "" if absent) is handed to that class's constructor; any further
                ' parts are ignored. A segment with the parts VMODE and 4 creates a VMODE through
                ' New("4").
                Dim nameParts As String() = objectName.Split(LwcpMessageBase.GetIdSeparator())
                tempId = nameParts(0)
                tempName = String.Empty
                If nameParts.Count > 1 Then tempName = nameParts(1)
                'Look through all the types in this assembly
                For Each t As Type In System.Reflection.Assembly.GetExecutingAssembly().GetTypes()
                    ' Only the executing assembly is searched. Contains also matches nested
                    ' namespaces such as Specific.ZIPORT, and when several types share the name,
                    ' the first one GetTypes returns is used.
                    If t.Namespace IsNot Nothing AndAlso t.IsClass AndAlso t.Namespace.Contains("SeltaVo.Pathfinder.Lwcp.DataRoot") AndAlso String.Equals(t.Name, tempId, StringComparison.OrdinalIgnoreCase) Then
                        ' This needs a public constructor taking one String; a matching class
                        ' without one throws MissingMethodException.
                        objectInstance = Activator.CreateInstance(t, tempName)
                        ' A created instance that is not an ILwcpObject is discarded, and the
                        ' LwcpObject fallback below is used.
                        returnObject = TryCast(objectInstance, ILwcpObject)
                        Exit For
                    End If

                Next

            End If
            If returnObject Is Nothing Then
                ' Also reached for Nothing or empty names, which are passed to LwcpObject
                ' unchanged.
                returnObject = New LwcpObject(objectName)

            End If
            Return returnObject
        End Function

        ''' <summary>
        ''' ToString - return a string which represents this object
        ''' </summary>
        ''' <returns>String</returns>
        ''' <remarks>Must be increased to present all the object data to show its state</remarks>
        Public Overrides Function ToString() As String
            Return ToString(Me)
        End Function

        ''' <summary>
        ''' Produces the full-name text, then a space and the properties joined by ", ". With no
        ''' decorated properties only the full name is returned.
        ''' </summary>
        Public Overloads Shared Function ToString(ByRef source As StaticObject) As String
            Dim returnValue As String = String.Empty
            returnValue += source.FullName.ToString()
            'enumerate properties
            If source.GetProperties().Count > 0 Then
                returnValue += " "
                For Each lwcpProperty As ILwcpMessageProperty In source.GetProperties()
                    returnValue += LwcpMessageProperty.ToString(lwcpProperty, False)
                    returnValue += ", "
                Next lwcpProperty
                ' Trim removes every comma and space at both ends. This also cuts such characters
                ' from the start of the full name or the end of the last property's text.
                returnValue = returnValue.Trim(","c, " "c)
            End If
            Return returnValue

        End Function

        ''' <summary>
        ''' Object name
        ''' </summary>
        ''' <returns>Type String</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetSapObjectName() As String

            Return Me.Name

        End Function

        ''' <summary>
        ''' Get the object's list of children
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, System.Collections.IEnumerable)
            Dim returnValue = MyBase.GetSapSubObjectLists()
            ' Dictionary.Add throws if the base already holds either key, so base classes must not
            ' register these names.
            returnValue.Add("ObjectChildren", Me.ObjectChildren)
            returnValue.Add("ObjectProperties", Me.ObjectProperties)
            Return returnValue
        End Function

        ''' <summary>
        ''' Only ObjectName and ObjectId are applied. Any other name, including ObjectFullName,
        ''' returns an empty list without reaching the base class. The returned list holds
        ''' PropertyName only when the value changed.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim hasChanged As Boolean = False
            Dim tempVal As String = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then


            Else
                If String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                    If (Me.Name <> tempVal) Then
                        Me.Name = tempVal
                        hasChanged = String.Equals(Me.Name, tempVal)
                    End If
                Else
                    If String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                        ' VB's <> treats Nothing and "" as equal, so an empty value does not count
                        ' as a change from Nothing.
                        If (Me.Id <> tempVal) Then
                            Me.Id = tempVal
                            hasChanged = True
                        End If
                    End If
                End If
            End If

            Dim returnList As List(Of String) = New List(Of String)()
            If (hasChanged) Then
                returnList.Add(PropertyName)
            End If

            Return returnList

        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' Names are matched ignoring case. A result of Nothing, whether from an unknown name
            ' or from a known property holding Nothing, falls through to
            ' GetBasePropertyValueByName.
            If (String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.FullName
            Else
                If (String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then
                    returnValue = Me.Name
                Else
                    If (String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                        returnValue = Me.Id
                    Else
                        If (String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase)) Then
                            returnValue = Me.Children
                        Else
                            If (String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase)) Then
                                returnValue = Me.ObjectChildren
                            Else
                                If (String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase)) Then
                                    returnValue = Me.Properties
                                Else
                                    If (String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase)) Then
                                        returnValue = Me.ObjectProperties
                                    Else
                                        If (String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase)) Then
                                            returnValue = Me.FriendlyName
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If
            If (returnValue Is Nothing) Then
                returnValue = Me.GetBasePropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function


    End Class
End Namespace
