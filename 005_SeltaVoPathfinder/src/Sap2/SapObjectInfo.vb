' Builds and caches reflection metadata for types marked with SapObjectAttribute. The metadata
' records which properties are SAP properties, which hold sub-object lists or single sub-objects,
' and which carry a long or short id. Instances are made through GetSapObjectInfo, which stores
' one per runtime Type in a shared concurrent dictionary so later lookups skip the reflection
' scan. Each instance method forwards to a shared counterpart that takes the info explicitly.
' GetObjectsByPath resolves a path one segment per level: it lists the object's sub-object
' locations, names each child through GetFullName and GetId, and recurses into a matching child.
' GetId falls back to the child's per-type index inside its container, which is why most naming
' calls accept a containing object.
#Region " Imports "

Imports NLog
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Collections.Generic
Imports SeltaVo.Linq
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Reflection
Imports System.Reflection

#End Region

Namespace Sap2

''' <summary>
''' SapObjectInfo contains information about the structure of 
''' various SapObjects.
''' </summary>
<DebuggerDisplay("{Name}")> _
Public Class SapObjectInfo

#Region " Shared Variables, Properties and Methods "

    Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(SapObjectInfo).FullName)

    ''' <summary>
    ''' Keyed by the runtime Type passed to GetSapObjectInfo. Entries are added there and nothing in
    ''' this class removes them, so each entry lives for the whole process.
    ''' </summary>
    Private Shared sm_SapInfoCache As New System.Collections.Concurrent.ConcurrentDictionary(Of Type, SapObjectInfo)

    ''' <summary>
    ''' The list is passed ByRef so the lambda in GetSubObjectLocations can append to the caller's
    ''' list through the delegate.
    ''' </summary>
    Private Delegate Sub TryToAdd(ByVal item As Object, ByVal attribute As SapSubObjectListAttribute, ByRef list As List(Of SapSubObjectLocation))

#End Region

#Region " Instance Variables, Properties and Methods "

