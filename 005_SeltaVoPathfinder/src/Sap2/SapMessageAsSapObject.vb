' Wraps an LWCP SAP message so that a consumer can also handle it as an ISapObject, reading and
' writing the message's operation, object path and system items by name. Property listing, naming
' and friendly names are delegated to the shared SapObject helpers, which receive either this
' instance or its runtime type. The mount and sub-object members return empty results or do
' nothing, the object reports a fixed id of "0", and it hosts no mount points. The parse entry
' points shadow the inherited ones, so text parses straight into this type, and FromSapMessage
' converts an existing message. Writes go through SetPropertyValueByName, which reports whether
' the name actually changed, and reads go through GetPropertyValueByName.
Imports SeltaVo.Pathfinder.Lwcp
Imports System.Collections.Concurrent
Imports NLog

Namespace Sap2
    '''<summary>
    ''' A version of the LwcpMessage that implements ISapObject.  This class should only be used when no
    ''' route for the message exists yet to the engine and the consuming process must be able to consume
    ''' the message directly.
    ''' </summary>
    ''' <remarks></remarks>
    <SapObjectAttribute()>
    Public Class SapMessageAsSapObject
        Inherits SapMessage
        Implements ISapObject

        Private Shared ReadOnly sm_Logger As Logger = LogManager.GetLogger(GetType(SapMessageAsSapObject).FullName)

        ''' <summary>
        ''' Starts at DateTimeOffset.MinValue, the earliest representable value, so any real
        ''' timestamp assigned later compares as newer.
        ''' </summary>
        Private m_SubVersion As DateTimeOffset = DateTimeOffset.MinValue

        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Takes the system items as any IEnumerable. The overload below takes an IList and makes
        ''' its last two arguments optional, so a call with only an operation and a path binds
        ''' there.
        ''' </summary>
        Public Sub New(ByVal operation As String, ByVal objectPath As String, ByVal propertyList As IList(Of String), ByVal systemItemList As IEnumerable(Of ILwcpMessageSystemItem))
            MyBase.New(operation, objectPath, propertyList, systemItemList)
        End Sub

        Public Sub New(ByVal operation As String, ByVal objectPath As String, Optional ByVal propertyList As IList(Of String) = Nothing, Optional ByVal systemItemList As IList(Of ILwcpMessageSystemItem) = Nothing)
            MyBase.New(operation, objectPath, propertyList, systemItemList)
        End Sub

        ''' <summary>
        ''' Called by ExecuteRemoval. BeingRemoved listeners receive this instance as the sender,
        ''' with empty EventArgs.
        ''' </summary>
        Protected Sub OnBeingRemoved()
            RaiseEvent BeingRemoved(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' Packs the property name and the optional source message into the event args.
        ''' originatingMessage stays Nothing when the caller omits it.
        ''' </summary>
        Protected Sub OnSapObjectPropertyChanged(ByVal propertyName As String, Optional ByVal originatingMessage As SapMessage = Nothing)
            RaiseEvent SapObjectPropertyChanged(Me, New SapObjectPropertyChangedEventArgs(Me, propertyName, originatingMessage))
        End Sub

        Protected Sub OnNeedSapObjectForMounting(ByVal e As NeedSapObjectForMountingEventArgs)
            RaiseEvent NeedSapObjectForMounting(Me, e)
        End Sub

        ''' <summary>
        ''' Passes the runtime type rather than this class, so the SapObject helper inspects the
        ''' property set of whichever derived type is in use.
        ''' </summary>
        Public Function GetPropertyNames() As System.Collections.Generic.List(Of String) Implements ISapObject.GetPropertyNames
            Return SapObject.GetPropertyNames(Me.GetType())
        End Function

        ''' <summary>
        ''' The helper receives this instance, and its SapId is always "0".
        ''' </summary>
        Public Function GetSapObjectNameWithId() As String Implements ISapObject.GetSapObjectNameWithId
            Return SapObject.GetSapObjectNameWithId(Me)
        End Function

        ''' <summary>
        ''' Removal here only notifies BeingRemoved listeners. A derived override that skips the
        ''' base call stops that event from being raised.
        ''' </summary>
        Public Overridable Sub ExecuteRemoval() Implements ISapObject.ExecuteRemoval
            OnBeingRemoved()
        End Sub

        ''' <summary>
        ''' ISapObject callers use this to announce a change. It only raises
        ''' SapObjectPropertyChanged and does not alter any value itself.
        ''' </summary>
        Public Overridable Sub RaiseSapPropertyChanged(propertyName As String, Optional originatingMessage As SapMessage = Nothing) Implements ISapObject.RaiseSapPropertyChanged
            OnSapObjectPropertyChanged(propertyName, originatingMessage)
        End Sub

        ''' <summary>
        ''' The mount members from here through RemoveMountedBy have empty bodies. Because
        ''' HostsMountPoints is False, discovered objects, removals, mount requests and mounting
        ''' objects are all ignored.
        ''' </summary>
        Public Sub DiscoveredSapObjectForMounting(discoveredObject As ISapObject, objectPath As String) Implements ISapObject.DiscoveredSapObjectForMounting
        End Sub

        Public Sub RemoveMountedSapObject(removeObject As ISapObject) Implements ISapObject.RemoveMountedSapObject
        End Sub

        Public Sub RequestMountObjects(Optional OnlyAddToPending As Boolean = False) Implements ISapObject.RequestMountObjects
        End Sub

        Public Overridable Sub AddMountedBy(mountingObject As ISapObject) Implements ISapObject.AddMountedBy

        End Sub

        Public Overridable Sub RemoveMountedBy(mountingObject As ISapObject) Implements ISapObject.RemoveMountedBy

        End Sub

        ''' <summary>
        ''' Returns False for any path, to match the empty mount handling above.
        ''' </summary>
        Public Function IsPathMounted(objectPath As String) As Boolean Implements ISapObject.IsPathMounted
            Return False
        End Function

        ''' <summary>
        ''' Returns False for any object, for the same reason as IsPathMounted.
        ''' </summary>
        Public Function IsObjectMounted(subObject As ISapObject) As Boolean Implements ISapObject.IsObjectMounted
            Return False
        End Function

        ''' <summary>
        ''' Uses the runtime type's short name, so a subclass reports its own name. SapObjectType
        ''' returns this same string.
        ''' </summary>
        Public Function GetSapObjectName() As String Implements ISapObject.GetSapObjectName
            Return Me.GetType().Name()
        End Function

        ''' <summary>
        ''' Returns a fresh empty dictionary on every call, so a caller can modify it without
        ''' affecting this object or other callers.
        ''' </summary>
        Public Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable) Implements ISapObject.GetSapSubObjectLists
            Return New Dictionary(Of String, IEnumerable)
        End Function

        ''' <summary>
        ''' Returns an empty list whatever the two flags are, and the list is new on each call.
        ''' </summary>
        Public Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As System.Collections.Generic.List(Of ISapObject) Implements ISapObject.GetSapSubObjects
            Return New List(Of ISapObject)
        End Function

        ''' <summary>
        ''' Overloads keeps this signature separate from any inherited GetSapProperties. excludeList
        ''' is handed unchanged to the SapObject helper together with this instance.
        ''' </summary>
        Public Overloads Function GetSapProperties(Optional excludeList As Dictionary(Of String, SapMessageProperty) = Nothing) As System.Collections.Generic.List(Of SapMessageProperty) Implements ISapObject.GetSapProperties
            Return SapObject.GetSapProperties(Me, excludeList)
        End Function

        ''' <summary>
        ''' Identity conversion: values go to a device exactly as stored. Derived types can override
        ''' it to convert by property name.
        ''' </summary>
        Public Overridable Function ConvertPropertyValueBeforeDivertToDevice(propertyName As String, value As String) As String Implements ISapObject.ConvertPropertyValueBeforeDivertToDevice
            Return value
        End Function

        ''' <summary>
        ''' Shadows the inherited Parse so that the same call returns this type, built by the
        ''' generic parser.
        ''' </summary>
        Public Shared Shadows Function Parse(ByVal message As String) As SapMessageAsSapObject
            Return LwcpMessageBase.Parse(Of SapMessageAsSapObject)(message)
        End Function

        ''' <summary>
        ''' leftOver is passed ByRef straight through to the generic parser, so whatever that parser
        ''' assigns reaches the caller.
        ''' </summary>
        Public Shared Shadows Function ParseMultiple(ByVal messages As String, Optional ByRef leftOver As ParsingLeftover = Nothing) As List(Of SapMessageAsSapObject)
            Return LwcpMessageBase.ParseMultiple(Of SapMessageAsSapObject)(messages, leftOver)
        End Function

        ''' <summary>
        ''' Builds a new object rather than wrapping the source. ToList copies the property and
        ''' system item lists into new lists, so adding or removing entries on one side does not
        ''' change the other. Both lists must be non-null, because ToList throws on Nothing.
        ''' </summary>
        Public Shared Shadows Function FromSapMessage(ByVal message As ISapMessage) As SapMessageAsSapObject
            Return New SapMessageAsSapObject(message.Operation, message.ObjectPath, message.PropertyList.ToList(), message.SystemItemList.ToList())
        End Function


#Region "ISapObject Interface Properties"
        ''' <summary>
        ''' Derived from the runtime type name, so it cannot be set and changes only with the class.
        ''' </summary>
        Public ReadOnly Property SapObjectType As String Implements ISapObject.SapObjectType
            Get
                Return GetSapObjectName()
            End Get
        End Property

        ' This has to be available for when mount points with BY_SAP_OBJECT_ID are used (this
        ' always evaluates to int 0).
        Public ReadOnly Property SapId As String Implements ISapObject.SapId
            Get
                Return "0"
            End Get
        End Property

        Public ReadOnly Property FriendlyName As String Implements ISapObject.FriendlyName
            Get
                Return SapObject.GetFriendlyName(Me)
            End Get
        End Property

        Public ReadOnly Property HostsMountPoints As Boolean Implements ISapObject.HostsMountPoints
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A plain read/write value with no validation. Setting it does not raise
        ''' SapObjectPropertyChanged.
        ''' </summary>
        Public Property PrimaryObjectPath As String Implements ISapObject.PrimaryObjectPath
            Get
                Return m_PrimaryObjectPath
            End Get
            Set(value As String)
                m_PrimaryObjectPath = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored dictionary itself, not a copy, so entries a caller adds or removes
        ''' are seen by every other reader. The concurrent dictionary allows this from several
        ''' threads.
        ''' </summary>
        Public ReadOnly Property MountedAtPaths As ConcurrentDictionary(Of String, String) Implements ISapObject.MountedAtPaths
            Get
                Return cm_MountedAtPaths
            End Get
        End Property

        ''' <summary>
        ''' Overridable, so derived types can supply their own versioning. The base keeps the value
        ''' in m_SubVersion.
        ''' </summary>
        Public Overridable Property SubVersion As DateTimeOffset Implements ISapObject.SubVersion
            Get
                Return m_SubVersion
            End Get
            Set(value As DateTimeOffset)
                m_SubVersion = value
            End Set
        End Property
#End Region

#Region "ISapObject Events"

        ''' <summary>
        ''' SubObjectAdded and SubObjectRemoved are declared to satisfy ISapObject. This class has
        ''' no sub-objects to add or remove.
        ''' </summary>
        Public Event SubObjectAdded As EventHandler(Of SubObjectAddRemoveEventArgs) Implements ISapObject.SubObjectAdded
        Public Event SubObjectRemoved As EventHandler(Of SubObjectAddRemoveEventArgs) Implements ISapObject.SubObjectRemoved
        Public Event BeingRemoved As EventHandler(Of EventArgs) Implements ISapObject.BeingRemoved
        Public Event SapObjectPropertyChanged As EventHandler(Of SapObjectPropertyChangedEventArgs) Implements ISapObject.SapObjectPropertyChanged
        Public Event NeedSapObjectForMounting As EventHandler(Of NeedSapObjectForMountingEventArgs) Implements ISapObject.NeedSapObjectForMounting

#End Region

        ''' <summary>
        ''' Matches PropertyName case-insensitively against a fixed set of names and assigns the
        ''' cleaned value only when it differs from the current one. It returns a list holding the
        ''' name when a write happened and an empty list otherwise. Example: "systemitem_ack" with
        ''' "TRUE" while Ack is False sets it and returns ["systemitem_ack"]; the same call repeated
        ''' returns an empty list. Unknown names write nothing.
        ''' </summary>
        Public Overridable Overloads Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String) Implements ISapObject.SetPropertyValueByName
            Dim setValue As String
            Dim changed As Boolean = False

            ' Every comparison and assignment below uses the cleaned value, not the raw input.
            setValue = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "SystemItem_Indi", StringComparison.OrdinalIgnoreCase) Then

                ' Boolean items accept t/true/1 and f/false/0 in any letter case. Any other text
                ' falls to Case Else, leaves the flag untouched and reports no change.
                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_Indi = True Then
                            ' The flag is already True, so this jumps to the exit label. The
                            ' result is the same empty list as falling through with changed still
                            ' False.
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_Indi = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        ' Only a True flag is flipped. A flag that is already False needs no
                        ' write.
                        If SystemItem_Indi = True Then
                            SystemItem_Indi = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_Ack", StringComparison.OrdinalIgnoreCase) Then

                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_Ack = True Then
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_Ack = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        If SystemItem_Ack = True Then
                            SystemItem_Ack = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_MaxDepth", StringComparison.OrdinalIgnoreCase) Then

                Dim intSetValue As Integer
                ' Text that is not numeric fails TryParse and is ignored, and so does a number
                ' outside the Int32 range. Example: "5" sets MaxDepth to 5 and reports a change
                ' only if it was not already 5.
                If Integer.TryParse(setValue, intSetValue) Then
                    If SystemItem_MaxDepth <> intSetValue Then
                        SystemItem_MaxDepth = intSetValue
                        changed = True
                    End If
                End If

            ElseIf String.Equals(PropertyName, "SystemItem_PropAttribute", StringComparison.OrdinalIgnoreCase) Then

                ' String items are replaced whenever the cleaned text differs. Under VB string
                ' comparison, Nothing and "" count as equal, so writing "" over Nothing reports no
                ' change.
                If SystemItem_PropAttribute <> setValue Then
                    SystemItem_PropAttribute = setValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "SystemItem_Done", StringComparison.OrdinalIgnoreCase) Then

                ' Done follows the same boolean rule as Indi and Ack: only an actual flip counts
                ' as a change.
                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_Done = True Then
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_Done = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        If SystemItem_Done = True Then
                            SystemItem_Done = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_Unsorted", StringComparison.OrdinalIgnoreCase) Then

                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_Unsorted = True Then
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_Unsorted = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        If SystemItem_Unsorted = True Then
                            SystemItem_Unsorted = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_ContainsProp", StringComparison.OrdinalIgnoreCase) Then

                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_ContainsProp = True Then
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_ContainsProp = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        If SystemItem_ContainsProp = True Then
                            SystemItem_ContainsProp = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_ExcludeProps", StringComparison.OrdinalIgnoreCase) Then

                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_ExcludeProps = True Then
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_ExcludeProps = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        If SystemItem_ExcludeProps = True Then
                            SystemItem_ExcludeProps = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_Trxi", StringComparison.OrdinalIgnoreCase) Then

                ' Trxi, Trxid and Txid use the same compare-then-assign rule as PropAttribute,
                ' each for its own string item.
                If SystemItem_Trxi <> setValue Then
                    SystemItem_Trxi = setValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "SystemItem_Trxid", StringComparison.OrdinalIgnoreCase) Then

                If SystemItem_Trxid <> setValue Then
                    SystemItem_Trxid = setValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "SystemItem_Txid", StringComparison.OrdinalIgnoreCase) Then

                If SystemItem_Txid <> setValue Then
                    SystemItem_Txid = setValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "SystemItem_DateTimeStamp", StringComparison.OrdinalIgnoreCase) Then

                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_DateTimeStamp = True Then
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_DateTimeStamp = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        If SystemItem_DateTimeStamp = True Then
                            SystemItem_DateTimeStamp = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_LongId", StringComparison.OrdinalIgnoreCase) Then

                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_LongId = True Then
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_LongId = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        If SystemItem_LongId = True Then
                            SystemItem_LongId = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_IncludeMounts", StringComparison.OrdinalIgnoreCase) Then

                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_IncludeMounts = True Then
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_IncludeMounts = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        If SystemItem_IncludeMounts = True Then
                            SystemItem_IncludeMounts = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_Json", StringComparison.OrdinalIgnoreCase) Then

                ' Json follows the same boolean rule. For example, "0" on a False flag changes
                ' nothing and returns an empty list.
                Select Case setValue.ToLower()
                    Case "t", "true", "1"
                        If SystemItem_Json = True Then
                            GoTo LeaveSetProperty
                        Else
                            SystemItem_Json = True
                            changed = True
                        End If
                    Case "f", "false", "0"
                        If SystemItem_Json = True Then
                            SystemItem_Json = False
                            changed = True
                        End If
                    Case Else

                End Select

            ElseIf String.Equals(PropertyName, "SystemItem_Operation", StringComparison.OrdinalIgnoreCase) Then

                ' SystemItem_Operation is a system item and is separate from the message's own
                ' Operation handled next.
                If SystemItem_Operation <> setValue Then
                    SystemItem_Operation = setValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "Operation", StringComparison.OrdinalIgnoreCase) Then

                ' Operation and ObjectPath are the message's own values rather than system items,
                ' and they follow the same compare-then-assign rule.
                If Me.Operation <> setValue Then
                    Me.Operation = setValue
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectPath", StringComparison.OrdinalIgnoreCase) Then

                If Me.ObjectPath <> setValue Then
                    Me.ObjectPath = setValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "PropertyList", StringComparison.OrdinalIgnoreCase) Then

                ' Do nothing, it is read only

            End If

