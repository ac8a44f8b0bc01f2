' Models one SAP message on top of the shared LWCP message base: an operation word, a dotted
' object path, a list of property strings and a list of system items. Most public properties are
' typed views over the system item list; getters look an item up by name, and setters remove, add
' or rewrite it and set m_MessageText_IsDirty so the message text is rebuilt from the current
' state. Change events from both lists also set that flag, and the property list event drops the
' parsed-property cache. Shared helpers compare, split and normalise object paths, build
' comparison keys and parse timestamps, pulling far-future values back to the present.
Imports SeltaVo.Pathfinder.Lwcp
Imports NLog
Imports System.Collections.Concurrent
Imports SeltaVo.Core
Imports Newtonsoft.Json
Imports SeltaVo.Collections.Generic
Imports SeltaVo.Pathfinder.Sap2.SapMessageSystemItem

Namespace Sap2

    ''' <summary>
    ''' Instances are mutable and hold two caches, the sortable path and the parsed property
    ''' dictionary, which are cleared by the ObjectPath setter and by the property list change
    ''' event.
    ''' </summary>
    Public Class SapMessage
        Inherits LwcpMessageBase
        Implements ISapMessage

        ''' <summary>
        ''' Used by EquateObjectPaths to log each comparison and its result at debug level.
        ''' </summary>
        Private Shared ReadOnly sm_Logger As Logger = LogManager.GetLogger(GetType(SapMessage).FullName)

        ''' <summary>
        ''' Sentinel returned by the SystemItem_MaxDepth getter when no usable MaxDepth item exists;
        ''' assigning it back to that setter removes the item instead of storing -2.
        ''' </summary>
        Public Shared MAX_DEPTH_NOT_PRESENT As Integer = -2
        Public Shared NONE_OBJECT_PATH As String = "None"

        ''' <summary>
        ''' Exact pattern tried first by TryParseDateTime: three fraction digits and an offset
        ''' written with a colon, such as +02:00.
        ''' </summary>
        Public Shared DATETIMEOFFSET_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fffzzz"

        ''' <summary>
        ''' Tolerance in seconds (ten minutes) that TryParseDateTime allows a parsed time to lie
        ''' ahead of the clock before it replaces the value with the current time.
        ''' </summary>
        Public Const MAX_FUTURE_SECONDS As Integer = 600

        Public Shared sm_AssemblyType As String = "AssemblyType"


        ''' <summary>
        ''' Every other constructor runs this one first, so a message always starts with two empty,
        ''' event-raising lists and no parsed-property cache. Assigning the WithEvents fields is
        ''' what hooks the Handles clauses below to these list instances.
        ''' </summary>
        Public Sub New()
            m_PropertyListCache = Nothing
            m_SystemItemList = New ListOfSystemItems
            m_PropertyList = New ListThatRaisesChangeEvent(Of String)
        End Sub

        Public Sub New(operation As String,
                       objectPath As String,
                       propertyList As IList(Of String),
                       systemItemList As IEnumerable(Of ILwcpMessageSystemItem))
            ' Turns any sequence of system items into a list and hands over to the main
            ' constructor; a Nothing sequence stays Nothing, so the empty list from the default
            ' constructor is kept.
            Me.New(operation, objectPath, propertyList, If(systemItemList Is Nothing, Nothing, systemItemList.Cast(Of ILwcpMessageSystemItem).ToList))
        End Sub

        Public Sub New(operation As String,
                       objectPath As String,
                       Optional propertyList As IList(Of String) = Nothing,
                       Optional systemItemList As IList(Of ILwcpMessageSystemItem) = Nothing)
            ' Runs the default constructor first, so arguments left as Nothing leave empty lists
            ' behind rather than Nothing fields.
            Me.New

            Me.Operation = operation
            ' Goes through the overridden setter, which trims the path and calls Trim on it, so
            ' objectPath must not be Nothing.
            Me.ObjectPath = objectPath

            If Not propertyList Is Nothing Then
                ' Replacing the WithEvents field moves the ContentChanged handler onto the new
                ' list; later edits to the caller's propertyList object do not reach this handler.
                m_PropertyList = New ListThatRaisesChangeEvent(Of String)(propertyList)
            End If

            If Not systemItemList Is Nothing Then
                ' As with the property list, assigning the field rebinds the ContentChanged
                ' handler to the new system item list.
                m_SystemItemList = New ListOfSystemItems(systemItemList)
            End If


        End Sub

        ''' <summary>
        ''' Any add, remove or clear raised by the system item list marks the message text stale.
        ''' </summary>
        Private Sub m_SystemItemList_ContentChanged(sender As Object, e As ListDataChangedEventArgs) _
        Handles m_SystemItemList.ContentChanged
            m_MessageText_IsDirty = True
        End Sub

        ''' <summary>
        ''' Besides marking the text stale, drops the parsed property dictionary so the next
        ''' GetPropertyList call parses the changed list again.
        ''' </summary>
        Private Sub m_PropertyList_ContentChanged(sender As Object, e As ListDataChangedEventArgs) _
        Handles m_PropertyList.ContentChanged
            m_MessageText_IsDirty = True
            m_PropertyListCache = Nothing
        End Sub

        ''' <summary>
        ''' The Handles clauses above follow whichever list object these fields hold, so the lists
        ''' must only be replaced by assigning the fields, never bypassed.
        ''' </summary>
        Private WithEvents m_SystemItemList As ListOfSystemItems
        Private WithEvents m_PropertyList As ListThatRaisesChangeEvent(Of String)

        Public Overrides Property ObjectPath As String
            Get
                Return MyBase.ObjectPath
            End Get
            Set(ByVal value As String)
                ' Whitespace around the path is removed before storing, and the sortable form is
                ' cleared so GetSortableObjectPath rebuilds it from the new path on its next call.
                MyBase.ObjectPath = value.Trim
                m_SortableObjectPath = String.Empty
            End Set
        End Property
        ''' <summary>
        ''' Cache for GetSortableObjectPath; an empty string means it has not been built for the
        ''' current path.
        ''' </summary>
        Private m_SortableObjectPath As String = String.Empty

        ''' <summary>
        ''' One-entry cache for GetAssemblyType; a Nothing key means no lookup has happened yet.
        ''' </summary>
        Private m_CachedAssemblyType As KeyValuePair(Of String, Type) = Nothing

        ''' <summary>
        ''' The loaded type whose name or full name is typeName (as an AssemblyType property names
        ''' it), or Nothing when none is loaded. The last answer is kept for the same name.
        ''' </summary>
        Public Function GetAssemblyType(typeName As String) As Type
            ' The cache key is compared ordinally and with case, so a name differing only in case
            ' from the last one scans again; a cached Nothing answer is returned just like a found
            ' type.
            If m_CachedAssemblyType.Key IsNot Nothing AndAlso String.Equals(m_CachedAssemblyType.Key, typeName) Then Return m_CachedAssemblyType.Value
            Dim found As Type = Nothing
            For Each asm In AppDomain.CurrentDomain.GetAssemblies()
                Try
                    ' Case is ignored and either the full name or the short name may match; the
                    ' first matching type of the first assembly in enumeration order wins. An
                    ' assembly whose types cannot all be loaded is skipped as a whole.
                    found = asm.GetTypes().FirstOrDefault(Function(t) String.Equals(t.FullName, typeName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(t.Name, typeName, StringComparison.OrdinalIgnoreCase))
                Catch ex As System.Reflection.ReflectionTypeLoadException
                End Try
                If found IsNot Nothing Then Exit For
            Next
            ' Stored even when nothing was found, so repeating an unknown name costs no further
            ' scan.
            m_CachedAssemblyType = New KeyValuePair(Of String, Type)(typeName, found)
            Return found
        End Function

        Protected cm_MountedAtPaths As New ConcurrentDictionary(Of String, String)
        Protected m_PrimaryObjectPath As String = String.Empty

        ''' <summary>
        ''' Exposes the event-raising list itself, so items callers add or remove through this
        ''' property also mark the message dirty.
        ''' </summary>
        Public Overrides ReadOnly Property SystemItemList As IList(Of ILwcpMessageSystemItem)
            Get
                Return m_SystemItemList
            End Get
        End Property

        ''' <summary>
        ''' Returns the live event-raising list; caller edits clear the parsed-property cache
        ''' through the ContentChanged handler.
        ''' </summary>
        Public Overrides ReadOnly Property PropertyList As IList(Of String)
            Get
                Return m_PropertyList
            End Get
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_Indi As Boolean Implements ISapMessage.SystemItem_Indi
            Get
                ' Flag-style item: True means at least one item named Types.Indi is present,
                ' whatever its value.
                Return GetSystemItemByName(Types.Indi) IsNot Nothing
            End Get
            Set(value As Boolean)

                ' Adds the template only on a change from off to on and removes every Indi item
                ' only on a change from on to off, so assigning the current value again leaves
                ' both the list and the dirty flag as they are.
                If value And Not SystemItem_Indi Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.Indi)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_Indi Then
                    RemoveSystemItemByName(Types.Indi)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_Ack As Boolean Implements ISapMessage.SystemItem_Ack
            Get
                ' Same presence-means-True flag pattern as SystemItem_Indi, keyed on Types.Ack.
                Return GetSystemItemByName(Types.Ack) IsNot Nothing
            End Get
            Set(value As Boolean)
                ' Adds the Ack template only when switching on and removes all Ack items only when
                ' switching off.
                If value And Not SystemItem_Ack Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.Ack)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_Ack Then
                    RemoveSystemItemByName(Types.Ack)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_MaxDepth As Integer Implements ISapMessage.SystemItem_MaxDepth
            Get
                ' Only a value that parses as an Integer counts; a missing item or a value such as
                ' "abc" both read as MAX_DEPTH_NOT_PRESENT.
                Dim item As ILwcpMessageSystemItem = Me.GetSystemItemByName(Types.MaxDepth)
                If Not item Is Nothing Then
                    Dim value As Integer
                    If Integer.TryParse(item.Value, value) Then
                        Return value
                    End If
                End If

                Return MAX_DEPTH_NOT_PRESENT
            End Get
            Set(value As Integer)
                ' Every other number replaces the item, so after assigning 3 then 5 exactly one
                ' MaxDepth item with text "5" remains; negative numbers other than -2 are stored
                ' as given.
                If value = MAX_DEPTH_NOT_PRESENT Then
                    RemoveSystemItemByName(Types.MaxDepth)
                    m_MessageText_IsDirty = True
                Else
                    'A depth of zero is same as infinite, but we leave it zero.
                    'MaxDepth of 1 means immediate children but no further.
                    RemoveSystemItemByName(Types.MaxDepth)
                    SystemItemList.Add(New SapMessageSystemItem(Types.MaxDepth, value.ToString))
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_PropAttribute As String Implements ISapMessage.SystemItem_PropAttribute
            Get
                ' A missing item reads as PROPATTR_NOTPRESENT, an empty value reads as
                ' PROPATTR_AND, and any text other than the three known words also reads as
                ' PROPATTR_NOTPRESENT.
                Dim item As ILwcpMessageSystemItem = Me.GetSystemItemByName(Types.PropAttribute)
                If Not item Is Nothing Then
                    Select Case item.Value
                        Case Sysitem_Property_Attributes.PROPATTR_AND
                            Return Sysitem_Property_Attributes.PROPATTR_AND
                        Case Sysitem_Property_Attributes.PROPATTR_OR
                            Return Sysitem_Property_Attributes.PROPATTR_OR
                        Case Sysitem_Property_Attributes.PROPATTR_NOTPRESENT
                            Return Sysitem_Property_Attributes.PROPATTR_NOTPRESENT
                        Case ""
                            Return Sysitem_Property_Attributes.PROPATTR_AND
                        Case Else
                            Return Sysitem_Property_Attributes.PROPATTR_NOTPRESENT
                    End Select
                End If
                Return Sysitem_Property_Attributes.PROPATTR_NOTPRESENT
            End Get
            Set(value As String)
                ' Assigning the not-present word removes the item; any other text, including words
                ' the getter would read back as not present, replaces the item with that text.
                If value = Sysitem_Property_Attributes.PROPATTR_NOTPRESENT Then
                    RemoveSystemItemByName(Types.PropAttribute)
                    m_MessageText_IsDirty = True
                Else
                    RemoveSystemItemByName(Types.PropAttribute)
                    SystemItemList.Add(New SapMessageSystemItem(Types.PropAttribute, value.ToString))
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' The words are Shared properties with setters, so reassigning one at run time changes
        ''' both what the getter above recognises and what the setter treats as removal.
        ''' </summary>
        Public Class Sysitem_Property_Attributes
            Public Shared Property PROPATTR_AND As String = "AND"
            Public Shared Property PROPATTR_OR As String = "OR"
            Public Shared Property PROPATTR_NOTPRESENT As String = "NA"
        End Class

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_Done As Boolean Implements ISapMessage.SystemItem_Done
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.Done.
                Return GetSystemItemByName(Types.Done) IsNot Nothing
            End Get
            Set(value As Boolean)
                ' Add on a change to True, remove all Done items on a change to False, otherwise
                ' no change.
                If value And Not SystemItem_Done Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.Done)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_Done Then
                    RemoveSystemItemByName(Types.Done)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_Unsorted As Boolean Implements ISapMessage.SystemItem_Unsorted
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.Unsorted.
                Return GetSystemItemByName(Types.Unsorted) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_Unsorted Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.Unsorted)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_Unsorted Then
                    RemoveSystemItemByName(Types.Unsorted)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_ContainsProp As Boolean Implements ISapMessage.SystemItem_ContainsProp
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.ContainsProp.
                Return GetSystemItemByName(Types.ContainsProp) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_ContainsProp Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.ContainsProp)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_ContainsProp Then
                    RemoveSystemItemByName(Types.ContainsProp)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_ExcludeProps As Boolean Implements ISapMessage.SystemItem_ExcludeProps
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.ExcludeProps.
                Return GetSystemItemByName(Types.ExcludeProps) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_ExcludeProps Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.ExcludeProps)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_ExcludeProps Then
                    RemoveSystemItemByName(Types.ExcludeProps)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_Trxi As String Implements ISapMessage.SystemItem_Trxi
            Get
                Dim sysItem As ILwcpMessageSystemItem
                Dim messagesId As String = String.Empty
                ' Value-carrying item: a missing item reads as an empty string, so an absent item
                ' and an empty value cannot be told apart here.
                sysItem = GetSystemItemByName(Types.Trxi)
                If Not sysItem Is Nothing Then
                    messagesId = sysItem.Value
                End If
                Return messagesId
            End Get
            Set(value As String)
                ' VB string equality treats Nothing as equal to an empty string, so both remove
                ' the item; any other value replaces whatever Trxi item existed.
                If value = String.Empty Then
                    RemoveSystemItemByName(Types.Trxi)
                    m_MessageText_IsDirty = True
                Else
                    RemoveSystemItemByName(Types.Trxi)
                    SystemItemList.Add(New SapMessageSystemItem(Types.Trxi, value))
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_Trxid As String Implements ISapMessage.SystemItem_Trxid
            Get
                Dim sysItem As ILwcpMessageSystemItem
                Dim messagesId As String = String.Empty
                ' Same read pattern as SystemItem_Trxi, keyed on Types.Trxid.
                sysItem = GetSystemItemByName(Types.Trxid)
                If Not sysItem Is Nothing Then
                    messagesId = sysItem.Value
                End If
                Return messagesId
            End Get
            Set(value As String)
                ' Empty or Nothing removes the Trxid item; anything else replaces it with a single
                ' new item.
                If value = String.Empty Then
                    RemoveSystemItemByName(Types.Trxid)
                    m_MessageText_IsDirty = True
                Else
                    RemoveSystemItemByName(Types.Trxid)
                    SystemItemList.Add(New SapMessageSystemItem(Types.Trxid, value))
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_Txid As String Implements ISapMessage.SystemItem_Txid
            Get
                Dim sysItem As ILwcpMessageSystemItem
                Dim messagesId As String = String.Empty
                ' Same read pattern as SystemItem_Trxi, keyed on Types.Txid.
                sysItem = GetSystemItemByName(Types.Txid)
                If Not sysItem Is Nothing Then
                    messagesId = sysItem.Value
                End If
                Return messagesId
            End Get
            Set(value As String)
                ' Empty or Nothing removes the Txid item; anything else replaces it with a single
                ' new item.
                If value = String.Empty Then
                    RemoveSystemItemByName(Types.Txid)
                    m_MessageText_IsDirty = True
                Else
                    RemoveSystemItemByName(Types.Txid)
                    SystemItemList.Add(New SapMessageSystemItem(Types.Txid, value))
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_DateTimeStamp As Boolean Implements ISapMessage.SystemItem_DateTimeStamp
            Get
                ' True whenever a DateTimeStamp item is present, regardless of the time it
                ' carries.
                Return GetSystemItemByName(Types.DateTimeStamp) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_DateTimeStamp Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.DateTimeStamp.ShallowCopy())
                    ' A copy of the template item is added first and then its value replaced with the
                    ' current local time in round-trip "o" format. That format carries seven
                    ' fraction digits, so TryParseDateTime does not match it exactly and reads it
                    ' through the fallback, reporting requiredConversion. An existing stamp keeps
                    ' its time, because this branch runs only when the flag turns on.
                    TrySetSystemItemByName(Types.DateTimeStamp, DateTimeOffset.Now.ToString("o"))
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_DateTimeStamp Then
                    ' Switching off removes every DateTimeStamp item, so switching on again later
                    ' writes a fresh time.
                    RemoveSystemItemByName(Types.DateTimeStamp)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_LongId As Boolean Implements ISapMessage.SystemItem_LongId
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.LongId.
                Return GetSystemItemByName(Types.LongId) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_LongId Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.LongId)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_LongId Then
                    RemoveSystemItemByName(Types.LongId)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_ShowCluster As Boolean Implements ISapMessage.SystemItem_ShowCluster
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.ShowCluster.
                Return GetSystemItemByName(Types.ShowCluster) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_ShowCluster Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.ShowCluster)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_ShowCluster Then
                    RemoveSystemItemByName(Types.ShowCluster)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_ClusterChanges As Boolean Implements ISapMessage.SystemItem_ClusterChanges
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.ClusterChanges.
                Return GetSystemItemByName(Types.ClusterChanges) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_ClusterChanges Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.ClusterChanges)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_ClusterChanges Then
                    RemoveSystemItemByName(Types.ClusterChanges)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_ClusterQuiet As Boolean Implements ISapMessage.SystemItem_ClusterQuiet
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.ClusterQuiet.
                Return GetSystemItemByName(Types.ClusterQuiet) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_ClusterQuiet Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.ClusterQuiet)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_ClusterQuiet Then
                    RemoveSystemItemByName(Types.ClusterQuiet)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_ClusterNoSync As Boolean Implements ISapMessage.SystemItem_ClusterNoSync
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.ClusterNoSync.
                Return GetSystemItemByName(Types.ClusterNoSync) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_ClusterNoSync Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.ClusterNoSync)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_ClusterNoSync Then
                    RemoveSystemItemByName(Types.ClusterNoSync)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_LastUpdate As String Implements ISapMessage.SystemItem_LastUpdate
            Get
                ' A missing item reads as an empty string, which the setter below treats as "no
                ' token".
                Dim item As ILwcpMessageSystemItem = GetSystemItemByName(Types.LastUpdate)
                If item IsNot Nothing Then
                    Return item.Value
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)

                'lastupdate is a token used by remote service creator sap to report to it's originator how far it has gotten with sync(init/...)

                Dim curr As String = SystemItem_LastUpdate
                ' Three cases: add when none is present, replace when the text differs, remove on
                ' empty. Assigning the current text again, or empty when already empty, leaves the
                ' list and the dirty flag alone. String.Equals does not treat Nothing as empty, so
                ' a Nothing value passes the first two tests as if it were text.
                If Not String.Equals(value, String.Empty) AndAlso
                    String.Equals(curr, String.Empty) Then

                    'Add LastUpdate tag to the list of SapMessageSystemItems
                    SystemItemList.Add(New SapMessageSystemItem(Types.LastUpdate, value))
                    m_MessageText_IsDirty = True

                ElseIf Not String.Equals(value, String.Empty) AndAlso
                        Not String.Equals(curr, String.Empty) AndAlso
                        Not String.Equals(curr, value) Then

                    'Value changed. (old one must be removed.
                    'Add LastUpdate tag to the list of SapMessageSystemItems
                    RemoveSystemItemByName(Types.LastUpdate)
                    SystemItemList.Add(New SapMessageSystemItem(Types.LastUpdate, value))
                    m_MessageText_IsDirty = True

                ElseIf String.Equals(value, String.Empty) AndAlso
                        Not curr = String.Empty Then

                    'Remove Update tag from the list of SapMessageSystemItems
                    RemoveSystemItemByName(Types.LastUpdate)
                    m_MessageText_IsDirty = True
                End If

            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_Operation As String Implements ISapMessage.SystemItem_Operation
            Get
                ' Same read pattern as SystemItem_LastUpdate, keyed on Types.Operation; this is a
                ' system item, separate from the message's own Operation word.
                Dim item As ILwcpMessageSystemItem = GetSystemItemByName(Types.Operation)
                If item IsNot Nothing Then
                    Return item.Value
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)

                'Operation is used by the sync code to specify which operation to replicate when specified on the ack message to tell
                'we keep sending them!

                Dim curr As String = SystemItem_Operation
                ' Same three-case add, replace or remove logic as SystemItem_LastUpdate, so
                ' unchanged values cause no list events.
                If Not String.Equals(value, String.Empty) AndAlso
                    String.Equals(curr, String.Empty) Then

                    'Add Operation tag to the list of SapMessageSystemItems
                    SystemItemList.Add(New SapMessageSystemItem(Types.Operation, value))
                    m_MessageText_IsDirty = True

                ElseIf Not String.Equals(value, String.Empty) AndAlso
                        Not String.Equals(curr, String.Empty) AndAlso
                        Not String.Equals(curr, value) Then

                    'Value changed. (old one must be removed.
                    'Add Operation tag to the list of SapMessageSystemItems
                    RemoveSystemItemByName(Types.Operation)
                    SystemItemList.Add(New SapMessageSystemItem(Types.Operation, value))
                    m_MessageText_IsDirty = True

                ElseIf String.Equals(value, String.Empty) AndAlso
                        Not curr = String.Empty Then

                    'Remove Operation tag from the list of SapMessageSystemItems
                    RemoveSystemItemByName(Types.Operation)
                    m_MessageText_IsDirty = True
                End If

            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_IncludeMounts As Boolean Implements ISapMessage.SystemItem_IncludeMounts
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.IncludeMounts.
                Return GetSystemItemByName(Types.IncludeMounts) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_IncludeMounts Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.IncludeMounts)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_IncludeMounts Then
                    RemoveSystemItemByName(Types.IncludeMounts)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property SystemItem_Json As Boolean Implements ISapMessage.SystemItem_Json
            Get
                ' Same flag pattern as SystemItem_Indi, keyed on Types.Json.
                Return GetSystemItemByName(Types.Json) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And Not SystemItem_Json Then
                    SystemItemList.Add(SapMessageSystemItemTemplates.Json)
                    m_MessageText_IsDirty = True
                ElseIf Not value And SystemItem_Json Then
                    RemoveSystemItemByName(Types.Json)
                    m_MessageText_IsDirty = True
                End If
            End Set
        End Property

        <DebuggerStepThrough>
        Public Shared Function GetObjectSeparator() As Char
            ' Segment separator for object paths; the path helpers below join segments with it,
            ' and the shared overloads split on the same character.
            Return "."c
        End Function

        ''' <summary>
        ''' Builds a new message from the same operation, path and a new list of the property
        ''' strings, then adds each system item's own ShallowCopy. The copy starts with empty
        ''' caches, and its item additions mark it dirty.
        ''' </summary>
        Public Function ShallowCopy() As SapMessage Implements ISapMessage.ShallowCopy
            Dim copy = New SapMessage(Operation, ObjectPath, PropertyList.ToList)
            For Each item In SystemItemList
                copy.SystemItemList.Add(item.ShallowCopy)
            Next
            Return copy
        End Function

        Public Shared Shadows Function Parse(message As String) As SapMessage
            ' Hides the base Parse so callers get a SapMessage without naming the generic type
            ' argument.
            Return LwcpMessageBase.Parse(Of SapMessage)(message)
        End Function

        Public Shared Shadows Function ParseMultiple(messages As String, Optional ByRef leftOver As ParsingLeftover = Nothing) As List(Of SapMessage)
            ' Same typed wrapper for text holding several messages; leftOver is passed by
            ' reference straight through to the base parser.
            Return LwcpMessageBase.ParseMultiple(Of SapMessage)(messages, leftOver)
        End Function

        Public Function EquateObjectPaths(pathTwo As String) As Boolean Implements ISapMessage.EquateObjectPaths
            ' Compares this message's path with pathTwo using the shared rules of
            ' EquateObjectPaths.
            Return EquateObjectPaths(ObjectPath, pathTwo)
        End Function

        Public Shadows Function GetSystemItemByName(name As String) As ILwcpMessageSystemItem Implements ISapMessage.GetSystemItemByName
            ' Hides the base lookup and asks the typed ListOfSystemItems directly; every getter
            ' and RemoveSystemItemByName in this class goes through it.
            Return m_SystemItemList.GetSystemItemByName(name)
        End Function

        Public Function RemoveSystemItemByName(name As String) As Boolean Implements ISapMessage.RemoveSystemItemByName
            ' Instance shortcut to the shared remover, which deletes every item with the name.
            Return RemoveSystemItemByName(Me, name)
        End Function

        Public Function TrySetSystemItemByName(Of T)(name As String, value As T) As Boolean Implements ISapMessage.TrySetSystemItemByName
            ' Instance shortcut to the shared setter, which only rewrites an item that already
            ' exists.
            Return TrySetSystemItemByName(Of T)(Me, name, value)
        End Function

        Public Overloads Overrides Function ToString() As String
            ' Renders the message text without the end-of-message marker, unlike the parameterless
            ' ToMessageString.
            Return ToString(Me)
        End Function

        Public Function ToMessageString() As String
            ' Full message text including the end-of-message marker.
            Return LwcpMessageBase.ToMessageString(Me, True)
        End Function

        Public Function ToMessageString(includeEOM As Boolean) As String Implements ISapMessage.ToMessageString
            Return LwcpMessageBase.ToMessageString(Me, includeEOM)
        End Function

        Public Overloads Shared Function ToString(ByRef source As LwcpMessageBase) As String
            ' Text without the end-of-message marker for any base message; source is taken ByRef
            ' but never reassigned.
            Return LwcpMessageBase.ToMessageString(source, False)
        End Function

        Public Shared Function SelectBestMatch(requestedPath As String, targetPaths As List(Of String)) As String
            Dim best As String = String.Empty

            Return best

        End Function

        ''' <summary>
        ''' Two paths match when both parsed names are non-empty and either both carry ids and the
        ''' whole paths are equal ignoring case, or at least one lacks an id and one name is a
        ''' case-insensitive prefix of the other. Example: "Mixer" and "MixerBus" without ids give
        ''' True.
        ''' </summary>
        Public Shared Function EquateObjectPaths(pathOne As String, pathTwo As String) As Boolean
            ' A Static local is set once per process for this Shared method and then reused by
            ' every call.
            Static comparison As StringComparison = StringComparison.OrdinalIgnoreCase
            Dim one As LwcpMessageObjectFullName = LwcpMessageObjectFullName.Parse(pathOne)
            Dim oneName = one.Name
            Dim oneId = one.Id
            Dim two As LwcpMessageObjectFullName = LwcpMessageObjectFullName.Parse(pathTwo)
            Dim twoName = two.Name
            Dim twoId = two.Id

            Dim res = False
            ' An empty name on either side gives False at once, whatever the ids hold.
            If Not oneName.IsNullOrEmpty AndAlso Not twoName.IsNullOrEmpty Then
                'Both objects have a name.
                If Not oneId.IsNullOrEmpty AndAlso Not twoId.IsNullOrEmpty Then
                    'Both objects identified by Id. So Name of each is just a cool guess :)
                    res = pathOne = pathTwo OrElse String.Equals(pathOne, pathTwo, comparison)
                Else
                    'Compare names only.
                    res = oneName.StartsWith(twoName, comparison) _
                        OrElse twoName.StartsWith(oneName, comparison)
                End If
            Else
                res = False
            End If
            ' Every comparison is logged at debug level with both paths and the outcome.
            sm_Logger.Log(LogLevel.Debug, "EquateObjectPaths: '{0}' and '{1}' => '{2}'", pathOne, pathTwo, res)
            Return res

        End Function

        ''' <summary>
        ''' Looks the name up again after each removal until the lookup finds nothing, so duplicate
        ''' items with the same name all go. Returns True if at least one was removed; the dirty
        ''' flag is set only in that case.
        ''' </summary>
        Public Shared Function RemoveSystemItemByName(message As SapMessage, name As String) As Boolean
            Dim sysItem As ILwcpMessageSystemItem
            Dim removed As Boolean
            Do
                sysItem = message.GetSystemItemByName(name)
                If Not sysItem Is Nothing Then
                    message.SystemItemList.Remove(sysItem)
                    removed = True
                    message.m_MessageText_IsDirty = True
                End If
            Loop Until sysItem Is Nothing
            Return removed
        End Function


        ''' <summary>
        ''' Never adds an item: when none with the name exists it returns False and changes nothing,
        ''' so callers such as SystemItem_DateTimeStamp add the item first.
        ''' </summary>
        Public Shared Function TrySetSystemItemByName(Of T)(message As SapMessage, name As String, value As T) As Boolean
            Dim success As Boolean = False
            Dim item As ILwcpMessageSystemItem = message.GetSystemItemByName(name)
            If Not item Is Nothing Then
                ' Composite formatting turns any value into text, and a Nothing value becomes an
                ' empty string.
                Dim valueString = String.Format("{0}", value)
                item.Value = valueString
                ' Success means the item reads back exactly the text written; the dirty flag is
                ' set whether or not it did.
                success = item.Value.ToString = valueString
                message.m_MessageText_IsDirty = True
            End If
            Return success
        End Function

        ''' <summary>
        ''' Ids holding '#' or '.' are wrapped in square brackets, then spaces become underscores.
        ''' Example: "a.b c" becomes "[a.b_c]", and "my id" becomes "my_id" without brackets.
        ''' </summary>
        Public Shared Function EncapsulateObjectId(objectId As String) As String
            Dim resp As String = objectId
            If resp.Contains("#") OrElse resp.Contains(".") Then
                resp = "[" & resp & "]"
            End If
            If resp.Contains(" ") Then
                'Id's should not contain spaces and it's sessy Hence replace them by _
                resp = resp.Replace(" "c, "_"c)
            End If

            Return resp
        End Function

        ''' <summary>
        ''' Parsed form of PropertyList keyed by property name; Nothing means it must be rebuilt,
        ''' and the property list change handler resets it to Nothing.
        ''' </summary>
        Private m_PropertyListCache As Dictionary(Of String, SapMessageProperty) = Nothing


        ''' <summary>
        ''' Parses once and then returns the same dictionary instance until the property list
        ''' changes, so callers share and can alter the cached object.
        ''' </summary>
        Public Function GetPropertyList() As Dictionary(Of String, SapMessageProperty) Implements ISapMessage.GetPropertyList
            If m_PropertyListCache Is Nothing Then
                m_PropertyListCache = GetPropertyList(PropertyList)
            End If
            Return m_PropertyListCache
        End Function

        ''' <summary>
        ''' Rewrites the path so plain string sorting follows numeric order: integer ids are
        ''' left-padded with zeros to six digits, mount ids become their PathIO sortable form, and
        ''' all other segments are kept. Example: ids 7 and 12 become 000007 and 000012, so 7 sorts
        ''' first. Longer ids keep their length, and a negative id such as -5 becomes 0000-5.
        ''' </summary>
        Public Function GetSortableObjectPath() As String Implements ISapMessage.GetSortableObjectPath
            Dim mountMarker As String = SapMessage.GetIdSeparator() & "[tcp://"
            Dim target As PathIO = Nothing
            ' Returns the cached result; the ObjectPath setter clears it, and an empty path builds
            ' to empty again, so it is rebuilt on each call.
            If m_SortableObjectPath <> String.Empty Then
                Return m_SortableObjectPath
            End If

            GetSortableObjectPath = ObjectPath

            Dim parts As String()
            ' Segments come from the base class splitter, the same one the parent and root helpers
            ' below use.
            Dim enumerated As IList(Of String) = GetEnumeratedObjectPath(False)
            Dim substitute As IList(Of String) = New List(Of String)

            Dim idPart As String
            For Each part As String In enumerated
                ' Splits at the first id separator only, so an id part that itself holds
                ' separators, like a bracketed mount address, stays whole in parts(1).
                parts = part.Split(New String() {SapMessage.GetIdSeparator()}, 2, StringSplitOptions.None)
                If parts.Count = 2 Then
                    'We found one entry with an Id. Lets see whether that is a mount and not a plain id.
                    idPart = parts(1)
                    'If idPart holds a tcp mount, assume it is a mount!
                    If (SapMessage.GetIdSeparator() & idPart).IndexOf(mountMarker) > -1 Then
                        ' Brackets are trimmed before parsing the mount address; when PathIO
                        ' cannot parse it, the segment is kept exactly as written.
                        Dim idPartStripped As String = idPart.Trim(CChar("["), CChar("]"))
                        If PathIO.TryParse(idPartStripped, target) Then
                            'target is our mount, replace it by target.Sortable
                            substitute.Add(parts(0) & SapMessage.GetIdSeparator() & "[" & target.Sortable & "]")
                        Else
                            'We need to leave the target path as is.
                            substitute.Add(part)
                        End If
                    Else
                        Dim numericId As Integer
                        ' Only ids that parse as an Integer are padded; text ids keep their
                        ' original form.
                        If Integer.TryParse(idPart, numericId) Then
                            'We found one part with a genuine Id!
                            'Substitute it by idPart.PadLeft(6, "0"c)
                            substitute.Add(parts(0) & SapMessage.GetIdSeparator() & idPart.PadLeft(6, "0"c))
                        Else
                            'We found one part but the Id part was not an integer. 
                            'Let us not assume it's an integer and treat it as non-sortable.
                            substitute.Add(part)
                        End If
                    End If

                Else
                    'We do not have an Id, the part will be substituted by itself.
                    substitute.Add(part)
                End If
            Next
            ' Segments are rejoined with "." and the result is cached until the path changes.
            m_SortableObjectPath = String.Join(GetObjectSeparator, substitute)
            Return m_SortableObjectPath

        End Function

        ''' <summary>
        ''' Builds a key in which a subscribe and an unsubscribe for the same path, properties and
        ''' listed options compare equal. A copy keeps only ClusterChanges, MaxDepth, ShowCluster,
        ''' PropAttribute, LongId, IncludeMounts and Json, and the leading operation word is cut off
        ''' the rendered text.
        ''' </summary>
        Public Function StripForSubscriptionAddRemoveComparison() As String Implements ISapMessage.StripForSubscriptionAddRemoveComparison
            ' A Static local in an instance method belongs to this instance; the key is rebuilt
            ' when it is still empty or while this message is marked dirty.
            Static msgTypeComparable As String = String.Empty
            If msgTypeComparable = String.Empty OrElse m_MessageText_IsDirty Then
                Dim msgA = ShallowCopy()
                ' After clearing, the options are re-added one by one in a fixed order, so two
                ' messages whose items were added in different orders get the same key. The
                ' setters add only options that are on, and drop MaxDepth -2 and PropAttribute NA.
                msgA.SystemItemList.Clear()

                msgA.SystemItem_ClusterChanges = Me.SystemItem_ClusterChanges
                msgA.SystemItem_MaxDepth = Me.SystemItem_MaxDepth
                msgA.SystemItem_ShowCluster = Me.SystemItem_ShowCluster
                msgA.SystemItem_PropAttribute = Me.SystemItem_PropAttribute
                msgA.SystemItem_LongId = Me.SystemItem_LongId
                msgA.SystemItem_IncludeMounts = Me.SystemItem_IncludeMounts
                msgA.SystemItem_Json = Me.SystemItem_Json

                ' The message text without its leading operation word becomes the key.
                msgTypeComparable = StripOperator(msgA.ToMessageString)
            End If
            Return msgTypeComparable

        End Function

        Public Function GetParentObjectPath() As String Implements ISapMessage.GetParentObjectPath
            ' Parent path built from the instance's own segments, e.g. "A.B.C" gives "A.B".
            Return GetParentObjectPath(GetEnumeratedObjectPath(False))
        End Function

        Public Function GetRootServiceObjectPath() As String Implements ISapMessage.GetRootServiceObjectPath
            ' First segment of the instance's path, or empty when the path has only one segment.
            Return GetRootServiceObjectPath(GetEnumeratedObjectPath(False))
        End Function

        Public Sub MergeAbsentSystemItems(systemItems As IList(Of ILwcpMessageSystemItem)) Implements ISapMessage.MergeAbsentSystemItems
            ' Hands the incoming items to the typed system item list, which decides what counts as
            ' absent.
            m_SystemItemList.MergeAbsentSystemItems(systemItems)
        End Sub

        Public Shared Function GetParentObjectPath(objectPath As String) As String
            ' Splits a path string on "." with the base class splitter, then applies the list
            ' overload.
            Return GetParentObjectPath(LwcpMessageBase.GetEnumeratedObjectPath(objectPath, False, "."c))
        End Function


        Public Shared Function GetRootServiceObjectPath(objectPath As String) As String
            ' Splits a path string on "." with the base class splitter, then takes the root as in
            ' the list overload.
            Return GetRootServiceObjectPath(LwcpMessageBase.GetEnumeratedObjectPath(objectPath, False, "."c))
        End Function

        Public Shared Function GetParentObjectPath(enumerated As IList(Of String)) As String
            Dim retv As String = String.Empty
            ' All segments but the last joined with "."; a path of one segment, or none, has no
            ' parent and gives an empty string.
            If enumerated.Count > 1 Then
                retv = String.Join(GetObjectSeparator(), enumerated.ToArray, 0, enumerated.Count - 1)
            End If
            Return retv
        End Function

        Public Shared Function GetRootServiceObjectPath(enumerated As IList(Of String)) As String

            Dim retv As String = String.Empty
            ' The first segment is returned only when at least two exist, so "A.B.C" gives "A"
            ' while "A" alone gives an empty string.
            If enumerated.Count > 1 Then
                retv = enumerated.Item(0)
            End If
            Return retv
        End Function

        Public Shared Function GetPropertyList(propertyList As IEnumerable(Of String)) As Dictionary(Of String, SapMessageProperty)
            Dim propFromString As SapMessageProperty
            ' Keys ignore case, so two entries whose names differ only in case keep the first one;
            ' entries parsing to an empty name are dropped.
            Dim ordinals As New Dictionary(Of String, SapMessageProperty)(StringComparer.OrdinalIgnoreCase)
            For Each prop As String In propertyList
                propFromString = SapMessageProperty.FromString(prop)
                If Not String.IsNullOrEmpty(propFromString.Name) Then
                    If Not ordinals.ContainsKey(propFromString.Name) Then
                        ordinals.Add(propFromString.Name, propFromString)
                    End If
                End If
            Next
            Return ordinals
        End Function

        ''' <summary>
        ''' Joins each object's name-with-id in list order with "." and appends addedRemovedItem as
        ''' the last segment when given; an empty list and Nothing give an empty string.
        ''' </summary>
        Public Shared Function GenerateObjectPathFromObjectList(objects As IList(Of ISapObject), addedRemovedItem As ISapObject) As String
            Dim fullNames As New List(Of String)
            For Each sapObj As ISapObject In objects
                fullNames.Add(sapObj.GetSapObjectNameWithId)
            Next

            If Not addedRemovedItem Is Nothing Then
                fullNames.Add(addedRemovedItem.GetSapObjectNameWithId)
            End If
            Return String.Join(GetObjectSeparator(), fullNames)
        End Function

        Public Shared Function StripOperator(messageText As String) As String
            Dim stripped As String = messageText
            ' Only a space after position 0 counts, so text starting with a space or holding none
            ' comes back unchanged. Example: "sub Mixer.Gain" becomes "Mixer.Gain".
            Dim firstSpacePos As Integer = stripped.IndexOf(" ")
            If firstSpacePos > 0 Then
                stripped = stripped.Substring(firstSpacePos).Trim
            End If
            Return stripped
        End Function

        Public Shared Shadows Function IsEquivalentTo(messageA As SapMessage, messageB As SapMessage) As Boolean
            ' Shared wrapper around the instance comparison; messageA must not be Nothing.
            Return messageA.IsEquivalentTo(CType(messageB, Object))
        End Function

        ''' <summary>
        ''' Operation and path are compared ignoring case. Property strings and the rendered text of
        ''' each system item are compared as sorted sequences, so order does not matter but
        ''' duplicates and letter case do. Any object that is not a SapMessage gives False.
        ''' </summary>
        Public Shadows Function IsEquivalentTo(obj As Object) As Boolean Implements ISapMessage.IsEquivalentTo
            Dim result As Boolean = False
            Dim targetMessage = TryCast(obj, SapMessage)
            If Not targetMessage Is Nothing Then

                If String.Equals(targetMessage.Operation, Me.Operation, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(targetMessage.ObjectPath, Me.ObjectPath, StringComparison.OrdinalIgnoreCase) AndAlso
                    targetMessage.PropertyList.OrderBy(Function(item) item).SequenceEqual(Me.PropertyList.OrderBy(Function(item) item)) Then

                    Dim targetSystemItem As New List(Of String)
                    Dim mySystemItems As New List(Of String)

                    For Each sysItem In targetMessage.SystemItemList
                        targetSystemItem.Add(sysItem.ToString)
                    Next

                    For Each sysItem In Me.SystemItemList
                        mySystemItems.Add(sysItem.ToString)
                    Next

                    If targetSystemItem.OrderBy(Function(item) item).SequenceEqual(mySystemItems.OrderBy(Function(item) item)) Then
                        result = True
                    End If

                End If

            End If
            Return result
        End Function


        ''' <summary>
        ''' The exact DATETIMEOFFSET_FORMAT pattern is tried first; failing that, a general parse in
        ''' the current culture succeeds but sets requiredConversion. When requireNotFarInFuture is
        ''' set, a time more than 600 seconds ahead is replaced by the current time. Example: a
        ''' stamp fifteen minutes ahead is replaced, while one five minutes ahead is kept.
        ''' </summary>
        Public Shared Function TryParseDateTime(source As String, requireNotFarInFuture As Boolean, ByRef requiredConversion As Boolean, ByRef result As DateTimeOffset) As Boolean
            Dim success As Boolean = False
            Dim requiredConversionLocal As Boolean = False
            If DateTimeOffset.TryParseExact(source, DATETIMEOFFSET_FORMAT, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, result) Then
                success = True
            ElseIf DateTimeOffset.TryParse(source, result) Then
                requiredConversionLocal = True
                success = True
            End If
            If success Then
                If requireNotFarInFuture Then
                    If result > DateTimeOffset.Now.AddSeconds(MAX_FUTURE_SECONDS) Then
                        requiredConversionLocal = True
                        result = DateTimeOffset.Now
                    End If
                End If
            End If
            ' Written back on every call, so a failed parse reports False for both the return
            ' value and requiredConversion.
            requiredConversion = requiredConversionLocal
            Return success
        End Function

        Public Class CommonMessages
            Inherits LwcpMessage.CommonMessages
            ''' <summary>
            ''' A single shared get request for the root path "."; every caller receives this same
            ''' mutable instance.
            ''' </summary>
            Public Shared ReadOnly Get_Root As New SapMessage(Operations.Get, ".")
        End Class

        ''' <summary>
        ''' Operation words as lowercase text; IsEquivalentTo compares operations ignoring case, and
        ''' each word is a Shared property with a setter.
        ''' </summary>
        Public Class Operations
            Public Shared Property Login As String = "login"
            Public Shared Property Logout As String = "logout"
            Public Shared Property [Get] As String = "get"
            Public Shared Property [Set] As String = "set"
            Public Shared Property Indi As String = "indi"
            Public Shared Property [Sub] As String = "sub"
            Public Shared Property Unsub As String = "unsub"
            Public Shared Property Ack As String = "ack"
            Public Shared Property Rfs As String = "rfs"
            Public Shared Property Sfr As String = "sfr"
            Public Shared Property Pub As String = "pub"
            Public Shared Property UnPub As String = "unpub"
            Public Shared Property Init As String = "init"
            Public Shared Property [New] As String = "new"
            Public Shared Property Del As String = "del"
            Public Shared Property Led As String = "led"
            Public Shared Property Atch As String = "atch"
            Public Shared Property Help As String = "help"
            Public Shared Property [Exit] As String = "exit"
            Public Shared Property [Error] As String = "error"
            Public Shared Property Ver As String = "ver"
            Public Shared Property Nop As String = "nop"
            Public Shared Property Quit As String = "quit"
            Public Shared Property Create As String = "create"
            Public Shared Property Nuke As String = "nuke"
            Public Shared Property Sync As String = "sync"
            Public Shared Property SyncLed As String = "syncled"
            Public Shared Property SyncNew As String = "syncnew"
            Public Shared Property SyncAck As String = "syncack"
        End Class

    End Class

End Namespace
