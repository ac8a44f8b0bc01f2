#Region "Imports"

Imports SeltaVo.Collections
Imports SeltaVo.Math
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Lwcp

#End Region

Namespace Sap2
Public MustInherit Class SapObject
  Implements ISapObject

#Region "Statics"

  Public Shared sm_FriendlyName As String = "FriendlyName"
  ''' <summary>
  ''' The caches are keyed by the exact runtime type and are never cleared, so each type is
  ''' reflected at most once per cache apart from concurrent first calls.
  ''' </summary>
  Private Shared sm_PropertyNameLookups As New System.Collections.Concurrent.ConcurrentDictionary(Of Type, List(Of String))
  Public Shared sm_SapId_PropertyName As String = "SapId"
  Public Shared sm_SapObjectType_PropertyName As String = "SapObjectType"
  Public Shared sm_SubVersion_PropertyName As String = "SubVersion"
  Private Shared sm_PropertyMetaData As New System.Collections.Concurrent.ConcurrentDictionary(Of Type, System.Collections.Concurrent.ConcurrentDictionary(Of String, SapPropertyMetaData))
#End Region

#Region "Constants"

  Private Const NO_FRIENDLYNAME_PROPERTY As String = "<NONE>"
  Public Const UNKNOWN_ID As String = "<Unknown>"

#End Region

#Region "Member Variables"

  ''' <summary>
  ''' Empty means the friendly-name property has not been looked up yet for this instance.
  ''' </summary>
  Private m_FriendlyNamePropertyName As String = String.Empty
  Protected m_PrimaryObjectPath As String
  Private m_SubVersion As DateTimeOffset

#End Region

#Region "Constructor"

  Public Sub New()
    ' The mount collections are created before anything else, and assigning the WithEvents fields
    ' is what hooks their handlers. Calling _New again replaces the collections and unhooks the
    ' old ones.
    _New()
    m_PrimaryObjectPath = String.Empty
    ' MinValue stands for a subversion that has not been set.
    m_SubVersion = DateTimeOffset.MinValue
  End Sub

#End Region

#Region "Sap Object Base Properties"

  ''' <summary>
  ''' Property SapId.
  ''' </summary>
  Public Overridable ReadOnly Property SapId() As String Implements ISapObject.SapId
    Get
      ' Default id when a derived type does not override it. GetSapObjectNameWithId encapsulates
      ' this value like any other id.
      Return "0"
    End Get
  End Property

  ''' <summary>
  ''' Property Friendly Name.
  ''' </summary>
  ''' <remarks>Just an Overridable Property.</remarks>
  Public Overridable ReadOnly Property FriendlyName() As String Implements ISapObject.FriendlyName
    Get
      Return GetFriendlyName(Me)
    End Get
  End Property

  ''' <summary>
  ''' Property Save Object Type.
  ''' </summary>
  ''' <remarks>Just an Overridable Property.</remarks>
  Public Overridable ReadOnly Property SapObjectType() As String Implements ISapObject.SapObjectType
    Get
      Return GetSapObjectName()
    End Get
  End Property

  ''' <summary>
  ''' String Path to the objects Primary Object Path.
  ''' </summary>
  Public Overridable Property PrimaryObjectPath As String Implements ISapObject.PrimaryObjectPath
    Get
      Return m_PrimaryObjectPath
    End Get
    Set(ByVal value As String)
      m_PrimaryObjectPath = value
    End Set
  End Property

#Region "SubVersion"

  ''' <summary>
  ''' Represents the subversion of the object (something akin to the last modification date)
  ''' </summary>
  Public Overridable Property SubVersion As DateTimeOffset Implements ISapObject.SubVersion
    Get
      Return m_SubVersion
    End Get
    Set(ByVal value As DateTimeOffset)
      m_SubVersion = value
    End Set
  End Property

#End Region

#End Region

#Region "Events"

  Public Event SubObjectAdded As EventHandler(Of SubObjectAddRemoveEventArgs) Implements ISapObject.SubObjectAdded
  Public Event SubObjectRemoved As EventHandler(Of SubObjectAddRemoveEventArgs) Implements ISapObject.SubObjectRemoved

  Public Event BeingRemoved As EventHandler(Of EventArgs) Implements ISapObject.BeingRemoved
  Public Event SapObjectPropertyChanged As EventHandler(Of SapObjectPropertyChangedEventArgs) Implements ISapObject.SapObjectPropertyChanged

#End Region

#Region "Event Raising"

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

#End Region

#Region "Sub Object Event Handling"

#Region "Sub Object Add/Remove Events"

  Protected Overridable Sub _SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs, Optional ByVal skipCopy As Boolean = False)

    If skipCopy = False Then
      ' By default the event is re-raised with this object appended to the object path, so
      ' listeners further up see the full path. skipCopy is for callers that already built the
      ' copy.
      OnSubObjectAdded(SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me))
    Else
      OnSubObjectAdded(e)
    End If

  End Sub

  Protected Overridable Sub _SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs, Optional ByVal skipCopy As Boolean = False)

    If skipCopy = False Then
      OnSubObjectRemoved(SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me))
    Else
      OnSubObjectRemoved(e)
    End If

  End Sub

#End Region

#End Region

#Region "Base Class Methods"

#Region "Get Sap Object Name With Id"

  ''' <summary>
  ''' Get Sap Object Name With Id
  ''' </summary>
  Public Function GetSapObjectNameWithId() As String Implements ISapObject.GetSapObjectNameWithId
    Return GetSapObjectNameWithId(Me)
  End Function

#End Region

#Region "GetSapObjectName"

  ''' <summary>
  ''' If overridden, returns the actual LWS type and can be used for other 
  ''' methods which may depend on the type when name lookup doesn't work 
  ''' (e.g., when a class gets extended)
  ''' </summary>
  Public Overridable Function GetSapObjectName() As String Implements ISapObject.GetSapObjectName
    Return Me.GetType.Name
  End Function