#Region " Instance Variables "

    ''' <summary>
    ''' The described Type. GetId uses it in log messages, and the constructor uses its simple Name
    ''' when the attribute has no alias.
    ''' </summary>
    Private m_ObjectInfo As Type = Nothing

    ''' <summary>
    ''' Holds either the attribute's alias or the type's simple name. It is filled only for SAP
    ''' objects; otherwise Name reports a fixed placeholder.
    ''' </summary>
    Private m_SapObjectName As String = String.Empty
    Private m_IsSapObject As Boolean = False
    Private m_SapObjectAttribute As SapObjectAttribute = Nothing

    Private m_IsSapSubObjectList As Boolean = False
    ''' <summary>
    ''' Set only when the type carries both SapObjectAttribute and SapSubObjectListAttribute, which
    ''' means the object itself is enumerated as a container of sub-objects.
    ''' </summary>
    Private m_SapSubObjectListAttribute As SapSubObjectListAttribute = Nothing

    ''' <summary>
    ''' Wrappers for the properties marked with SapPropertyAttribute, in reflection order. Every
    ''' name-based lookup below scans this list linearly, and the first match wins.
    ''' </summary>
    Private m_SapProperties As New List(Of SapPropertyInfo)

    ''' <summary>
    ''' Properties marked with SapSubObjectListAttribute. Their values are enumerated as collections
    ''' of children.
    ''' </summary>
    Private m_SapSubObjectLists As New List(Of IPropertyInfoExtended)
    ''' <summary>
    ''' Properties marked with SapSubObjectAttribute. Each value counts as one child and is wrapped
    ''' in a one-element list by GetSubObjectLocations.
    ''' </summary>
    Private m_SapSubObjectProperties As New List(Of IPropertyInfoExtended)
    Private m_SapActions As New List(Of SapActionInfo)

    ''' <summary>
    ''' Only the first property found carrying the attribute is kept, and later ones are ignored.
    ''' Reflection does not guarantee the order in which GetProperties returns properties.
    ''' </summary>
    Private m_SapShortId As IPropertyInfoExtended = Nothing
    Private m_SapLongId As IPropertyInfoExtended = Nothing

    ''' <summary>
    ''' Generic wrappers for every instance property. The list is populated only when the type has
    ''' SapObjectAttribute, so for other types it stays empty.
    ''' </summary>
    Private m_Properties As New List(Of IPropertyInfoExtended)
    ''' <summary>
    ''' Copied from SapObjectAttribute.IsStable in the constructor.
    ''' </summary>
    Private m_IsStable As Boolean = False

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns True if item is a SapObject.
    ''' </summary>
    Public ReadOnly Property IsSapObject() As Boolean
        Get
            Return m_IsSapObject
        End Get
    End Property

    Public ReadOnly Property IsSapSubObjectList() As Boolean
        Get
            Return m_IsSapSubObjectList
        End Get
    End Property

    ''' <summary>
    ''' Returns the alias or type name for SAP objects and the literal "NotASapObject" otherwise.
    ''' The initable-type matching in GetObjectsByPath compares path segments against this value.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Dim objectName As String = If(IsSapObject, m_SapObjectName, "NotASapObject")
            Return objectName
        End Get
    End Property

    ''' <summary>
    ''' Valid only when IsSapObject is True. For other types m_SapObjectAttribute stays Nothing, and
    ''' reading this property or Initable throws NullReferenceException.
    ''' </summary>
    Public ReadOnly Property [Alias]() As String
        Get
            Return m_SapObjectAttribute.Alias
        End Get
    End Property

    Public ReadOnly Property Initable() As Boolean
        Get
            Return m_SapObjectAttribute.Initable
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list held by the cached info, not a copy. Any change a caller makes affects
    ''' every later lookup for the same type.
    ''' </summary>
    Public ReadOnly Property Properties() As List(Of SapPropertyInfo)
        Get
            Return m_SapProperties
        End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Leaves every flag False and every list empty. An instance made this way describes no type.
    ''' </summary>
    Public Sub New()

    End Sub

    Private Sub New(ByVal target As Object)
        ' Describes the object's runtime type, not its declared type.
        Me.New(target.GetType)
    End Sub

    Private Sub New(ByVal objectType As Type)

        Me.New()

        m_ObjectInfo = objectType

        ' Closes PropertyInfoExtended over the described type once. Each property below is wrapped
        ' by calling this closed type's constructor with its PropertyInfo.
        Dim genericImplementation As Type = GetType(PropertyInfoExtended(Of )).MakeGenericType(objectType)

        ' Inherit is False, so attributes declared only on a base class do not make a derived type
        ' a SAP object or a list.
        Dim hasSapObjectAttribute As Boolean = objectType.IsDefined(GetType(SapObjectAttribute), False)
        Dim hasSubObjectListAttribute As Boolean = objectType.IsDefined(GetType(SapSubObjectListAttribute), False)

        If hasSapObjectAttribute Then

            ' If the attribute appears more than once, the first instance returned by reflection
            ' is used.
            m_SapObjectAttribute = objectType.GetCustomAttributes(GetType(SapObjectAttribute), False).First

            ' The list attribute is read only for types that are also SAP objects. A type with
            ' only SapSubObjectListAttribute ends up as neither.
            If hasSubObjectListAttribute Then

                m_SapSubObjectListAttribute = objectType.GetCustomAttributes(GetType(SapSubObjectListAttribute), False).First

            End If

            m_Properties = New List(Of IPropertyInfoExtended)

            ' The parameterless GetProperties returns public instance and public static
            ' properties. The loop below drops the static ones.
            Dim pis() As PropertyInfo = objectType.GetProperties()

            ' Initialize our generic implementations.
            For Each p As PropertyInfo In pis
                ' Every property returned has at least one public accessor. The first one decides
                ' whether the property is static.
                If Not p.GetAccessors().First.IsStatic Then

                    Dim pie As IPropertyInfoExtended

                    ' The closed generic type is built with the PropertyInfo as its single
                    ' constructor argument.
                    pie = Activator.CreateInstance(genericImplementation, p)

                    m_Properties.Add(pie)

                End If
            Next

            ' The attribute checks are independent, so one property can land in several lists. For
            ' example, a property can be both a SAP property and the long id.
            For Each item As IPropertyInfoExtended In m_Properties

                Dim isList = False
                Dim isSubList = False

                If item.Info.IsDefined(GetType(SapPropertyAttribute), False) Then
                    m_SapProperties.Add(New SapPropertyInfo(item))
                End If
                If item.Info.IsDefined(GetType(SapSubObjectListAttribute), False) Then
                    m_SapSubObjectLists.Add(item)
                End If

                ' The Is Nothing guard keeps the first short-id property and silently skips any
                ' later one.
                If item.Info.IsDefined(GetType(SapObjectShortIdAttribute), False) Then
                    If m_SapShortId Is Nothing Then
                        m_SapShortId = item
                    End If
                End If

                If item.Info.IsDefined(GetType(SapObjectIdAttribute), False) Then
                    If m_SapLongId Is Nothing Then
                        m_SapLongId = item
                    End If
                End If

                If item.Info.IsDefined(GetType(SapSubObjectAttribute), False) Then
                    m_SapSubObjectProperties.Add(item)
                End If

            Next

        End If

        ' The flags are set after the scan so that [Alias] below reads an attribute that is
        ' already assigned.
        If m_SapObjectAttribute IsNot Nothing Then
            m_IsSapObject = True
            If m_SapSubObjectListAttribute IsNot Nothing Then
                m_IsSapSubObjectList = True
            End If
            ' Example: a type named Spindle with an empty alias gets the name "Spindle", without
            ' its namespace.
            If Not [Alias].IsNullOrEmpty Then
                m_SapObjectName = [Alias]
            Else
                m_SapObjectName = m_ObjectInfo.Name
            End If

            m_IsStable = m_SapObjectAttribute.IsStable

        End If

    End Sub

#End Region

