' Keeps an in-memory tree of named objects built from Lwcp messages: each LwcpObject holds a name
' and id, a list of child objects and a list of LwcpProperty name/value entries. UpdateObject
' walks the enumerated object path of a message one level per call, matching or creating children
' by full name without regard to case. It then hands the message to UpdateProperties on the object
' at the end of the path, which matches or creates properties by name and overwrites their values.
' Both classes also answer the SapObject string-keyed get and set calls, and every scalar field is
' read and written under a per-instance ReaderWriterLockSlim.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Linq
Imports SeltaVo.Core
Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Pathfinder.Lwcp.Message

Imports NLog
Imports System.Threading
Imports SeltaVo.Core.Extensions
Imports System.Web
Imports SeltaVo.Pathfinder.Sap2
Imports System.Xml.Serialization

Namespace Lwcp.DataRoot

    ''' <summary>
    ''' A node of the object tree whose SapId is its full name, built from Name and Id, so changing
    ''' either part changes how the node is identified.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class LwcpObject
        Inherits SapObject
        Implements ILwcpObject

        Private Shared m_Logger As NLog.Logger = LogManager.GetLogger(GetType(LwcpObject).FullName)

        ''' <summary>
        ''' Guards m_ObjectName, m_ObjectId and m_Verified; each accessor holds it for one read or
        ''' write only, never across calls.
        ''' </summary>
        Private m_Threadlocker As ReaderWriterLockSlim = New ReaderWriterLockSlim()
        Private m_ObjectName As String
        Private m_ObjectId As String
        ''' <summary>
        ''' Lets the grid control enumerate the Name property Id property. 
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        <SapObjectId()> _
        Public Property FullName() As LwcpMessageObjectFullName Implements ILwcpMessageObject.FullName
            Get
                ' Built fresh on every read from the current Name and Id, so it reflects later
                ' changes but is never stored as a value of its own.
                Return New LwcpMessageObjectFullName(Name, Id)
            End Get
            Set(ByVal value As LwcpMessageObjectFullName)
                ' Writes only when either part is unset or differs from the incoming value, so
                ' assigning an equal full name leaves both fields untouched.
                If Me.Name Is Nothing OrElse Me.Name <> value.Name OrElse Me.Id Is Nothing OrElse Me.Id <> value.Id Then
                    Me.Name = value.Name
                    Me.Id = value.Id
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public Property Name() As String Implements ILwcpMessageObject.Name
            Get
                ' Starts as String.Empty, which is what the getter returns if the read lock is not
                ' entered; the -1 timeout waits without limit.
                Dim RetVal As String = String.Empty
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    RetVal = m_ObjectName
                    m_Threadlocker.ExitReadLock()
                End If
                Return RetVal
            End Get
            Set(ByVal value As String)
                ' Takes the write lock so that readers on other threads never see this field
                ' mid-assignment.
                If m_Threadlocker.TryEnterWriteLock(-1) Then
                    m_ObjectName = value
                    m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public Property Id() As String Implements ILwcpMessageObject.Id
            Get
                ' Same locking pattern as Name; together with Name it makes up FullName and
                ' therefore SapId.
                Dim RetVal As String = String.Empty
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    RetVal = m_ObjectId
                    m_Threadlocker.ExitReadLock()
                End If
                Return RetVal
            End Get
            Set(ByVal value As String)
                If m_Threadlocker.TryEnterWriteLock(-1) Then
                    m_ObjectId = value
                    m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Contains an object's children if any. 
        ''' </summary>
        Private WithEvents cm_ObjectChildren As SapObjectList(Of ILwcpObject)
        ' ILwcpMessageObject.Children
        Private ReadOnly Property Children() As System.Collections.Generic.IList(Of ILwcpMessageObject) Implements ILwcpMessageObject.Children
            Get
                ' Returns a new list on each call, so adding to or removing from the result does
                ' not change cm_ObjectChildren.
                Return ObjectChildren.Cast(Of ILwcpMessageObject).ToList
            End Get
        End Property
        ' Lwcp strongly-typed property for baked code implementations. 
        <SapSubObjectList(New Type() {GetType(LwcpObject)})> _
        Public ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject) Implements ILwcpObject.ObjectChildren
            Get
                ' Returns the live list itself; additions through it raise SubObjectAdded, which
                ' the handlers below forward to the base class.
                Return cm_ObjectChildren
            End Get
        End Property

        ''' <summary>
        ''' Contains a list of properties. 
        ''' </summary>
        Private WithEvents cm_ObjectProperties As SapObjectList(Of LwcpProperty)
        Private ReadOnly Property Properties() As System.Collections.Generic.IList(Of ILwcpMessageProperty) Implements ILwcpObject.Properties
            Get
                ' Copies the property list into a new list, so changes to the result do not reach
                ' cm_ObjectProperties.
                Return cm_ObjectProperties.Cast(Of ILwcpMessageProperty).ToList
            End Get
        End Property

        ''' <summary>
        ''' Lwcp strongly-typed property for baked code implementations. 
        ''' </summary>
        <SapSubObjectList(New Type() {GetType(LwcpProperty)})> _
        Public ReadOnly Property ObjectProperties() As SapObjectList(Of LwcpProperty)
            Get
                Return cm_ObjectProperties
            End Get
        End Property

        ''' <summary>
        ''' Handles additions to both the child list and the property list, so the base class hears
        ''' of either kind through one path.
        ''' </summary>
        Private Sub cm_ObjectChildren_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles cm_ObjectChildren.SubObjectAdded, cm_ObjectProperties.SubObjectAdded
            Me._SubObjectAdded(sender, e, False)
        End Sub

        Private Sub cm_ObjectChildren_SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles cm_ObjectChildren.SubObjectRemoved, cm_ObjectProperties.SubObjectRemoved
            ' Removals from either list take the same single path to the base class as additions
            ' do.
            Me._SubObjectRemoved(sender, e, False)
        End Sub

        ''' <summary>
        ''' Indicates whether or not the parameter has been queried by Inventory or saved to Database.
        ''' </summary>
        Public Sub Verify()
            ' Sets the flag once; nothing in this class clears it, so Verified stays True for the
            ' rest of the object's life.
            If m_Threadlocker.TryEnterWriteLock(-1) Then
                m_Verified = True
                m_Threadlocker.ExitWriteLock()
            End If
        End Sub
        Private m_Verified As Boolean
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public ReadOnly Property Verified() As Boolean
            Get
                ' Defaults to False if the read lock is not entered.
                Dim RetVal As Boolean
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    RetVal = m_Verified
                    m_Threadlocker.ExitReadLock()
                End If
                Return RetVal
            End Get
        End Property


        Public Overrides ReadOnly Property SapId() As String
            Get
                ' Depends on Name and Id, so a change to either gives the object a different
                ' SapId.
                Return Me.FullName.ToString
            End Get
        End Property
        Public Sub New()
            ' Initialises the fields and creates both lists before any accessor runs; assigning
            ' through the WithEvents fields attaches the Handles clauses to the new lists.
            If Me.m_Threadlocker.TryEnterWriteLock(-1) Then
                m_ObjectName = String.Empty
                m_ObjectId = String.Empty
                Me.cm_ObjectChildren = New SapObjectList(Of ILwcpObject)()
                Me.cm_ObjectProperties = New SapObjectList(Of LwcpProperty)()
                m_Threadlocker.ExitWriteLock()
            End If
        End Sub
        Public Sub New(ByVal objectFullName As String)
            Me.New()
            ' Parses the string into name and id and assigns both through the FullName setter, so
            ' its equality check applies.
            Me.FullName = LwcpMessageObjectFullName.Parse(objectFullName)
        End Sub

#Region "Message Processing"

        ''' <summary>
        ''' Updates object details. When index > 0, routes update request one index down the object tree.
        ''' </summary>
        ''' <param name="message">Lwcp message containing information about our object.</param>
        ''' <param name="treeDepth">Branching depth.</param>
        Public Sub UpdateObject(ByVal message As ILwcpMessage, ByVal treeDepth As Integer) Implements ILwcpObject.UpdateObject
            Dim GoDeeper As Boolean

            ' FullPath lists object full names from the root down; LastIndex is the position of
            ' the object that finally receives the properties.
            Dim FullPath = message.GetEnumeratedObjectPath(False)
            Dim LastIndex As Integer = FullPath.Count - 1
            Dim child As LwcpObject = Nothing
            ' Do we go down? 
            If treeDepth > LastIndex Then
                ' Process current object. 
                child = Me
                ' Depth past the end of the path skips the name check and makes this object take
                ' the properties, since treeDepth >= LastIndex below; for example an empty path
                ' gives LastIndex -1, and treeDepth 0 then lands here.
                GoDeeper = True
            ElseIf treeDepth > 0 Then
                ' Recurse. 
                Dim expected = FullPath(treeDepth - 1)
                ' Continues only when this object is the one the path names at the previous level;
                ' on a mismatch the walk stops and no child is created.
                GoDeeper = String.Equals(Me.FullName.ToString, expected, StringComparison.OrdinalIgnoreCase)

                ' Find the branch for this object index. 
                child = Nothing
                ' Child lookup compares full name strings ignoring case; every entry in
                ' ObjectChildren must be an LwcpObject, or the cast in the loop throws.
                Dim object_fullname As String = FullPath(treeDepth)
                For Each oneChild As LwcpObject In Me.ObjectChildren
                    If String.Equals(oneChild.FullName.ToString, object_fullname, StringComparison.OrdinalIgnoreCase) Then
                        child = oneChild
                        Exit For
                    End If
                Next

                ' If the appropriate child wasn't found, create a new one, only under a matching object.
                If child Is Nothing AndAlso GoDeeper Then
                    ' A missing child is created from the path's full name and added, so later
                    ' messages for the same path find and reuse it.
                    child = New LwcpObject
                    child.FullName = LwcpMessageObjectFullName.Parse(object_fullname)
                    Me.ObjectChildren.TryAdd(child, Nothing)
                End If
            Else
                ' treeDepth 0 or less on a non-empty path does nothing, so a walk has to start at
                ' depth 1 on the object named by FullPath(0).
                GoDeeper = False
            End If

            ' Do the recursion. 
            If GoDeeper Then
                ' Example with path A, B, C (LastIndex 2): A.UpdateObject(m, 1) matches A against
                ' FullPath(0), finds or creates B and calls B.UpdateObject(m, 2); B matches
                ' FullPath(1), finds or creates C, and since 2 >= 2 calls C.UpdateProperties(m).
                If treeDepth >= LastIndex Then
                    child.UpdateProperties(message)
                Else
                    child.UpdateObject(message, treeDepth + 1)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Updates object properties. 
        ''' </summary>
        ''' <param name="message">Lwcp message containing information about our object.</param>
        Public Sub UpdateProperties(ByVal message As ILwcpMessage) Implements ILwcpObject.UpdateProperties
            ' Entries of PropertyList are parsed and applied in order, so a name that appears
            ' twice ends up with the later value.
            For Each propertyString In message.PropertyList
                Dim propertyGeneric = LwcpMessageProperty.Parse(Of LwcpMessageProperty)(propertyString)
                Dim matchFound As Boolean
                ' Find the appropriate property by name. 
                Dim property_instance As LwcpProperty = Nothing
                For Each tProperty As LwcpProperty In Me.ObjectProperties
                    ' Name matching ignores case, so names that differ only in case update the
                    ' same LwcpProperty.
                    matchFound = String.Equals(tProperty.Name, propertyGeneric.Name, StringComparison.OrdinalIgnoreCase)
                    If matchFound Then
                        property_instance = tProperty
                        Exit For
                    End If
                Next
                ' If not found, create a new property. 
                If Not matchFound Then
                    property_instance = New LwcpProperty()
                    ' The property is added before its name is set, so at the moment it joins the
                    ' list its Name, and so its SapId, is still String.Empty.
                    Me.ObjectProperties.TryAdd(property_instance, Nothing)
                    property_instance.Name = propertyGeneric.Name
                End If

                If property_instance IsNot Nothing Then
                    ' Overwrites Value even when it is unchanged; help, syntax type and read/write
                    ' text keep whatever they held.
                    property_instance.Value = propertyGeneric.Value
                End If
            Next
        End Sub