#End Region

#Region "GetSapSubObjects"

  ''' <summary>
  ''' When called it is expected the implementer will return all sub-objects
  ''' that are children
  ''' </summary>
  Public Overridable Function GetSapSubObjects(
                          includeSubObjectLists As Boolean, 
                          includeMounts As Boolean) As List(Of ISapObject) Implements ISapObject.GetSapSubObjects
    Dim sapObjects As New List(Of ISapObject)
    ' Cluster data is placed first and is added whenever the object is a cluster item, regardless
    ' of includeSubObjectLists.
    Dim clusterItem As Clustering.IClusterItem = TryCast(Me, Clustering.IClusterItem)
    If clusterItem IsNot Nothing Then
      sapObjects.Add(clusterItem.ClusterData)
    End If
    If includeSubObjectLists Then
      For Each subObjectList As IEnumerable In GetSapSubObjectLists.Values
        If Not includeMounts Then
          ' Mount lists are recognised by type, so any SapMountPointList, not only Mounts, is
          ' skipped when includeMounts is False.
          Dim mountPointList As SapMountPointList = TryCast(subObjectList, SapMountPointList)
          If mountPointList Is Nothing Then
            sapObjects.AddRange(subObjectList.GetSapObjectsFromList)
          End If
        Else
          sapObjects.AddRange(subObjectList.GetSapObjectsFromList)
        End If
      Next
    End If
    Return sapObjects
  End Function

#End Region

