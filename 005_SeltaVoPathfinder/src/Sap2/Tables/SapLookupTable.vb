' Keeps a thread-synchronised lookup from a SapMessage, keyed by its ToMessageString text, to a
' bucket holding that message and the objects that refer to it. SapLookupTable.Add parses or takes
' a message, creates a SapLookupReferenceBucket on the first reference and appends later
' references to it. Each Remove overload takes references out of the buckets and deletes any
' bucket left empty. The table's own ReaderWriterLockSlim serialises Add, the Remove overloads and
' GetSapLookupBucket, while each bucket has a separate lock that guards only its own fields. A
' bucket also carries a case-insensitive name/value property list.
Imports SeltaVo.Pathfinder.Sap2
Imports System.Collections.Concurrent
Namespace Sap2.Tables
<SapObjectAttribute(Initable:=False)> _
Public Class SapLookupReferenceBucket(Of T)
    Inherits SapObject

    ''' <summary>
    ''' Guards only the field references (m_Id, m_SapItem and the two list references); the getters
    ''' release it before returning, so callers then use the lists without this lock.
    ''' </summary>
    Private m_ThreadLocker As New System.Threading.ReaderWriterLockSlim 'Needed for the lookup values.
    ''' <summary>
    ''' Stays Nothing after the parameterless constructor and is set by the two-argument
    ''' constructor.
    ''' </summary>
    Private m_SapItem As SapMessageAsSapObject


#Region "SAPProperties"
    ''' <summary>
    ''' Declared WithEvents so the handlers below can forward sub-object add and remove events from
    ''' both lists to the base class.
    ''' </summary>
    Private WithEvents cm_SapPropertyList As SapObjectList(Of SapMessageProperty)
    Private WithEvents cm_ReferencedObjects As SapObjectList(Of T)
#End Region

#Region "SAPProperty Definitions"
    Public Shared sm_SapItem_PropertyName As String = "SapItem"
    <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None)> _
    Public Property SapItem() As SapMessageAsSapObject
        Get
            Dim ReturnValue As SapMessageAsSapObject = Nothing
            ' A timeout of -1 waits with no time limit, so the read proceeds once no writer holds
            ' the lock.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                ReturnValue = m_SapItem
                m_ThreadLocker.ExitReadLock()
            End If
            Return ReturnValue
        End Get
        Set(ByVal value As SapMessageAsSapObject)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_SapItem = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property


    ''' <summary>
    ''' The list of Objects Refereing to this lookup item.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SapSubObjectListAttribute({})> _
    Public ReadOnly Property ReferencedObjects() As SapObjectList(Of T)
        Get
            Dim ReturnValue As SapObjectList(Of T) = Nothing
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                ReturnValue = cm_ReferencedObjects
                m_ThreadLocker.ExitReadLock()
            End If
            Return ReturnValue
        End Get
    End Property


    ''' <summary>
    ''' Sap Modifiable Value List for Sap Objects
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SapSubObjectList({})> _
    Public ReadOnly Property SapPropertyList() As SapObjectList(Of SapMessageProperty)
        Get
            Dim ReturnValue As SapObjectList(Of SapMessageProperty) = Nothing
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                ReturnValue = cm_SapPropertyList
                m_ThreadLocker.ExitReadLock()
            End If
            Return ReturnValue
        End Get
    End Property