#End Region

#Region "ILwcpObject Methods"

        Public Overloads Overrides Function ToString() As String
            ' Delegates to the shared overload so both forms produce the same text.
            Return LwcpObject.ToString(Me)
        End Function
        Public Overloads Shared Function ToString(ByRef source As LwcpObject) As String
            Dim RetVal As String = String.Empty
            ' Output is the full name, then, when properties exist, a space and each property's
            ' text separated by ", ".
            RetVal &= source.FullName.ToString

            If source.ObjectProperties.Count > 0 Then
                RetVal &= " "
                For Each objectProperty As LwcpProperty In source.ObjectProperties
                    RetVal &= LwcpMessageProperty.ToString(objectProperty, False)
                    RetVal &= ", "
                Next
                ' Removes the ", " left after the last property; since Trim works on both ends,
                ' any leading or trailing commas and spaces of the whole string go too. For
                ' properties p and q the result is the full name, a space, p, ", ", q.
                RetVal = RetVal.Trim(","c, " "c)
            End If

            Return RetVal
        End Function

        Public Function GetChildren() As IEnumerable(Of ILwcpMessageObject) Implements ILwcpMessageObject.GetChildren
            ' Returns an array copy, so callers iterate a snapshot that later additions and
            ' removals do not change.
            Return Me.ObjectChildren.ToArray()
        End Function

        Public Function GetChild(ByVal name As String) As ILwcpMessageObject Implements ILwcpMessageObject.GetChild
            ' Searches the GetChildren snapshot by name through the GetChildByName extension.
            Return Me.GetChildren.GetChildByName(name)
        End Function

        Public Function GetProperties() As IEnumerable(Of ILwcpMessageProperty) Implements ILwcpMessageObject.GetProperties
            ' Same array snapshot as GetChildren, taken from the property list.
            Return Me.ObjectProperties.ToArray()
        End Function

        Public Function GetProperty(ByVal name As String) As ILwcpMessageProperty Implements ILwcpMessageObject.GetProperty
            Return Me.GetProperties.GetPropertyByName(name)
        End Function