' Every branch ends up here. PropertyList is accepted but never written, so it always produces an
' empty list.
LeaveSetProperty:

            ' If nothing changed in our object then we need to be told so.
            Dim changedList As New System.Collections.Generic.List(Of String)
            ' The list echoes the name exactly as the caller passed it, not a canonical spelling,
            ' and holds at most one entry.
            If changed = True Then
                changedList.Add(PropertyName)
            End If


            Return changedList
        End Function

        ''' <summary>
        ''' Looks the name up case-insensitively and returns booleans, the integer and SubVersion
        ''' boxed as Object. An unrecognised name returns Nothing instead of throwing. Unlike the
        ''' setter, it also answers PropertyList and the SapObject identity names.
        ''' </summary>
        Public Overridable Overloads Function GetPropertyValueByName(propertyName As String) As Object Implements ISapObject.GetPropertyValueByName
            Dim RetVal As Object = Nothing

            If String.Equals(propertyName, "SystemItem_Indi", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_Indi
            ElseIf String.Equals(propertyName, "Operation", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.Operation
            ElseIf String.Equals(propertyName, "ObjectPath", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.ObjectPath
            ElseIf String.Equals(propertyName, "PropertyList", StringComparison.OrdinalIgnoreCase) Then
                ' Returns the list the message holds, not a copy.
                RetVal = Me.PropertyList
            ElseIf String.Equals(propertyName, "SystemItem_Ack", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_Ack
            ElseIf String.Equals(propertyName, "SystemItem_MaxDepth", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_MaxDepth
            ElseIf String.Equals(propertyName, "SystemItem_PropAttribute", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_PropAttribute
            ElseIf String.Equals(propertyName, "SystemItem_Done", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_Done
            ElseIf String.Equals(propertyName, "SystemItem_Unsorted", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_Unsorted
            ElseIf String.Equals(propertyName, "SystemItem_ContainsProp", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_ContainsProp
            ElseIf String.Equals(propertyName, "SystemItem_ExcludeProps", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_ExcludeProps
            ElseIf String.Equals(propertyName, "SystemItem_Trxi", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_Trxi
            ElseIf String.Equals(propertyName, "SystemItem_Trxid", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_Trxid
            ElseIf String.Equals(propertyName, "SystemItem_Txid", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_Txid
            ElseIf String.Equals(propertyName, "SystemItem_DateTimeStamp", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_DateTimeStamp
            ElseIf String.Equals(propertyName, "SystemItem_LongId", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_LongId
            ElseIf String.Equals(propertyName, "SystemItem_Operation", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_Operation
            ElseIf String.Equals(propertyName, "SystemItem_IncludeMounts", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_IncludeMounts
            ElseIf String.Equals(propertyName, "SystemItem_Json", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SystemItem_Json
            ElseIf String.Equals(propertyName, SapObject.sm_SapId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SapId
            ElseIf String.Equals(propertyName, "Id", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SapId
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.FriendlyName
            ElseIf String.Equals(propertyName, SapObject.sm_SapObjectType_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.SapObjectType
            ElseIf String.Equals(propertyName, SapObject.sm_SubVersion_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                ' SubVersion comes back as a boxed DateTimeOffset, which is MinValue until
                ' something sets it.
                RetVal = Me.SubVersion
            End If

            Return RetVal
        End Function

    End Class
End Namespace