#End Region

    Private m_Id As String
    Public Overrides ReadOnly Property SapId() As String
        Get
            ' The Guid string assigned in the constructor, so every bucket gets its own id, even
            ' two buckets for the same message.
            Return m_Id
        End Get
    End Property


    Public Sub New()
        MyBase.New()
        ' All fields start empty here; the two-argument constructor chains to this one and then
        ' fills in the message.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_Id = Guid.NewGuid.ToString
            m_SapItem = Nothing
            cm_ReferencedObjects = New SapObjectList(Of T)
            cm_SapPropertyList = New SapObjectList(Of SapMessageProperty)
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    Public Sub New(ByVal sapItem As SapMessage, ByVal referencedObject As T)
        Me.New()
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            ' A message that is already a SapMessageAsSapObject is stored as it is; any other
            ' message is converted with FromSapMessage.
            Dim sapMessageObject As SapMessageAsSapObject = TryCast(sapItem, SapMessageAsSapObject)
            If sapMessageObject IsNot Nothing Then
                m_SapItem = sapMessageObject
            Else
                m_SapItem = SapMessageAsSapObject.FromSapMessage(sapItem)
            End If

            m_ThreadLocker.ExitWriteLock()
        End If
        ' Runs after the write lock is released and adds the first reference to the freshly
        ' created empty list.
        cm_ReferencedObjects.TryAdd(referencedObject, Nothing)
    End Sub

    Private Sub m_ReferencedObjects_CollectionChanged(sender As Object, e As SeltaVo.Collections.ISACollectionChangedEventArgs) Handles cm_ReferencedObjects.CollectionChanged

    End Sub

    Private Sub m_ReferencedObjects_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_ReferencedObjects.SubObjectAdded, cm_SapPropertyList.SubObjectAdded
        ' Both lists route here, so additions to either list reach the base class's
        ' _SubObjectAdded.
        Me._SubObjectAdded(sender, e)
    End Sub

    Private Sub m_ReferencedObjects_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_ReferencedObjects.SubObjectRemoved, cm_SapPropertyList.SubObjectRemoved
        Me._SubObjectRemoved(sender, e)
    End Sub

    Public Sub SetSapPropertyCurrentValue(ByVal name As String, ByVal value As String)
        Dim foundProperty As Boolean = False
        Dim currentProperty As SapMessageProperty
        Dim sapMessagePropertyCollection As SapObjectList(Of SapMessageProperty) = Me.cm_SapPropertyList
        ' The loop does not stop at the first match, so every entry whose name matches ignoring
        ' case gets the value. For example, "Color" updates both "color" and "COLOR".
        For Each currentProperty In sapMessagePropertyCollection
            If String.Equals(currentProperty.Name, name, StringComparison.OrdinalIgnoreCase) Then
                currentProperty.Value = value
                foundProperty = True
            End If
        Next

        ' A new property is only appended when no entry matched, keeping the name as the caller
        ' spelled it.
        If Not foundProperty Then
            sapMessagePropertyCollection.TryAdd(New SapMessageProperty(name, value), Nothing)
        End If

    End Sub

    Public Function GetSapPropertyCurrentValue(ByVal name As String) As String
        ' Returns String.Empty when no name matches, which looks the same as a stored empty value;
        ' SapPropertyValueExists tells the two apart.
        Dim ReturnValue As String = String.Empty

        For Each currentProperty As SapMessageProperty In Me.cm_SapPropertyList
            If String.Equals(currentProperty.Name, name, StringComparison.OrdinalIgnoreCase) Then
                ReturnValue = currentProperty.Value
                Exit For
            End If
        Next
        Return ReturnValue
    End Function


    Public Function SapPropertyValueExists(ByVal name As String) As Boolean
        Dim ReturnValue As Boolean = False
        For Each currentProperty As SapMessageProperty In Me.cm_SapPropertyList
            If String.Equals(currentProperty.Name, name, StringComparison.OrdinalIgnoreCase) Then
                ReturnValue = True
                Exit For
            End If
        Next
        Return ReturnValue
    End Function