#End Region

        Public Shared Function ParseFullName(ByVal fullName As String) As LwcpMessageObjectFullName
            ' Passes the string straight to LwcpMessageObjectFullName.Parse without creating an
            ' object.
            Return LwcpMessageObjectFullName.Parse(fullName)
        End Function

#Region "SapObject Implementation"

        Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
            ' Extends the base dictionary; Dictionary.Add throws if the base already holds either
            ' key, so these two names must not be used by the base.
            Dim RetVal = MyBase.GetSapSubObjectLists()
            RetVal.Add("ObjectChildren", Me.ObjectChildren)
            RetVal.Add("ObjectProperties", Me.ObjectProperties)
            Return RetVal
        End Function

        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim MadeChange As Boolean = False
            ' Every incoming value goes through CleanString before it is compared or stored.
            Dim cleanvalue = LwcpMessageProperty.CleanString(value)

            ' ObjectFullName is accepted but ignored, so setting it never changes the object and
            ' returns an empty list.
            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ' Read-Only. 
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' Only a real change is written and reported, so repeating the current value
                ' yields an empty list.
                If Me.Name <> cleanvalue Then
                    Me.Name = cleanvalue
                    MadeChange = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Me.Id <> cleanvalue Then
                    Me.Id = cleanvalue
                    MadeChange = True
                End If

            End If

            Dim updatedProperties As New List(Of String)
            If MadeChange Then
                ' Reports the name in the casing the caller passed; unknown names fall through
                ' every branch and also give an empty list.
                updatedProperties.Add(PropertyName)
            End If

            Return updatedProperties
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim RetVal As Object = Nothing

            ' Names match without regard to case; ObjectChildren and ObjectProperties hand back
            ' the live lists, not copies.
            If String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                RetVal = FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.Id

            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                RetVal = ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                RetVal = ObjectProperties

            ElseIf String.Equals(propertyName, "Verified", StringComparison.OrdinalIgnoreCase) Then
                ' A boxed Boolean is never Nothing, so this branch never falls through to the base
                ' lookup.
                RetVal = Me.Verified

            ElseIf String.Equals(propertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                ' sm_FriendlyName is checked only after every name this class handles itself.
                RetVal = Me.FriendlyName

            End If

            If RetVal Is Nothing Then
                ' Names not handled above, and handled ones whose value is Nothing (such as a Name
                ' set to Nothing), go to the base class lookup.
                RetVal = Me.GetBasePropertyValueByName(propertyName)
            End If

            Return RetVal
        End Function

#End Region


    End Class

    ''' <summary>
    ''' A single entry of an object: a named string value plus help, syntax type and read/write
    ''' text, all kept as plain strings, with SapId equal to Name.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class LwcpProperty
        Inherits SapObject
        Implements ILwcpMessageProperty

#Region "Declarations"

        Private Shared m_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwcpProperty).FullName)

        ''' <summary>
        ''' One lock covers all five string fields and m_Verified; each accessor holds it only for
        ''' its single read or write.
        ''' </summary>
        Private m_Threadlocker As ReaderWriterLockSlim = New ReaderWriterLockSlim()
        Private m_PropertyName As String
        Private m_PropertyValue As String
        Private m_PropertyHelp As String
        Private m_PropertySyntaxType As String
        Private m_PropertyReadWriteAbility As String

#End Region

#Region "Public Properties"

        <SapObjectId()> _
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public Property Name() As String Implements ILwcpMessageProperty.Name
            Get
                ' Name is the key UpdateProperties matches on, ignoring case, and is also this
                ' entry's SapId.
                Dim RetVal As String = String.Empty
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    RetVal = m_PropertyName
                    m_Threadlocker.ExitReadLock()
                End If
                Return RetVal
            End Get
            Set(ByVal value As String)
                If m_Threadlocker.TryEnterWriteLock(-1) Then
                    m_PropertyName = value
                    m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public Property Value() As String Implements ILwcpMessageProperty.Value
            Get
                ' Value is the only field UpdateProperties overwrites from a message.
                Dim RetVal As String = String.Empty
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    RetVal = m_PropertyValue
                    m_Threadlocker.ExitReadLock()
                End If
                Return RetVal
            End Get
            Set(ByVal value As String)
                If m_Threadlocker.TryEnterWriteLock(-1) Then
                    m_PropertyValue = value
                    m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Help, syntax type and read/write text are changed only through their setters or
        ''' SetPropertyValueByName; UpdateProperties leaves them as they are.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public Property PropertyHelp() As String
            Get
                Dim RetVal As String = String.Empty
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    RetVal = m_PropertyHelp
                    m_Threadlocker.ExitReadLock()
                End If
                Return RetVal
            End Get
            Set(ByVal value As String)
                If m_Threadlocker.TryEnterWriteLock(-1) Then
                    m_PropertyHelp = value
                    m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public Property PropertySyntaxType() As String
            Get
                Dim RetVal As String = String.Empty
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    RetVal = m_PropertySyntaxType
                    m_Threadlocker.ExitReadLock()
                End If
                Return RetVal
            End Get
            Set(ByVal value As String)
                If m_Threadlocker.TryEnterWriteLock(-1) Then
                    m_PropertySyntaxType = value
                    m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public Property PropertyReadWriteAbility() As String
            Get
                Dim RetVal As String = String.Empty
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    RetVal = m_PropertyReadWriteAbility
                    m_Threadlocker.ExitReadLock()
                End If
                Return RetVal
            End Get
            Set(ByVal value As String)
                If m_Threadlocker.TryEnterWriteLock(-1) Then
                    m_PropertyReadWriteAbility = value
                    m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

#End Region


        Private m_Verified As Boolean
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public ReadOnly Property Verified() As Boolean
            Get
                Dim RetVal As Boolean
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    RetVal = m_Verified
                    m_Threadlocker.ExitReadLock()
                End If
                Return RetVal
            End Get
        End Property


        Public Overrides ReadOnly Property SapId() As String
            Get
                ' Identity is the bare name, so two entries with the same name under one object
                ' share a SapId.
                Return Me.Name
            End Get
        End Property

        Public Sub New()
            ' Every string field starts as String.Empty rather than Nothing, so comparisons and
            ' formatting see empty text for unset fields.
            If Me.m_Threadlocker.TryEnterWriteLock(-1) Then
                m_PropertyName = String.Empty
                m_PropertyValue = String.Empty
                m_PropertyHelp = String.Empty
                m_PropertySyntaxType = String.Empty
                m_PropertyReadWriteAbility = String.Empty
                m_Verified = False
                m_Threadlocker.ExitWriteLock()
            End If
        End Sub
        Public Sub New(ByVal propertyName As String)
            Me.New()
            ' Sets only the name; Value stays String.Empty until a message or setter fills it.
            Me.Name = propertyName
        End Sub


#Region "Public Methods"


        ''' <summary>
        ''' Indicates whether or not the parameter has been queried by Inventory or saved to Database.
        ''' </summary>
        Public Sub Verify()
            If m_Threadlocker.TryEnterWriteLock(-1) Then
                ' One-way flag, set the same way as LwcpObject.Verify and never cleared in this
                ' class.
                m_Verified = True
                m_Threadlocker.ExitWriteLock()
            End If
        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Uses the same formatter, with the same False argument, that LwcpObject.ToString
            ' applies to each of its properties.
            Return LwcpMessageProperty.ToString(Me, False)
        End Function

#Region "SapObject Implementation"

        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim MadeChange As Boolean = False
            ' Values are cleaned before comparison, so a raw value whose cleaned form equals the
            ' stored one counts as unchanged.
            Dim cleanvalue As String = LwcpMessageProperty.CleanString(value)

            ' Unlike ObjectFullName on LwcpObject, the name is writable here, and changing it also
            ' changes SapId.
            If String.Equals(PropertyName, "PropertyName", StringComparison.OrdinalIgnoreCase) Then
                If Me.Name <> cleanvalue Then
                    Me.Name = cleanvalue
                    MadeChange = True
                End If

            ElseIf String.Equals(PropertyName, "PropertyValue", StringComparison.OrdinalIgnoreCase) Then
                If Me.Value <> cleanvalue Then
                    Me.Value = cleanvalue
                    MadeChange = True
                End If

            ElseIf String.Equals(PropertyName, "PropertyHelp", StringComparison.OrdinalIgnoreCase) Then
                If Me.PropertyHelp <> cleanvalue Then
                    Me.PropertyHelp = cleanvalue
                    MadeChange = True
                End If

            ElseIf String.Equals(PropertyName, "PropertySyntaxType", StringComparison.OrdinalIgnoreCase) Then
                If Me.PropertySyntaxType <> cleanvalue Then
                    Me.PropertySyntaxType = cleanvalue
                    MadeChange = True
                End If

            ElseIf String.Equals(PropertyName, "PropertyReadWriteAbility", StringComparison.OrdinalIgnoreCase) Then
                If Me.PropertyReadWriteAbility <> cleanvalue Then
                    Me.PropertyReadWriteAbility = cleanvalue
                    MadeChange = True
                End If

            End If

            Dim updatedProperties As New List(Of String)
            If MadeChange Then
                ' The returned list holds at most one name, in the caller's casing, and is empty
                ' when nothing changed or the name is unknown.
                updatedProperties.Add(PropertyName)
            End If

            Return updatedProperties
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim RetVal As Object = Nothing

            ' Matches, ignoring case, the same names SetPropertyValueByName accepts, plus Verified
            ' and the friendly name.
            If String.Equals(propertyName, "PropertyName", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.Name
            ElseIf String.Equals(propertyName, "PropertyValue", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.Value

            ElseIf String.Equals(propertyName, "PropertyHelp", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.PropertyHelp
            ElseIf String.Equals(propertyName, "PropertySyntaxType", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.PropertySyntaxType
            ElseIf String.Equals(propertyName, "PropertyReadWriteAbility", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.PropertyReadWriteAbility

            ElseIf String.Equals(propertyName, "Verified", StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.Verified

            ElseIf String.Equals(propertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                RetVal = Me.FriendlyName

            End If

            If RetVal Is Nothing Then
                ' Unmatched names, and string fields that were set to Nothing, fall back to the
                ' base class lookup.
                RetVal = Me.GetBasePropertyValueByName(propertyName)
            End If

            Return RetVal
        End Function

#End Region

    End Class

End Namespace