#Region " Factory "

    ''' <summary>
    ''' Returns a SapObjectType given a type, wrapping it in a factory to avoid duplicate creation.
    ''' </summary>
    Public Shared Function GetSapObjectInfo(ByVal sapObject As Object) As SapObjectInfo

        ' A null object yields Nothing rather than an exception. Callers that go on to use the
        ' result must check for this themselves.
        If sapObject IsNot Nothing Then
            Return GetSapObjectInfo(sapObject.GetType)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Two threads can both miss the cache and each build an info. TryAdd keeps the first one
    ''' stored, and the other caller still returns its own equivalent instance.
    ''' </summary>
    Public Shared Function GetSapObjectInfo(ByVal sapObjectType As Type) As SapObjectInfo

        Dim info As SapObjectInfo = Nothing
        Dim foundSapInfo = sm_SapInfoCache.TryGetValue(sapObjectType, info)

        If Not foundSapInfo Then
            info = New SapObjectInfo(sapObjectType)
            If info IsNot Nothing Then
                sm_SapInfoCache.TryAdd(sapObjectType, info)
            End If
        End If
        Return info

    End Function

#End Region

    ''' <summary>
    ''' This wrapper and the public ones below pass Me to the shared overload with the same name.
    ''' The shared versions hold all of the logic.
    ''' </summary>
    Protected Function GetSubObjectLocations(sapObject As Object) As List(Of SapSubObjectLocation)

        Return GetSubObjectLocations(Me, sapObject)

    End Function

    Public Function GetObjectsByPath(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, ByVal objectPath As IList(Of String),
                                     Optional ByVal noCacheRead As Boolean = False, Optional ByVal noCacheWrite As Boolean = False) _
                                     As Dictionary(Of String, List(Of Object))

        Return GetObjectsByPath(Me, clientSettings, sapObject, objectPath, noCacheRead, noCacheWrite)

    End Function

    Public Function GetFullName(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, Optional ByVal containingObject As Object = Nothing) As String

        Return GetFullName(Me, clientSettings, sapObject, containingObject)

    End Function

    Public Function GetId(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, Optional ByVal containingObject As Object = Nothing) As String

        Return GetId(Me, clientSettings, sapObject, containingObject)

    End Function

    Public Function SetPropertyValue(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, ByVal propertyName As String, ByVal propertyValue As String) As Boolean

        Return SetPropertyValue(Me, clientSettings, sapObject, propertyName, propertyValue)

    End Function

    Public Function GetPropertyValue(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, ByVal propertyName As String) As String

        Return GetPropertyValue(Me, clientSettings, sapObject, propertyName)

    End Function

    Public Function GetPropertyFormatInfo(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, ByVal propertyName As String) As String

        Return GetPropertyFormatInfo(Me, clientSettings, sapObject, propertyName)

    End Function

    Public Function GetProperty(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, ByVal propertyName As String) As SapPropertyInfo

        Return GetProperty(Me, clientSettings, sapObject, propertyName)

    End Function

    Public Function GetProperties(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object) As Dictionary(Of String, String)

        Return GetProperties(Me, clientSettings, sapObject)

    End Function

    Public Function GetPropertyNames() As List(Of String)

        Return GetPropertyNames(Me)

    End Function

    Public Function GetPropertyCount() As Integer

        Return GetPropertyCount(Me)

    End Function

    Public Function GetSubObjectLocation(ByVal sapObject As Object, ByVal subObject As Object) As SapSubObjectLocation

        Return GetSubObjectLocation(Me, sapObject, subObject)

    End Function

    Public Function GetSubObjectIndex(ByVal sapObject As Object, ByVal subObject As Object) As Integer

        Return GetSubObjectIndex(Me, sapObject, subObject)

    End Function

    ''' <summary>
    ''' Collects every place where the object's children live, in a fixed order: the object itself
    ''' when it is a list, then the list properties, then the single sub-object properties.
    ''' GetSubObjectIndex and GetSubObjectLocation scan the locations in this order, so the order
    ''' affects indexes and which location matches first.
    ''' </summary>
    Protected Shared Function GetSubObjectLocations(ByVal info As SapObjectInfo, ByVal sapObject As Object) As List(Of SapSubObjectLocation)

        Dim locations As New List(Of SapSubObjectLocation)

        If sapObject IsNot Nothing AndAlso info IsNot Nothing Then

            Dim objectValue As Object
            Dim attribute As SapSubObjectListAttribute

            ' Action to consolidate a Collections under inspection.
            Dim addLocation As TryToAdd

            ' A value that is Nothing or not IEnumerable produces no location. A list property
            ' holding Nothing therefore contributes no children at all.
            addLocation = Sub(item As Object, itemAttribute As SapSubObjectListAttribute, ByRef locationList As List(Of SapSubObjectLocation))

                              Dim collection As IEnumerable = TryCast(item, IEnumerable)

                              If collection IsNot Nothing Then
                                  Dim newLocation = New SapSubObjectLocation(collection, itemAttribute)
                                  locationList.Add(newLocation)
                              End If

                          End Sub

            ' Here the object itself is the container, so it is enumerated directly with the
            ' type-level list attribute.
            If info.IsSapSubObjectList Then

                attribute = info.m_SapSubObjectListAttribute

                addLocation(sapObject, attribute, locations)

            End If

            If info.m_SapSubObjectLists IsNot Nothing AndAlso info.m_SapSubObjectLists.Count > 0 Then

                For Each list As IPropertyInfoExtended In info.m_SapSubObjectLists

                    objectValue = list.GetValue(sapObject)

                    ' The attribute is read again from the property itself. Because IsDefined
                    ' already picked these properties, a non-empty array is expected here.
                    Dim arrAttributes = list.Info.GetCustomAttributes(GetType(SapSubObjectListAttribute), False)
                    attribute = If(arrAttributes.Length > 0, arrAttributes.First, Nothing)

                    addLocation(objectValue, attribute, locations)

                Next

            End If

            If info.m_SapSubObjectProperties IsNot Nothing AndAlso info.m_SapSubObjectProperties.Count > 0 Then

                For Each prop As IPropertyInfoExtended In info.m_SapSubObjectProperties

                    ' Each single sub-object is wrapped in a fresh one-element list so callers can
                    ' enumerate every location the same way. A property value of Nothing still
                    ' yields a list holding Nothing, which GetObjectsByPath skips.
                    Dim propertyList As IList = New List(Of Object)
                    propertyList.Add(prop.GetValue(sapObject))

                    ' A single sub-object property carries a list attribute only when it is also
                    ' marked with SapSubObjectListAttribute. Otherwise the location's attribute is
                    ' Nothing.
                    Dim arrAttributes = prop.Info.GetCustomAttributes(GetType(SapSubObjectListAttribute), False)
                    attribute = If(arrAttributes.Length > 0, arrAttributes.First, Nothing)

                    Dim location = New SapSubObjectLocation(propertyList, attribute)
                    locations.Add(location)

                Next

            End If

        End If

        Return locations

    End Function

    ''' <summary>
    ''' Returns True only for a non-empty path whose last segment is not the object separator and
    ''' whose other segments are either the separator or contain the id separator.
    ''' </summary>
    Private Shared Function IsFullyQualified(ByVal objectPath As IEnumerable(Of String)) As Boolean

        Dim result = True

        If objectPath.Count > 0 Then

            If objectPath.Last = SapMessage.GetObjectSeparator() Then
                result = False
            Else
                For Each item In objectPath
                    If item <> SapMessage.GetObjectSeparator() AndAlso Not item.Contains(LwcpMessageBase.GetIdSeparator) Then
                        result = False
                        Exit For
                    End If
                Next
            End If

        Else

            result = False

        End If

        Return result

    End Function

    ''' <summary>
    ''' Looks up the info by the object's runtime type. A null sapObject makes that lookup return
    ''' Nothing, and the next line then throws NullReferenceException.
    ''' </summary>
    Public Shared Function GetObjectId(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, Optional ByVal containingObject As Object = Nothing) As String

        Dim info = SapObjectInfo.GetSapObjectInfo(sapObject)

        Dim objectId As String = info.GetId(clientSettings, sapObject, containingObject)

        Return objectId

    End Function

    ''' <summary>
    ''' Derives the name with the same alias-or-type-name rule as the constructor. A null sapObject
    ''' makes GetSapObjectInfo return Nothing, so the failure is reported as an
    ''' ArgumentNullException for "info".
    ''' </summary>
    Public Shared Function GetObjectName(ByVal sapObject As Object) As String

        Dim info As SapObjectInfo = GetSapObjectInfo(sapObject)

        If info IsNot Nothing Then
            If sapObject IsNot Nothing Then
                If Not info.Alias.IsNullOrEmpty Then
                    Return info.Alias
                Else
                    Return sapObject.GetType().Name
                End If
            Else
                Throw New ArgumentNullException("sapObject")
            End If
        Else
            Throw New ArgumentNullException("info")
        End If

    End Function

    ''' <summary>
    ''' Resolves the path below sapObject. Each key is a full name path joined by the object
    ''' separator. Each value lists the objects along that path, starting at this level's child and
    ''' ending at the leaf. Example: for the path [a, separator, b], this call consumes a, strips
    ''' the separator and recurses with [b]. The child returns {b': [leaf]}, which becomes {a' +
    ''' separator + b': [child, leaf]}. A lone trailing separator acts as a wildcard that returns
    ''' every SAP child.
    ''' </summary>
    Public Shared Function GetObjectsByPath(ByVal info As SapObjectInfo, ByVal clientSettings As SapProtocolSettings,
                                            ByVal sapObject As Object, ByVal objectPath As IList(Of String),
                                            Optional ByVal noCacheRead As Boolean = False, Optional ByVal noCacheWrite As Boolean = False) _
                                            As Dictionary(Of String, List(Of Object))

        Dim returnObjects As New Dictionary(Of String, List(Of Object))
        Dim isLast = False
        Dim isMiddle = False

        ' Make sure we have a copy of the collection so we don't change it!
        Dim objectPathCopy As IList(Of String) = New List(Of String)(objectPath)

        Dim currentObjectId = String.Empty
        Dim matchFound = False ' Used simply as a flag to terminate the loop.

        If Not matchFound Then

            If objectPathCopy.Count > 0 Then

                ' Take(1) followed by Aggregate simply yields the first segment. The segment is
                ' then removed from the copy, so objectPathCopy holds only what remains below this
                ' level.
                Dim firstElement = objectPathCopy.Take(1).Aggregate(Function(first, second) first + second)
                objectPathCopy.RemoveAt(0)
                isLast = objectPathCopy.Count = 0
                ' isMiddle marks a segment that is only the object separator. Together with
                ' isLast, it means "return all children here".
                isMiddle = firstElement = SapMessage.GetObjectSeparator()

                Dim subObjectLocations As List(Of SapSubObjectLocation) = info.GetSubObjectLocations(sapObject)
                For Each subObjectLocation As SapSubObjectLocation In subObjectLocations

                    ' A location without a list contributes nothing and is skipped.
                    If subObjectLocation.List Is Nothing Then
                        Debugger.Break()
                        Continue For
                    End If

                    For Each subObject As Object In subObjectLocation.List

                        If subObject Is Nothing Then
                            Continue For
                        End If

                        Dim subObjectInfo As SapObjectInfo = GetSapObjectInfo(subObject)

                        ' Children whose types lack SapObjectAttribute are not addressable by
                        ' path, so they are skipped with a debug log.
                        If Not subObjectInfo.IsSapObject Then
                            sm_Logger.Log(LogLevel.Debug, "SubObject of Type: {0} is not a SapObject. (Make sure it is decorated with SapObjectAttribute.)", subObject.GetType.FullName)
                            Continue For
                        End If

                        ' sapObject is passed as the container so GetId can fall back to the
                        ' child's index when the child has no id value.
                        Dim subObjectFullName = subObjectInfo.GetFullName(clientSettings, subObject, sapObject)

                        ' Wildcard case: every SAP child is returned under its own full name. If
                        ' two children produce the same name, only the first is kept and the
                        ' duplicate is logged.
                        If isLast AndAlso isMiddle Then

                            ' If we match a MiddleWildcard we simply add the object to the 
                            ' repposnse list and continue with another sibling object.
                            If Not returnObjects.ContainsKey(subObjectFullName) Then
                                returnObjects.Add(subObjectFullName, New List(Of Object) From {subObject})
                            Else
                                sm_Logger.Log(LogLevel.Debug, "Return list already contains an object with Key: {0}", subObjectFullName)
                            End If

                        ElseIf SapMessage.EquateObjectPaths(firstElement, subObjectFullName) Then

                            ' A leaf match ends both loops through matchFound, so at most one leaf
                            ' is returned on this path.
                            If isLast Then
                                returnObjects.Add(subObjectFullName, New List(Of Object) From {subObject})
                                matchFound = True
                            Else

                                ' This drops the separator between two named segments. The Count >
                                ' 1 guard keeps a lone separator, so the child receives it as its
                                ' wildcard segment.
                                If objectPathCopy.Count > 1 AndAlso String.Equals(objectPathCopy.First, SapMessage.GetObjectSeparator()) Then
                                    objectPathCopy.RemoveAt(0)
                                End If

                                ' The recursion uses the child's own cached info, so the child's
                                ' type decides where its grandchildren are looked up.
                                Dim objects = subObjectInfo.GetObjectsByPath(clientSettings, subObject, objectPathCopy, noCacheRead, noCacheWrite)

                                For Each entry As KeyValuePair(Of String, List(Of Object)) In objects
                                    Dim completeKey = $"{subObjectFullName}{SapMessage.GetObjectSeparator()}{entry.Key}"
                                    Dim completeValue = entry.Value
                                    ' The child is prepended to the list returned by the
                                    ' recursion, which that call built fresh. The value is
                                    ' therefore the chain from this level's child down to the
                                    ' leaf.
                                    completeValue.Insert(0, subObject)

                                    ' Different children can produce the same composite key. Their
                                    ' chains are then concatenated into one list instead of
                                    ' throwing.
                                    If returnObjects.ContainsKey(completeKey) Then
                                        returnObjects(completeKey).AddRange(completeValue)
                                    Else
                                        returnObjects.Add(completeKey, completeValue)
                                    End If
                                Next


                            End If

                        End If

                        If matchFound Then
                            ' Stop processing once we have found first match.
                            Exit For
                        End If

                    Next

                    ' At the last segment, each list location may offer initable types. These are
                    ' types declared by the list attribute that should still be reported when no
                    ' instance of them exists yet.
                    If isLast Then

                        Dim listAttribute = DirectCast(subObjectLocation.Attribute, SapSubObjectListAttribute)
                        If listAttribute IsNot Nothing Then
                            ' If this is a SubObjectList, and the requested object is initable, and the object was not found, initialize.
                            Dim initableTypes As New List(Of System.Type)
                            ' A wildcard offers every initable type. A named segment offers only
                            ' the types whose Name matches it.
                            If isMiddle Then
                                initableTypes.AddRange(listAttribute.SubObjectInitableTypes)
                            Else
                                For Each sapObjectType In listAttribute.SubObjectInitableTypes
                                    Dim subInfo = GetSapObjectInfo(sapObjectType)
                                    Dim fullName = subInfo.Name
                                    If SapMessage.EquateObjectPaths(firstElement, fullName) Then
                                        initableTypes.Add(sapObjectType)
                                    End If
                                Next
                            End If
                            If initableTypes.Count > 0 Then
                                ' A type is dropped when some returned chain already ends in an
                                ' object of exactly that type. returnObjects builds up across
                                ' locations, so objects found in earlier locations count as well.
                                For Each pair In returnObjects
                                    Dim subObject As Object = pair.Value.Last
                                    Dim subObjectType = subObject.GetType()
                                    If initableTypes.Contains(subObjectType) Then
                                        initableTypes.Remove(subObjectType)
                                        If initableTypes.Count = 0 Then
                                            Exit For
                                        End If
                                    End If
                                Next
                                If (initableTypes.Count > 0) Then
                                    For Each initableType In initableTypes
                                        Dim subInfo = GetSapObjectInfo(initableType)
                                        If subInfo.IsSapObject Then
                                            Dim fullName = subInfo.Name
                                            If Not returnObjects.ContainsKey(fullName) Then
                                                ' The placeholder is keyed by the bare type name
                                                ' with no id, and its value holds the Type object
                                                ' itself rather than an instance.
                                                ' GetSubObjectLocation accepts such Type
                                                ' placeholders in its second pass.
                                                returnObjects.Add(fullName, New List(Of Object) From {initableType})
                                            End If
                                        Else
                                            Debugger.Break()
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            sm_Logger.Log(LogLevel.Trace, "List does not have SubObjectListAttribute.")
                        End If

                    End If

                    If matchFound Then
                        ' Stop processing once we have found first match.
                        Exit For
                    End If

                Next

            End If

        End If

        Return returnObjects

    End Function

    ''' <summary>
    ''' Joins the name and id with the id separator. Example: a name "Axis" with id "2" becomes
    ''' "Axis", then the id separator, then "2". An empty id yields just the name. A null sapObject
    ''' throws ArgumentNullException before any lookup.
    ''' </summary>
    Public Shared Function GetFullName(ByVal info As SapObjectInfo, ByVal clientSettings As SapProtocolSettings,
                                       ByVal sapObject As Object, Optional ByVal containingObject As Object = Nothing) As String

        Dim fullName As String = Nothing

        If sapObject IsNot Nothing Then

            Dim objectId = info.GetId(clientSettings, sapObject, containingObject)

            Dim objectName = info.Name

            If objectId <> String.Empty Then
                fullName = $"{objectName}{LwcpMessageBase.GetIdSeparator()}{objectId}"
            Else
                fullName = objectName
            End If

        Else
            Throw New ArgumentNullException("sapObject")
        End If

        Return fullName

    End Function

    ''' <summary>
    ''' Returns a given objects Id.
    ''' </summary>
    Public Shared Function GetId(ByVal info As SapObjectInfo, ByVal clientSettings As SapProtocolSettings,
                                 ByVal sapObject As Object, Optional ByVal containingObject As Object = Nothing) As String

        ' The id is chosen in this order: the long id, then the short id when the settings ask for
        ' short ids, then the index in the container, and finally "<Unknown>". Separators are then
        ' bracketed and spaces replaced.
        Dim objectId As String = String.Empty
        Dim isShortId As Boolean

        ' With null settings no id property is read at all, so the id always comes from the index
        ' fallback.
        If clientSettings IsNot Nothing Then

            If info.m_SapLongId IsNot Nothing Then

                ' A long id takes precedence even when UseShortIds is True. Its value must not be
                ' Nothing, because ToString is called on it directly.
                objectId = info.m_SapLongId.GetValue(sapObject).ToString

            ElseIf clientSettings.UseShortIds AndAlso info.m_SapShortId IsNot Nothing Then

                ' Used only when the type has no long-id property. isShortId affects only which
                ' label the debug log prints.
                objectId = info.m_SapShortId.GetValue(sapObject).ToString

                If objectId.IsNullOrEmpty Then
                    If info.m_SapLongId IsNot Nothing Then
                        objectId = info.m_SapLongId.GetValue(sapObject).ToString
                    End If
                Else
                    ' If we returned a short id then we need to wrap it in brackets because it is a short id. (Not yet wraped.)
                    isShortId = True
                End If

            End If

        End If

        ' An empty id here means no id property applied or the property returned an empty string.
        ' Either way, the object's position in its container becomes its id.
        If objectId.IsNullOrEmpty Then

            ' We have an empty string (no Id), a length of something but no valid characters, or an object with no Id to specify.
            ' Use it's position in a collection container as it's Id.

            Dim containingSubObjectLocation As SapSubObjectLocation = info.GetSubObjectLocation(containingObject, sapObject)

            If containingSubObjectLocation IsNot Nothing Then

                ' The index is zero-based and counts only earlier items of exactly the same
                ' runtime type. Example: in the list [A1, B1, A2], A2 gets "1" and B1 gets "0".
                objectId = info.GetSubObjectIndex(containingObject, sapObject).ToString

                If sm_Logger.IsEnabled(LogLevel.Debug) Then
                    ' Frame 0 of a fresh StackTrace is the current method, so the log reports the
                    ' name "GetId".
                    sm_Logger.Log(LogLevel.Debug, ".{0}: Object Id was not found; using Index: '{1}' for instance of Type: '{2}' .", New StackTrace(0, False).GetFrame(0).GetMethod.Name, objectId, info.m_ObjectInfo.Name)
                End If

            Else

                objectId = "<Unknown>"

                If sm_Logger.IsEnabled(LogLevel.Debug) Then
                    sm_Logger.Log(LogLevel.Debug, ".{0}: Object Id was not found; unable to identify Index; for instance of Type: '{1}' .", New StackTrace(0, False).GetFrame(0).GetMethod.Name, info.m_ObjectInfo.Name)
                End If

            End If

        ElseIf sm_Logger.IsEnabled(LogLevel.Debug) Then
            sm_Logger.Log(LogLevel.Debug, ".{0}: Object Id was found; using {3}: '{1}' for instance of Type: '{2}' ObjectId: '{4}' .",
                          New StackTrace(0, False).GetFrame(0).GetMethod.Name, objectId, info.m_ObjectInfo.Name, If(isShortId, "ShortId", "LongId"), objectId)
        End If

        ' Wrap Marked Object names in braces.
        If objectId.Contains(SapMessage.GetObjectSeparator()) OrElse
           objectId.Contains(LwcpMessageBase.GetIdSeparator()) Then
            objectId = $"[{objectId}]"
        End If

        ' Replace any spaces with underline.
        If objectId.Contains(" ") Then
            ' This runs after bracketing, so an id like "a b" becomes "a_b", and a bracketed id
            ' with spaces keeps its brackets.
            objectId = objectId.Replace(" "c, "_"c)
        End If

        Return objectId

    End Function

    ''' <summary>
    ''' The values come from SapPropertyInfo.GetValue, keyed by SAP name. Two SAP properties sharing
    ''' a name make Dictionary.Add throw ArgumentException.
    ''' </summary>
    Public Shared Function GetProperties(ByVal info As SapObjectInfo, ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object) As Dictionary(Of String, String)

        Dim propertyValues As New Dictionary(Of String, String)
        For Each prop As SapPropertyInfo In info.m_SapProperties
            propertyValues.Add(prop.Name, prop.GetValue(clientSettings, sapObject))
        Next
        Return propertyValues

    End Function

    Public Shared Function GetPropertyNames(ByVal info As SapObjectInfo) As List(Of String)

        Dim propNames As New List(Of String)
        For Each prop As SapPropertyInfo In info.m_SapProperties
            propNames.Add(prop.Name)
        Next
        Return propNames

    End Function

    ''' <summary>
    ''' Matches either the SAP name or the CLR property name, ignoring case under the current
    ''' culture. The first match wins, and Nothing means no match.
    ''' </summary>
    Public Shared Function GetProperty(ByVal info As SapObjectInfo, ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, ByVal propertyName As String) As SapPropertyInfo

        Dim propInfo As SapPropertyInfo = Nothing

        For Each prop As SapPropertyInfo In info.m_SapProperties
            If String.Equals(prop.Name, propertyName, StringComparison.CurrentCultureIgnoreCase) OrElse
               String.Equals(prop.ClrPropertyInfo.Name, propertyName, StringComparison.CurrentCultureIgnoreCase) Then
                propInfo = prop
                Exit For
            End If
        Next

        Return propInfo

    End Function

    ''' <summary>
    ''' Unlike the getters, this matches only the SAP name, not the CLR name. It returns True when a
    ''' matching property was found and SetValue was called.
    ''' </summary>
    Public Shared Function SetPropertyValue(ByVal info As SapObjectInfo, ByVal clientSettings As SapProtocolSettings,
                                            ByVal sapObject As Object, ByVal propertyName As String, ByVal propertyValue As String) As Boolean

        Dim result As Boolean = False

        For Each prop In info.m_SapProperties

            If String.Equals(prop.Name, propertyName, StringComparison.CurrentCultureIgnoreCase) Then
                prop.SetValue(clientSettings, sapObject, propertyValue)
                result = True
                Exit For
            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Uses the same SAP-or-CLR name matching as GetProperty. An unknown name returns String.Empty,
    ''' which looks the same as a property whose value is empty.
    ''' </summary>
    Public Shared Function GetPropertyValue(ByVal info As SapObjectInfo, ByVal clientSettings As SapProtocolSettings,
                                            ByVal sapObject As Object, ByVal propertyName As String) As String

        Dim propName As String
        Dim clrPropName As String
        Dim propValue = String.Empty

        For Each prop In info.m_SapProperties
            propName = prop.Name
            clrPropName = prop.ClrPropertyInfo.Name
            If String.Equals(propName, propertyName, StringComparison.CurrentCultureIgnoreCase) OrElse
               String.Equals(clrPropName, propertyName, StringComparison.CurrentCultureIgnoreCase) Then
                propValue = prop.GetValue(clientSettings, sapObject)
                Exit For
            End If
        Next

        Return propValue

    End Function

    ''' <summary>
    ''' Uses the same name matching as GetPropertyValue. It returns String.Empty when no property
    ''' matches.
    ''' </summary>
    Public Shared Function GetPropertyFormatInfo(ByVal info As SapObjectInfo, ByVal clientSettings As SapProtocolSettings,
                                                 ByVal sapObject As Object, ByVal propertyName As String) As String

        Dim propName As String
        Dim clrPropName As String
        Dim propFormatInfo = String.Empty

        For Each prop In info.m_SapProperties
            propName = prop.Name
            clrPropName = prop.ClrPropertyInfo.Name
            If String.Equals(propName, propertyName, StringComparison.CurrentCultureIgnoreCase) OrElse
               String.Equals(clrPropName, propertyName, StringComparison.CurrentCultureIgnoreCase) Then
                propFormatInfo = prop.GetFormatInfo(clientSettings, sapObject)
                Exit For
            End If
        Next

        Return propFormatInfo

    End Function

    Public Shared Function GetPropertyCount(ByVal info As SapObjectInfo) As Integer

        Dim count = 0

        ' m_SapProperties is created with the instance, so the count is zero for non-SAP types.
        If info.m_SapProperties IsNot Nothing Then
            count = info.m_SapProperties.Count
        End If

        Return count

    End Function

    ''' <summary>
    ''' Counts, across all locations of sapObject in scan order, the earlier items whose runtime
    ''' type equals subObject's type, stopping at the identical reference. Items in earlier
    ''' locations also advance the count. If subObject is never found, the result is the total
    ''' number of same-type items. A null subObject throws at GetType.
    ''' </summary>
    Public Shared Function GetSubObjectIndex(ByVal info As SapObjectInfo, sapObject As Object, subObject As Object) As Integer

        Dim subObjectIndex = 0
        Dim found = False
        Dim info_ = GetSapObjectInfo(sapObject)

        Dim subObjectLocations As List(Of SapSubObjectLocation) = info_.GetSubObjectLocations(sapObject)

        Dim subObjectType As Type = subObject.GetType()

        For Each subObjectLocation In subObjectLocations

            For Each item In subObjectLocation.List
                ' Identity (Is) is used, not Equals. An equal but distinct instance is not treated
                ' as the item and is counted like any other.
                If item Is subObject Then
                    found = True
                    Exit For
                ElseIf item IsNot Nothing AndAlso item.GetType Is subObjectType Then
                    subObjectIndex += 1
                End If
            Next

            If found Then
                ' When we find the correct collection search for the index of the item.
                Exit For
            End If

        Next

        Return subObjectIndex

    End Function

    ''' <summary>
    ''' Returns the first location that holds subObject. Concurrent collections are searched through
    ''' TryGetItem and IList containers through Contains, which uses Equals. Enumerables that are
    ''' neither are not searched in this first pass. Any null argument yields Nothing.
    ''' </summary>
    Public Shared Function GetSubObjectLocation(ByVal info As SapObjectInfo, sapObject As Object, subObject As Object) As SapSubObjectLocation

        Dim subObjectLocation As SapSubObjectLocation = Nothing

        If info IsNot Nothing AndAlso sapObject IsNot Nothing AndAlso subObject IsNot Nothing Then

            Dim value As Object = Nothing
            Dim info_ = GetSapObjectInfo(sapObject)
            Dim locations = info_.GetSubObjectLocations(sapObject)
            Dim subObjectType As Type = subObject.GetType()

            For Each location In locations

                Dim concurrentList = TryCast(location.List, IConcurrentCollection)

                If concurrentList IsNot Nothing Then
                    If concurrentList.TryGetItem(subObject, value) Then
                        subObjectLocation = location
                        Exit For
                    End If
                Else
                    Dim list = TryCast(location.List, System.Collections.IList)
                    If list IsNot Nothing AndAlso list.Contains(subObject) Then
                        subObjectLocation = location
                        Exit For
                    End If
                End If
            Next

            ' The second pass recognises the Type placeholders that GetObjectsByPath adds for
            ' initable types. It matches them against each list attribute's
            ' SubObjectInitableTypes.
            If subObjectLocation Is Nothing Then

                For Each location In locations

                    If location.Attribute IsNot Nothing Then

                        For Each genericTypedItem In location.Attribute.SubObjectInitableTypes
                            Try

                                ' For an ordinary object the DirectCast throws
                                ' InvalidCastException, which is caught and logged at Trace. Exit
                                ' For leaves only the inner loop, so a later location that also
                                ' matches replaces the earlier one.
                                If DirectCast(subObject, Type) Is genericTypedItem Then
                                    subObjectLocation = location
                                    Exit For
                                End If

                            Catch ex As Exception
                                sm_Logger.Log(LogLevel.Trace, "List has changed so init from nothing is no longer possible")
                            End Try
                        Next

                    End If

                Next
                ' Now if we have not found any containing object then the object was not explicitly added and we cannot verify it.
            End If

        End If

        Return subObjectLocation

    End Function

    ''' <summary>
    ''' Resolves the path with both no-cache flags set to True. It then compares only the final key
    ''' of the result, ignoring invariant-culture case, with the path rendered by
    ''' ToFullSapObjectPath. A path that matches only partway therefore returns False.
    ''' </summary>
    Public Shared Function ObjectPathExists(ByVal fullObjectPath As IList(Of String), ByVal sapObject As Object,
                                      ByVal clientSettings As SapProtocolSettings) As Boolean

        Dim info As SapObjectInfo = GetSapObjectInfo(sapObject.GetType())
        Dim matchingObjects As Dictionary(Of String, List(Of Object)) = GetObjectsByPath(info, clientSettings, sapObject, fullObjectPath, True, True)

        If matchingObjects.Count = 0 Then
            Return False
        Else
            Return String.Equals(matchingObjects.Keys.Last, fullObjectPath.ToFullSapObjectPath(), StringComparison.InvariantCultureIgnoreCase)
        End If

    End Function

    Public Shared Function ObjectPathExists(ByVal sapMessage As SapMessage, sapObject As Object, ByVal clientSettings As SapProtocolSettings) As Boolean

        ' The path is taken from the message's enumerated object path and then checked against
        ' sapObject.
        Dim path As IList(Of String) = sapMessage.GetEnumeratedObjectPath(True)

        Return ObjectPathExists(path, sapObject, clientSettings)

    End Function

    Public Shared Function ObjectPathExists(ByVal fullObjectPath As String, sapObject As Object, ByVal clientSettings As SapProtocolSettings) As Boolean

        ' The string path is split into segments on '.' before the list-based overload does the
        ' matching.
        Dim path As IList(Of String) = LwcpMessageBase.GetEnumeratedObjectPath(fullObjectPath, True, "."c)

        Return ObjectPathExists(path, sapObject, clientSettings)

    End Function

    Public Shared Sub AddLookup(fullPathToMatch As String, ByVal parentObject As Object, objectPath As Dictionary(Of String, List(Of Object)), clientSettings As SapProtocolSettings)

    End Sub

    Public Shared Sub AddLookup(sapObject As Object, parentObject As Object)

    End Sub

    Public Shared Sub RemoveObjectFromCache(ByVal removeObject As Object)

    End Sub

#End Region

End Class

End Namespace