#Region "SAPObject Implementation"
    Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
        ' Dictionary.Add throws if the base dictionary already contains either of these keys.
        Dim ReturnValue As Dictionary(Of String, System.Collections.IEnumerable) = MyBase.GetSapSubObjectLists

        ReturnValue.Add("ReferencedObjects", Me.ReferencedObjects)
        ReturnValue.Add("SapPropertyList", Me.SapPropertyList)

        Return ReturnValue
    End Function

    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
        ' Returns an empty list for every name and changes nothing on this object.
        Return New List(Of String)
    End Function

    Public Overrides Function GetPropertyValueByName(ByVal PropertyName As String) As Object
        Dim ReturnValue As Object = Nothing
        ' Only the friendly name is resolved here, matched ignoring case; every other name goes to
        ' the base lookup.
        If String.Equals(PropertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            ReturnValue = Me.FriendlyName
        End If

        ' A friendly name of Nothing also falls through to the base lookup.
        If ReturnValue Is Nothing Then
            ReturnValue = Me.GetBasePropertyValueByName(PropertyName)
        End If
        Return ReturnValue
    End Function
#End Region
End Class

''' <summary>
''' Creates a Synchronyous Lookup table refer
''' </summary>
''' <typeparam name="T">Type of Refering Objects</typeparam>
''' <remarks></remarks>
Public Class SapLookupTable(Of T)
    Inherits ConcurrentDictionary(Of String, SapLookupReferenceBucket(Of T))

    Private m_ThreadLocker As New System.Threading.ReaderWriterLockSlim 'Needed for the lookup values.
    ''' <summary>
    ''' Shared per closed generic type, so each T gets its own logger named after SapLookupTable
    ''' with that type argument.
    ''' </summary>
    Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapLookupTable(Of T)).FullName)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal comparer As System.Collections.Generic.IEqualityComparer(Of String))
        MyBase.New(comparer)

    End Sub


    Public Overloads Sub Add(ByVal SapItem As String, ByVal item As T)

        ' If parsing returns Nothing, the call does nothing and no error is logged.
        Dim parsedMessage As SapMessage = SapMessage.Parse(SapItem)
        If parsedMessage IsNot Nothing Then
            Add(parsedMessage, item)
        End If


    End Sub

    Public Overloads Sub Add(ByVal SapItem As SapMessage, ByVal item As T)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            Try


                ' Buckets are keyed by message text, so two different SapMessage objects with the
                ' same ToMessageString share one bucket. For example, Add(m, a) then Add(m, b)
                ' gives one bucket with [a, b], and a repeated Add(m, a) is not added again.
                If ContainsKey(SapItem.ToMessageString) Then
                    Dim references As SapObjectList(Of T) = Me(SapItem.ToMessageString()).ReferencedObjects
                    If Not references.Contains(item) Then
                        references.TryAdd(item, Nothing)
                    End If

                Else
                    ' The bucket constructor puts the item in as its first reference.
                    Dim sapLookupBucket As New SapLookupReferenceBucket(Of T)(SapItem, item)
                    TryAdd(SapItem.ToMessageString, sapLookupBucket)
                End If


            Catch ex As Exception
                ' Exceptions are logged and swallowed; the lock is still released below and the
                ' caller sees no error.
                sm_Logger.Log(NLog.LogLevel.Error, "SapLookupTable_Add Failed:" & ex.Message)
            End Try

            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    Public Overloads Sub Remove(ByVal SapItem As String, ByVal item As T)

        ' An unparsable string is ignored in the same way as in Add.
        Dim parsedMessage As SapMessage = SapMessage.Parse(SapItem)
        If parsedMessage IsNot Nothing Then
            Remove(parsedMessage, item)
        End If

    End Sub


    Public Overloads Sub Remove(ByVal SapItem As SapMessage, ByVal item As T)
        Dim lookupRefBucket As SapLookupReferenceBucket(Of T) = Nothing
        Dim outBucket As SapLookupReferenceBucket(Of T) = Nothing
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            Try


                ' If the key is absent, lookupRefBucket stays Nothing and neither the reference
                ' nor the table changes.
                If ContainsKey(SapItem.ToMessageString) Then
                    lookupRefBucket = Me(SapItem.ToMessageString)
                    With lookupRefBucket
                        If .ReferencedObjects.Contains(item) Then
                            .ReferencedObjects.TryRemove(item, Nothing)
                        End If
                    End With
                End If

                ' The bucket is dropped once its last reference is gone. This check and removal run while
                ' the write lock is held, using the bucket's own message string as the key.
                If lookupRefBucket IsNot Nothing AndAlso lookupRefBucket.ReferencedObjects.Count = 0 Then
                    TryRemove(lookupRefBucket.SapItem.ToMessageString, outBucket)
                End If

            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "SapLookupTable_Remove Error:" & ex.Message)
            End Try

            m_ThreadLocker.ExitWriteLock()
        End If

    End Sub

    ''' <summary>
    ''' Removes a single item/object from this table.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Public Overloads Sub Remove(ByVal item As T)
        ' Removes the item from every bucket it appears in, because one object can be referenced
        ' under several messages.
        Dim removeBucketList As New List(Of SapLookupReferenceBucket(Of T))


        ' Unlike the other overloads, this one releases the lock in a Finally block and catches
        ' nothing, so exceptions reach the caller.
        If Not m_ThreadLocker.TryEnterWriteLock(-1) Then Return
        Try
        For Each sapReferenceBucket As SapLookupReferenceBucket(Of T) In Me.Values
            If sapReferenceBucket.ReferencedObjects.Contains(item) Then

                If sapReferenceBucket.ReferencedObjects.TryRemove(item, Nothing) Then
                    ' Only buckets this call actually emptied are collected, and the table is
                    ' changed only after the scan completes.
                    If sapReferenceBucket.ReferencedObjects.Count() = 0 Then
                        removeBucketList.Add(sapReferenceBucket)
                    End If
                End If
            End If

        Next
        Dim removeBucket As SapLookupReferenceBucket(Of T) = Nothing
        For Each referenceBucket As SapLookupReferenceBucket(Of T) In removeBucketList
            ' The key is rebuilt from the bucket's stored message, which holds the same text the
            ' bucket was added under.
            If Not TryRemove(referenceBucket.SapItem.ToMessageString, removeBucket) Then
                sm_Logger.Error("Could not remove and empty bucket.")
            End If
        Next referenceBucket
        Finally
            m_ThreadLocker.ExitWriteLock()
        End Try
    End Sub

    Public Overloads Function ContainsKey(ByVal key As SapMessage) As Boolean
        ' Converts the message to its key text, matching how Add stores buckets.
        Return ContainsKey(key.ToMessageString)
    End Function
    Public Function GetSapLookupBucket(ByVal sapItem As SapMessage) As SapLookupReferenceBucket(Of T)
        ' Returns the stored bucket instance itself, or Nothing when no bucket exists for the
        ' message.
        Dim ReturnICollection As SapLookupReferenceBucket(Of T) = Nothing
        If m_ThreadLocker.TryEnterReadLock(-1) Then
            Try
                ' The existence check and the indexer read happen under one read lock, so no
                ' Remove can delete the key between them.
                If ContainsKey(sapItem.ToMessageString) Then
                    ReturnICollection = Me(sapItem.ToMessageString)
                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "SapLookupTable_GetSapLookupBucket:" & ex.Message)
            End Try

            m_ThreadLocker.ExitReadLock()
        End If
        Return ReturnICollection
    End Function

    Public Function GetAllItems() As List(Of T)
        ' Flattens all buckets in table order. An object referenced under two messages appears
        ' twice in the result.
        Dim ReturnValue As New List(Of T)
        For Each aBucket As SapLookupReferenceBucket(Of T) In Me.Values
            For Each T1 As T In aBucket.ReferencedObjects
                ReturnValue.Add(T1)

            Next
        Next
        Return ReturnValue
    End Function
End Class
End Namespace