#Region "GetPropertyNames"

  ''' <summary>
  ''' Gets the list of supported properties for the given save object type.
  ''' </summary>
  Public Overridable Function GetPropertyNames As List(Of String) Implements ISapObject.GetPropertyNames
    Return GetPropertyNames(Me.GetType)
  End Function

#End Region

#Region "ConvertPropertyValueBeforeDivert"

  ''' <summary>
  ''' Some functions execute a lookup which establishes a local value.  Others convert something at the last moment before diverting.
  ''' This is a method for the class to do that last-second conversion.
  ''' </summary>
  Public Overridable Function ConvertPropertyValueBeforeDivertToDevice(propertyName As String, value As String) As String Implements ISapObject.ConvertPropertyValueBeforeDivertToDevice

    ' The base class converts nothing and passes the value through.
    Return value

  End Function

#End Region

#Region "GetSapProperties"

  ''' <summary>
  ''' Test to see if this property should be excluded from returning.
  ''' </summary>
  ''' <param name="excludeList"></param>
  ''' <param name="propertyName"></param>
  ''' <param name="propertyValue" QUESTION="We may need to depend on value only in case we have two savetypes that include what might be the same property name with different values.  We shall see when we get there."></param>
  ''' <remarks>There seems like perhaps a better way to do this, but this is more very importantly backwards compatible to the code at this time.</remarks>
  Public Shared Function TestSapPropertyForExclusion(excludeList As Dictionary(Of String, SapMessageProperty),
                                                      propertyName As String,
                                                      propertyValue As String) As Boolean
    Dim isExcludeProperty As Boolean = False

    If excludeList IsNot Nothing Then
      ' A null list or a name that is not listed never excludes. A property is excluded only when
      ' the listed value equals the given value.
      If excludeList.ContainsKey(propertyName) Then
        If excludeList.Item(propertyName).Value = propertyValue Then
          isExcludeProperty = True
        End If
      End If
    End If

    Return isExcludeProperty
  End Function

  ''' <summary>
  ''' Gets the list of SAP properties with values which is suitable to be
  ''' passed to a SapMessage.
  ''' </summary>
  ''' <param name="excludeList"></param>
  Public Shared Function GetSapProperties(target As ISapObject,
                                          Optional excludeList As Dictionary(Of String, SapMessageProperty) = Nothing) _
                            As List(Of SapMessageProperty)

    Dim propertyList As New List(Of SapMessageProperty)
    Dim propertyValue As Object

    Dim propertyValueString As String
    Dim propertyValueDate As DateTimeOffset
    Dim excludeProperty As Boolean
    Dim propertyValueMessage As SapMessage

    propertyValue = Nothing

    For Each propertyName As String In target.GetPropertyNames
      ' The first exclusion test uses an empty value, so an exclude entry whose value is empty
      ' drops the property without calling GetPropertyValueByName at all.
      excludeProperty = TestSapPropertyForExclusion(excludeList, propertyName, String.Empty)

      If excludeProperty = False Then
        propertyValue = target.GetPropertyValueByName(propertyName)
      End If

      ' propertyValue is not reset on each pass, so an excluded property could still hold the
      ' previous property's value here; the excludeProperty test is what keeps that stale value
      ' from being emitted.
      If (propertyValue IsNot Nothing) AndAlso (excludeProperty = False) Then
        ' Exact type comparison, so a DateTimeOffset goes out in the SAP date-time text and not
        ' through ToString. A type derived from SapMessage does not match the next branch and
        ' falls through to ToString.
        If propertyValue.GetType Is GetType(DateTimeOffset) Then
          propertyValueDate = DirectCast(propertyValue, DateTimeOffset)
          propertyValueString = propertyValueDate.ToSapDateTimeString
          If TestSapPropertyForExclusion(excludeList, propertyName, propertyValueString) = False Then
            propertyList.Add(New SapMessageProperty(propertyName, propertyValueString))
          End If
        ElseIf propertyValue.GetType Is GetType(SapMessage) Then
          propertyValueMessage = TryCast(propertyValue, SapMessage)
          If propertyValueMessage IsNot Nothing Then
            propertyValueString = propertyValueMessage.ToMessageString(False)
          Else
            propertyValueString = String.Empty
          End If
          If TestSapPropertyForExclusion(excludeList, propertyName, propertyValueString) = False Then
            propertyList.Add(New SapMessageProperty(propertyName, propertyValueString))
          End If
        Else
          propertyValueString = propertyValue.ToString
          If TestSapPropertyForExclusion(excludeList, propertyName, propertyValueString) = False Then
            propertyList.Add(New SapMessageProperty(propertyName, propertyValueString))
          End If
        End If
      Else
        ' A null or excluded FriendlyName still gets a second chance: target.FriendlyName is used
        ' and tested against the exclude list with that value. Any other null property is left out
        ' of the result.
        If String.Equals(propertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
          propertyValueString = target.FriendlyName
          If TestSapPropertyForExclusion(excludeList, propertyName, propertyValueString) = False Then
            propertyList.Add(New SapMessageProperty(propertyName, propertyValueString))
          End If
        End If
      End If
    Next

    Return propertyList
  End Function

  Public Overridable Function GetSapProperties(Optional excludeList As Dictionary(Of String, SapMessageProperty) = Nothing) As List(Of SapMessageProperty) Implements ISapObject.GetSapProperties
    Return GetSapProperties(Me, excludeList)
  End Function

#End Region

  Public Overridable Sub ExecuteRemoval() Implements ISapObject.ExecuteRemoval
    ' Raising BeingRemoved makes every object holding this one in its Mounts or MountedBy drop it
    ' through the handlers below.
    OnBeingRemoved()
  End Sub

#Region "RaiseSapPropertyChanged"

  Public Overridable Sub RaiseSapPropertyChanged(ByVal propertyName As String, Optional ByVal originatingMessage As SapMessage = Nothing) Implements ISapObject.RaiseSapPropertyChanged
    OnSapObjectPropertyChanged(propertyName, originatingMessage)
  End Sub

#End Region

#End Region

#Region "Statics"

  Private Shared Sub SeedPropertyMetaData(ByVal isapObjectType As Type)
    'Ok, whenever something is added I have no idea if there will be a property
    'already with that name.  So TryAdd, and if it succeeds you'll have your
    'metadata returned for the new one.
    If sm_PropertyMetaData.ContainsKey(isapObjectType) = False Then
      ' Property names are looked up case-insensitively, so "friendlyname" and "FriendlyName"
      ' reach the same entry.
      Dim propertyMetaData As New System.Collections.Concurrent.ConcurrentDictionary(Of String, SapPropertyMetaData)(StringComparer.OrdinalIgnoreCase)
      Dim sapPropMetaData As SapPropertyMetaData
      Dim propertyInfo As System.Reflection.PropertyInfo
      Dim isSubObjectList As Boolean
      Dim isFriendlyName As Boolean
      Dim formatAttributes As SapPropertyAttribute
      Dim subObjectListAttributes As SapSubObjectListAttribute
      Dim isPushOnReconnect As Boolean
      Dim isAssumeSuccessfulSet As Boolean
      Dim clusterNoSync As Boolean
      Dim clusterSetsLastUpdate As Boolean
      For Each propertyInfo In isapObjectType.GetProperties
        isSubObjectList = False
        isFriendlyName = False
        formatAttributes = Nothing
        subObjectListAttributes = Nothing
        isPushOnReconnect = False
        isAssumeSuccessfulSet = False
        clusterNoSync = False
        clusterSetsLastUpdate = False
        If Attribute.IsDefined(propertyInfo, GetType(SapSubObjectListAttribute)) = True Then
          isSubObjectList = True
          ' Only the first attribute of each kind is used.
          subObjectListAttributes = DirectCast(propertyInfo.GetCustomAttributes(GetType(SapSubObjectListAttribute), False).First, SapSubObjectListAttribute)
        End If
        ' The friendly-name, push-on-reconnect and assume-successful-set flags are read only on
        ' properties that also carry SapPropertyAttribute. Without it they stay False.
        If Attribute.IsDefined(propertyInfo, GetType(SapPropertyAttribute)) Then
          formatAttributes = DirectCast(propertyInfo.GetCustomAttributes(GetType(SapPropertyAttribute), False).First, SapPropertyAttribute)
          isFriendlyName = Attribute.IsDefined(propertyInfo, GetType(FriendlyNameAttribute))
          isPushOnReconnect = Attribute.IsDefined(propertyInfo, GetType(PushOnReconnectAttribute))
          isAssumeSuccessfulSet = Attribute.IsDefined(propertyInfo, GetType(AssumeSuccessfulSetAttribute))
        End If
        If Attribute.IsDefined(propertyInfo, GetType(Clustering.ClusterNoSyncAttribute)) Then
          clusterNoSync = True
        End If
        If Attribute.IsDefined(propertyInfo, GetType(Clustering.SetsLastUpdateAttribute)) Then
          clusterSetsLastUpdate = True
        End If

        ' A sub-object list property is stored even without SapPropertyAttribute, in which case
        ' formatAttributes is Nothing. A property with neither attribute gets no metadata.
        If isSubObjectList AndAlso subObjectListAttributes IsNot Nothing Then
          sapPropMetaData = New SapPropertyMetaData(propertyInfo.Name, formatAttributes, isFriendlyName, subObjectListAttributes)
          sapPropMetaData.ClusterNoSync = clusterNoSync
          sapPropMetaData.ClusterSetsLastUpdate = clusterSetsLastUpdate
          ' TryAdd ignores a repeated name instead of throwing.
          propertyMetaData.TryAdd(propertyInfo.Name, sapPropMetaData)
        Else
          If formatAttributes IsNot Nothing Then
            sapPropMetaData = New SapPropertyMetaData(propertyInfo.Name, formatAttributes, isFriendlyName, isAssumeSuccessfulSet, isPushOnReconnect)
            sapPropMetaData.ClusterNoSync = clusterNoSync
            sapPropMetaData.ClusterSetsLastUpdate = clusterSetsLastUpdate
            propertyMetaData.TryAdd(propertyInfo.Name, sapPropMetaData)
          End If
        End If
      Next
      sm_PropertyMetaData.TryAdd(isapObjectType, propertyMetaData)
    End If
  End Sub

  Public Shared Function GetSapObjectNameByType(ByVal isapObjectType As Type) As String
    Dim objectName As String = isapObjectType.Name
    ' Inherit is False, so a derived type without its own SapObjectAttribute reports its own type
    ' name, not the base alias.
    Dim attributes() As Object = isapObjectType.GetCustomAttributes(GetType(SapObjectAttribute), False)

    If attributes.Count > 0 Then
      Dim sapObjectNameAttribute As SapObjectAttribute = DirectCast(attributes.First, SapObjectAttribute)
      ' The alias replaces the type name only when it is non-empty.
      If sapObjectNameAttribute.Alias.IsNullOrEmpty = False Then
        objectName = sapObjectNameAttribute.Alias
      End If
    End If

    Return objectName
  End Function

  ''' <summary>
  ''' Get the Friendly Name
  ''' </summary>
  ''' <param name="isapObject"></param>
  Public Shared Function GetFriendlyName(ByVal isapObject As ISapObject) As String
    If sm_PropertyMetaData.ContainsKey(isapObject.GetType) = False Then
      SeedPropertyMetaData(isapObject.GetType)
    End If

    Dim friendlyNameValue As String = String.Empty
    Dim baseSapObject As SapObject = TryCast(isapObject, SapObject)

    If baseSapObject IsNot Nothing Then
      ' The lookup result is cached on the instance. NO_FRIENDLYNAME_PROPERTY records a failed
      ' search so the metadata scan runs only once per object.
      If baseSapObject.m_FriendlyNamePropertyName = String.Empty Then
        ' No Exit For, so if several properties are flagged as friendly name, the last one
        ' enumerated wins.
        For Each metaData As SapPropertyMetaData In sm_PropertyMetaData(isapObject.GetType).Values
          If metaData.IsFriendlyName Then
            baseSapObject.m_FriendlyNamePropertyName = metaData.Name
          End If
        Next
        If baseSapObject.m_FriendlyNamePropertyName = String.Empty Then
          baseSapObject.m_FriendlyNamePropertyName = NO_FRIENDLYNAME_PROPERTY
        End If
      End If
      If baseSapObject.m_FriendlyNamePropertyName = NO_FRIENDLYNAME_PROPERTY OrElse baseSapObject.m_FriendlyNamePropertyName = String.Empty Then
        friendlyNameValue = isapObject.GetSapObjectName
      Else
        Dim propertyValue As Object = isapObject.GetPropertyValueByName(baseSapObject.m_FriendlyNamePropertyName)
        If propertyValue IsNot Nothing Then
          friendlyNameValue = propertyValue.ToString
        End If
        ' For a SapObject, a null or empty friendly-name value falls back to the object name. The
        ' non-SapObject branch below only falls back on null, so an empty "Name" stays empty.
        If friendlyNameValue = String.Empty Then
          friendlyNameValue = isapObject.GetSapObjectName
        End If
      End If
    Else
      ' Objects that are not SapObject have no metadata flag, so the names "Name",
      ' "ObjectFullName" and "FullName" are tried in that order before the object name is used.
      Dim propertyValue As Object = isapObject.GetPropertyValueByName("Name")
      If propertyValue Is Nothing Then
        propertyValue = isapObject.GetPropertyValueByName("ObjectFullName")
        If propertyValue Is Nothing Then
          propertyValue = isapObject.GetPropertyValueByName("FullName")
        End If
      End If
      If propertyValue Is Nothing Then
        friendlyNameValue = isapObject.GetSapObjectName
      Else
        friendlyNameValue = propertyValue.ToString
      End If
    End If

    Return friendlyNameValue
  End Function

  ''' <summary>
  ''' Get a list of all of the property names
  ''' </summary>
  ''' <param name="isapObjectType"></param>
  Public Shared Function GetPropertyNames(ByVal isapObjectType As Type) As List(Of String)
    Dim propertyNames As List(Of String)
    If sm_PropertyNameLookups.ContainsKey(isapObjectType) Then
      propertyNames = sm_PropertyNameLookups(isapObjectType)
    Else
      propertyNames = New List(Of String)
      Dim propertyInfo As System.Reflection.PropertyInfo
      For Each propertyInfo In isapObjectType.GetProperties
        ' Only SapPropertyAttribute counts here, so a property tagged only as a sub-object list,
        ' such as Mounts, is not among the names.
        If Attribute.IsDefined(propertyInfo, GetType(SapPropertyAttribute)) Then
          propertyNames.Add(propertyInfo.Name)
        End If
      Next

      ' The cached list is handed to every caller as the same instance, so callers must not modify
      ' it. If two threads build it at once, only the first is stored and the other caller keeps
      ' its own copy.
      sm_PropertyNameLookups.TryAdd(isapObjectType, propertyNames)

    End If

    Return propertyNames
  End Function

  ''' <summary>
  ''' Get the sap object name with id
  ''' </summary>
  ''' <param name="targetSapObject"></param>
  Public Shared Function GetSapObjectNameWithId(ByVal targetSapObject As ISapObject) As String
    Return GetSapObjectNameWithId(targetSapObject.GetSapObjectName, targetSapObject.SapId)
  End Function

  ''' <summary>
  ''' Return a string made of the object name, the id separator and the encapsulated id.
  ''' </summary>
  ''' <param name="objectName"></param>
  ''' <param name="id"></param>
  ''' <remarks>This method is highly important as it encapsulates the
  ''' rules involved in putting the object name and ID together for
  ''' LWS message ObjectId.</remarks>
  Public Shared Function GetSapObjectNameWithId(ByVal objectName As String, ByVal id As String) As String

    ' The result has the form object name, then the id separator, then the encapsulated id. For
    ' example "Folder" with id "7" gives "Folder", the separator and
    ' SapMessage.EncapsulateObjectId("7") joined together.
    Dim idEncapsulator As String = SapMessage.EncapsulateObjectId(id)
    Return String.Format("{0}{1}{2}", objectName, LwcpMessageBase.GetIdSeparator, idEncapsulator)

  End Function

  ''' <summary>
  ''' Retrieve the property meta data
  ''' </summary>
  ''' <param name="isapObjectType"></param>
  ''' <param name="propertyName"></param>
  Public Shared Function GetPropertyMetaData(ByVal isapObjectType As Type, ByVal propertyName As String) As SapPropertyMetaData
    Dim propertiesMetaData As SapPropertyMetaData = Nothing
    If sm_PropertyMetaData.ContainsKey(isapObjectType) = False Then
      SeedPropertyMetaData(isapObjectType)
    End If
    ' Returns Nothing for a name with no metadata, that is, one without SapPropertyAttribute or
    ' SapSubObjectListAttribute. The name is matched case-insensitively.
    If sm_PropertyMetaData.ContainsKey(isapObjectType) Then
      If sm_PropertyMetaData(isapObjectType).ContainsKey(propertyName) Then
        propertiesMetaData = sm_PropertyMetaData(isapObjectType)(propertyName)
      End If
    End If
    Return propertiesMetaData
  End Function

  ''' <summary>
  ''' Gets an array of SAP properties from this SapObject, matching the desired formats represented
  ''' in the supplied formatMatchList
  ''' </summary>
  ''' <param name="sapObject">The SAP Object to pull there properties</param>
  ''' <param name="formatMatchList">List of the desired properties names in SapMessageProperty format</param>
  Public Shared Function MatchPropertiesByFormat(sapObject As ISapObject, formatMatchList As IList(Of String), systemItemPropAttributeOption As String) As Dictionary(Of String, SapMessageProperty)

    Dim sapMessageProperties As New Dictionary(Of String, SapMessageProperty)
    Dim propertyNameList As New List(Of String)
    Dim objectType As Type = sapObject.GetType
    If sm_PropertyMetaData.ContainsKey(objectType) = False Then
      SeedPropertyMetaData(objectType)
    End If

    ' Here we'll loop through the properties and validate them
    'for (catch) those with our format attribute on the values
    For Each metaData As SapPropertyMetaData In sm_PropertyMetaData(objectType).Values
      Dim sapObjectFormatList As String = metaData.GetFormatInfo()
      Dim formatMatchCheckList As New List(Of Boolean)

      For Each formatSingle As String In formatMatchList
        'Now here we'll account for multi-value parameters
        Dim valueFormatList As New List(Of String)
        Dim singleFormat As SapMessageProperty

        singleFormat = SapMessageProperty.FromString(formatSingle)
        Dim valueSingleFormat As String = singleFormat.Value

        ' A multi-value entry such as name "Kind" with value "A|B" becomes two alternatives, Kind
        ' with "A" and Kind with "B", with quotes removed from their text form.
        If valueSingleFormat.Contains("|") Then
          Dim valueSingleSplit() As String = valueSingleFormat.Split(New Char() {"|"c})
          For Each formatSub As String In valueSingleSplit
            Dim subFormat As New SapMessageProperty(singleFormat.Name, formatSub)
            valueFormatList.Add(subFormat.ToString.Replace("""", ""))
          Next
        Else
          valueFormatList.Add(formatSingle)
        End If

        'Ok now for each one of these, 
        Dim formatMatch As Boolean = False
        For Each mutliFormatMatch As String In valueFormatList
          ' One format entry counts as matched if any of its "|" alternatives occurs in the
          ' property's format info, compared case-insensitively.
          If sapObjectFormatList.IndexOf(mutliFormatMatch, 0, StringComparison.OrdinalIgnoreCase) >= 0 Then
            formatMatchCheckList.Add(True)
            formatMatch = True
          End If
        Next
        ' Each format entry adds at least one value to the check list, so the AND/OR test below
        ' sees every entry. An entry can add True more than once, which does not change the
        ' Contains tests.
        If Not formatMatch Then
          formatMatchCheckList.Add(False)
        End If
      Next

      'Now we check that what we found is correct.  When all are True, we got all we needed.
      If systemItemPropAttributeOption = SapMessage.Sysitem_Property_Attributes.PROPATTR_AND Then
        If Not (formatMatchCheckList.Contains(False)) Then
          propertyNameList.Add(metaData.Name)
        End If
      ElseIf systemItemPropAttributeOption = SapMessage.Sysitem_Property_Attributes.PROPATTR_OR Then
        If formatMatchCheckList.Contains(True) Then
          propertyNameList.Add(metaData.Name)
        End If
      End If
    Next

    For Each propertyName As String In propertyNameList
      Dim propertyValue As Object = sapObject.GetPropertyValueByName(propertyName)

      If propertyValue IsNot Nothing Then
        ' Keys cannot collide because the metadata names are already unique under a
        ' case-insensitive comparer. A null value is skipped unless the property is FriendlyName.
        sapMessageProperties.Add(propertyName, New SapMessageProperty(propertyName, propertyValue.ToString))
      Else
        If String.Equals(sm_FriendlyName, propertyName, StringComparison.OrdinalIgnoreCase) Then
          sapMessageProperties.Add(propertyName, New SapMessageProperty(propertyName, sapObject.FriendlyName))
        End If
      End If
    Next

    Return sapMessageProperties

  End Function

  ''' <summary>
  ''' Method to validate NameID, in the case of the base class we will assume there are no invalid characters.  In the case of certain 
  ''' objects such as LSF Folder, there will be restrictions.
  ''' </summary>
  ''' <param name="name"></param>
  Public Shared Function ValidateNameId(name As String) As String
    Return SanitizeSapNameId(name)
  End Function

  ''' <summary>
  ''' Sanitize a SAP Name ID string.
  ''' </summary>
  ''' <param name="name"></param>
  ''' <returns>The name ID with invalid characters replaced with "_".</returns>
  Public Shared Function SanitizeSapNameId(name As String) As String
    'sanitize our string in case of a space
    Dim returnString As String = name
    ' Only the space character is replaced, for example "My Folder" becomes "My_Folder". A null
    ' name throws on Contains.
    If returnString.Contains(" ") Then
      returnString = returnString.Replace(" ", "_")
    End If

    Return returnString
  End Function

  ''' <summary>
  ''' Sanitize a SAP Name ID string (AGGRESSIVE, IncludeIdSeparator and SapMessage.OBJECT_SEPARATOR).
  ''' </summary>
  ''' <param name="name"></param>
  Public Shared Function SanitizeSapNameIdAggressive(name As String) As String
    ' Spaces are replaced first, then the id separator and the object separator, all with "_", so
    ' the result cannot split into extra path or id parts.
    Dim returnString As String = SanitizeSapNameId(name)
    If returnString.Contains(CStr(LwcpMessageBase.GetIdSeparator)) Then
      returnString = returnString.Replace(CStr(LwcpMessageBase.GetIdSeparator), "_")
    End If
    If returnString.Contains(CStr(SapMessage.GetObjectSeparator)) Then
      returnString = returnString.Replace(CStr(SapMessage.GetObjectSeparator), "_")
    End If
    Return returnString
  End Function

#End Region

#Region "ISapObject Overridable Method"

  ''' <summary>
  ''' Get the propertyvalue based on the property name
  ''' 
  ''' Note, you should never return a value if you can't set it!  There is no way 
  ''' to get the value of an invalid property.
  ''' </summary>
  ''' <param name="PropertyName"></param>
  Public MustOverride Function GetPropertyValueByName(ByVal PropertyName As String) As Object Implements ISapObject.GetPropertyValueByName

#Region "SetPropertyValueByName"

  ''' <summary>
  ''' Set a property value
  ''' </summary>
  ''' <param name="PropertyName"></param>
  ''' <param name="value"></param>
  ''' <returns>a list of properties set</returns>
  ''' <remarks>Some savetypes which will have no existing property
  ''' will use a "dynamic" method of storage.  In that case, the PropertyName
  ''' string provided by the devices would be returned with the "value" storing
  ''' the devices value for it.</remarks>
  Public MustOverride Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String) Implements ISapObject.SetPropertyValueByName

#End Region

  ''' <summary>
  ''' This method is used in some cases through the system to verify that an object is what it intends to be.
  ''' </summary>
  ''' <param name="PropertyName"></param>
  Public Function GetBasePropertyValueByName(ByVal PropertyName As String) As Object
    Dim propertyValue As Object = Nothing

    ' Names are matched case-insensitively against the four base property names. Any other name
    ' returns Nothing. SubVersion is returned boxed and is MinValue until set.
    If String.Equals(PropertyName, sm_SapId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
      propertyValue = SapId
    ElseIf String.Equals(PropertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
      propertyValue = FriendlyName
    ElseIf String.Equals(PropertyName, sm_SapObjectType_PropertyName, StringComparison.OrdinalIgnoreCase) Then
      propertyValue = SapObjectType
    ElseIf String.Equals(PropertyName, sm_SubVersion_PropertyName, StringComparison.OrdinalIgnoreCase) Then
      propertyValue = SubVersion
    End If

    Return propertyValue
  End Function

#End Region

#Region "Mounts"

#Region "Member Variables"

  ''' <summary>
  ''' A collection of the Sap Objects mounted on this pit.  Every Pit will have a server.  These objects
  ''' are the instances created by that server and itself mounted here by this pit.
  ''' </summary>
  Private WithEvents cm_Mounts As SapMountPointList

  ''' <summary>
  ''' A collection of the Sap Objects that have mounted this object.
  ''' </summary>
  Private WithEvents cm_MountedBy As SapObjectList(Of ISapObject)

  Protected cm_MountsMetaData As System.Collections.Concurrent.ConcurrentDictionary(Of String, SapMountPoint)
  Protected m_HostsMountPoints As Boolean
  ''' <summary>
  ''' List of the paths at which this instance of this object is mounted in a grander object.
  ''' </summary>
  Protected cm_MountedAtPaths As System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

#End Region

#Region "Properties"

  <SapSubObjectList()>
  Public Overridable ReadOnly Property Mounts As SapMountPointList
    Get
      Return cm_Mounts
    End Get
  End Property

  Public Overridable ReadOnly Property MountedBy As SapObjectList(Of ISapObject)
    Get
      Return cm_MountedBy
    End Get
  End Property

  Public Overridable ReadOnly Property HostsMountPoints As Boolean Implements ISapObject.HostsMountPoints
    Get
      Return m_HostsMountPoints
    End Get
  End Property

  ''' <summary>
  ''' List of the paths at which this instance of this object is mounted in a grander object.
  ''' </summary>
  Public ReadOnly Property MountedAtPaths As System.Collections.Concurrent.ConcurrentDictionary(Of String, String) Implements ISapObject.MountedAtPaths
    Get
      Return cm_MountedAtPaths
    End Get
  End Property

#End Region

#Region "Events"

  ''' <summary>
  ''' A event that is fired when the object cannot locate one of it's mount points.
  ''' </summary>
  Public Event NeedSapObjectForMounting As EventHandler(Of NeedSapObjectForMountingEventArgs) Implements Sap2.ISapObject.NeedSapObjectForMounting

#End Region

  Public Shared sm_Mounts_PropertyName As String = "Mounts"
  Public Shared sm_MountedBy_PropertyName As String = "MountedBy"

  Public Sub _New()
    cm_Mounts = New SapMountPointList
    cm_MountedBy = New SapObjectList(Of ISapObject)
    cm_MountedAtPaths = New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)
    cm_MountsMetaData = New System.Collections.Concurrent.ConcurrentDictionary(Of String, SapMountPoint)

    m_HostsMountPoints = False
  End Sub

  Protected Sub OnNeedSapObjectForMounting(ByVal e As NeedSapObjectForMountingEventArgs)
    RaiseEvent NeedSapObjectForMounting(Me, e)
  End Sub

  Protected Sub OnNeedSapObjectForMounting(ByVal objectPath As String, onlyAddToPending As Boolean)
    OnNeedSapObjectForMounting(New NeedSapObjectForMountingEventArgs(objectPath, Me, onlyAddToPending))
  End Sub

#Region "cm_Mounts"

#Region "cm_Mounts CollectionChanged"

#Region "cm_Mounts SubObjectAdded/SubObjectRemoved"

  Private Sub cm_Mounts_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles cm_Mounts.SubObjectAdded
    ' The path is copied and extended here, so _SubObjectAdded is called with skipCopy True to
    ' avoid appending this object twice.
    Dim newEvent As SubObjectAddRemoveEventArgs = SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
    Dim mountPointPath As String = FindMountPointPath(e.AddedOrRemoved)
    If mountPointPath <> String.Empty Then
      newEvent.MountPointPath = mountPointPath
      ' Level 0 marks this object as the one hosting the mount. When the added object is not in
      ' the mount metadata, the path and level are left as copied.
      newEvent.MountPointLevel = 0
    End If
    _SubObjectAdded(sender, newEvent, True)
  End Sub

  Private Sub cm_Mounts_SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles cm_Mounts.SubObjectRemoved
    Dim newEvent As SubObjectAddRemoveEventArgs = SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
    Dim mountPointPath As String = FindMountPointPath(e.AddedOrRemoved)
    If mountPointPath <> String.Empty Then
      newEvent.MountPointPath = mountPointPath
      newEvent.MountPointLevel = 0
    End If
    _SubObjectRemoved(sender, newEvent, True)
  End Sub

#End Region

#End Region

#End Region

#Region "cm_MountedBy"

#Region "cm_MountedBy CollectionChanged"

  Protected Overridable Sub cm_Mounts_CollectionChanged(ByVal sender As Object, ByVal e As ISACollectionChangedEventArgs) Handles cm_Mounts.CollectionChanged
    If e.ChangedItem IsNot Nothing Then
      Dim changedSapObject As ISapObject = TryCast(e.ChangedItem, ISapObject)
      If changedSapObject IsNot Nothing Then
        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
          ' Every mounted object is watched for BeingRemoved so it can drop out of Mounts by
          ' itself. The handler is removed on delete so a removed object no longer calls back into
          ' this one.
          AddHandler changedSapObject.BeingRemoved, AddressOf cm_Mounts_ItemBeingRemovedFromSapServerRoot
        ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
          RemoveHandler changedSapObject.BeingRemoved, AddressOf cm_Mounts_ItemBeingRemovedFromSapServerRoot
        End If
      End If
    End If
  End Sub

  Private Sub cm_MountedBy_CollectionChanged(ByVal sender As Object, ByVal e As ISACollectionChangedEventArgs) Handles cm_MountedBy.CollectionChanged
    If e.ChangedItem IsNot Nothing Then
      Dim changedSapObject As ISapObject = TryCast(e.ChangedItem, ISapObject)
      If changedSapObject IsNot Nothing Then
        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
          AddHandler changedSapObject.BeingRemoved, AddressOf cm_MountedBy_ItemBeingRemovedFromSapServerRoot
        ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
          RemoveHandler changedSapObject.BeingRemoved, AddressOf cm_MountedBy_ItemBeingRemovedFromSapServerRoot
        End If
      End If
    End If
  End Sub

#End Region

#Region "cm_Mounts SapRoot Item Removal"

  Private Sub cm_Mounts_ItemBeingRemovedFromSapServerRoot(ByVal sender As Object, ByVal e As EventArgs)
    Dim affectedSapObject As ISapObject = TryCast(sender, ISapObject)
    If affectedSapObject IsNot Nothing Then
      ' Removing the object from Mounts raises ItemDeleted, which unhooks this handler. That is
      ' allowed while BeingRemoved is being raised, because RaiseEvent works on the handler list
      ' captured when it started.
      cm_Mounts.TryRemove(affectedSapObject, Nothing)
      ' The object is told that this one no longer mounts it, which keeps its MountedBy in step
      ' with this Mounts.
      affectedSapObject.RemoveMountedBy(Me)
    End If
  End Sub

  Private Sub cm_MountedBy_ItemBeingRemovedFromSapServerRoot(ByVal sender As Object, ByVal e As EventArgs)
    Dim affectedSapObject As ISapObject = TryCast(sender, ISapObject)
    If affectedSapObject IsNot Nothing Then
      cm_MountedBy.TryRemove(affectedSapObject, Nothing)
      ' The sender is a former mounter of this object and is being removed, so it is taken out of
      ' MountedBy here.
      affectedSapObject.RemoveMountedSapObject(Me)
    End If
  End Sub

#End Region

#End Region

  ''' <summary>
  ''' Find the Mount Point Path
  ''' </summary>
  ''' <param name="requestedObject"></param>
  Private Function FindMountPointPath(ByVal requestedObject As ISapObject) As String
    Dim mountPointPath As String = String.Empty
    For Each mountPointMetaData As SapMountPoint In cm_MountsMetaData.Values
      If mountPointMetaData.MountPoint Is requestedObject Then
        mountPointPath = mountPointMetaData.MountPointPath
        Exit For
      End If
    Next

    Return mountPointPath
  End Function

  Public Overridable Function GetSapSubObjectLists() As Dictionary(Of String, IEnumerable) Implements ISapObject.GetSapSubObjectLists

    Dim subObjects As New Dictionary(Of String, IEnumerable)
    ' The base class reports only Mounts, keyed by its property name. GetSapSubObjects drops it by
    ' type, not by this key, when mounts are excluded.
    subObjects.Add(sm_Mounts_PropertyName, Me.Mounts)

    Return subObjects
  End Function

  Public Sub DiscoveredSapObjectForMounting(ByVal discoveredSapObject As ISapObject, ByVal objectPath As String) Implements ISapObject.DiscoveredSapObjectForMounting
    'files(photo).psd  path:/
    Dim mountPoint As SapMountPoint = Nothing
    ' The slot is filled only when the path is registered and still empty. An unknown path or a
    ' slot already holding an object is ignored. Path keys use the dictionary's default,
    ' case-sensitive comparer.
    If cm_MountsMetaData.TryGetValue(objectPath, mountPoint) Then
      If mountPoint.MountPoint Is Nothing Then
        mountPoint.MountPoint = discoveredSapObject
        cm_Mounts.TryAdd(discoveredSapObject, Nothing)
      End If
    End If

  End Sub

  Public Sub RemoveMountedSapObject(ByVal removeObject As ISapObject) Implements ISapObject.RemoveMountedSapObject
    'files(photo).psd  path:/
    Dim requestMount As Boolean = False

    cm_Mounts.TryRemove(removeObject, Nothing)
    ' The same object may fill several paths, so every slot holding this exact reference is
    ' cleared, not just the first.
    For Each mountPoint As SapMountPoint In cm_MountsMetaData.Values
      If mountPoint.MountPoint IsNot Nothing AndAlso mountPoint.MountPoint Is removeObject Then
        mountPoint.MountPoint = Nothing
        requestMount = True
      End If
    Next

    ' Cleared slots are asked for again with OnlyAddToPending True, and only if something was
    ' actually cleared.
    If requestMount Then
      RequestMountObjects(True)
    End If
  End Sub

  Public Overridable Sub RequestMountObjects(Optional OnlyAddToPending As Boolean = False) Implements ISapObject.RequestMountObjects

    ' One NeedSapObjectForMounting event is raised for each empty slot. With no registered mount
    ' points nothing is raised.
    For Each mountPoint As SapMountPoint In cm_MountsMetaData.Values
      If mountPoint.MountPoint Is Nothing Then
        OnNeedSapObjectForMounting(New NeedSapObjectForMountingEventArgs(mountPoint.MountPointPath, Me, OnlyAddToPending))
      End If
    Next

  End Sub

  Public Overridable Sub AddMountedBy(mountingObject As ISapObject) Implements ISapObject.AddMountedBy

    cm_MountedBy.TryAdd(mountingObject, Nothing)

  End Sub

  Public Overridable Sub RemoveMountedBy(mountingObject As ISapObject) Implements ISapObject.RemoveMountedBy

    cm_MountedBy.TryRemove(mountingObject, Nothing)

  End Sub

  Public Function IsPathMounted(ByVal objectPath As String) As Boolean Implements ISapObject.IsPathMounted
    Dim isMounted As Boolean = False
    Dim mountPoint As SapMountPoint = Nothing
    ' False both for a path that is not registered and for a registered path with no object in it.
    If cm_MountsMetaData.TryGetValue(objectPath, mountPoint) Then
      If mountPoint.MountPoint IsNot Nothing Then
        isMounted = True
      End If
    End If

    Return isMounted
  End Function

  Public Function IsObjectMounted(subObject As ISapObject) As Boolean Implements ISapObject.IsObjectMounted
    Dim isMounted As Boolean = False
    ' Compares by reference against the Mounts collection only, not the mount metadata.
    For Each mountedSubObject As ISapObject In Me.Mounts
      If mountedSubObject Is subObject Then
        isMounted = True
        Exit For
      End If
    Next
    Return isMounted
  End Function

#End Region
End Class
End Namespace
