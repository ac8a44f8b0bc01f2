' Holds a monitor module's mute, dim and text states as string properties and lets message
' handling read and write them by name. Every access goes through the inherited m_ThreadLocker. A
' new instance always starts with four ElementFaderModuleButton children. SetPropertyValueByName
' cleans an incoming value, stores it only when it differs, and reports which name changed.
' GetPropertyValueByName maps names to properties and falls back to the base class. GetSeeds
' builds the single Get request line that asks for every decorated property of the module.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.Element
<SapObject()> _
Public Class mon : Inherits StaticObject
    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(mon).FullName)

    Public Sub New()
        ' Every instance gets four button children, built from the strings 1 to 4 in that order.
        ' ObjectChildren returns cm_ObjectChildren, so these four buttons are the module's
        ' children from construction on.
        ObjectChildren.Add(New ElementFaderModuleButton("1"))
        ObjectChildren.Add(New ElementFaderModuleButton("2"))
        ObjectChildren.Add(New ElementFaderModuleButton("3"))
        ObjectChildren.Add(New ElementFaderModuleButton("4"))
    End Sub

#Disable Warning BC42008 ' ThreadLocker lockstatement warning

    ''' <exclude/>
    Public Sub New(ByVal identifier As String)
        ' Chaining to the parameterless constructor first means the four buttons exist before the
        ' Id is assigned.
        Me.New()
        Me.Id = identifier
    End Sub

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' These are the values listed for cr_mute and st_mute in their SapProperty attributes. The
    ''' setters still store any string and never check it against these constants.
    ''' </summary>
    Public NotInheritable Class MuteStates

        Public Shared ReadOnly Muted As String = "MUTED"
        Public Shared ReadOnly Normal As String = "NORMAL"

    End Class

    ''' <summary>
    ''' These are the values listed for cr_dim and st_dim. As with MuteStates, nothing in this class
    ''' rejects other strings.
    ''' </summary>
    Public NotInheritable Class DimStates

        Public Shared ReadOnly Dimmed As String = "DIMMED"
        Public Shared ReadOnly Normal As String = "NORMAL"

    End Class

#Enable Warning BC42105 ' Function doesn't return a value on all code paths


    ''' <summary>
    ''' The backing field starts empty, so a module that has never been set reads as String.Empty
    ''' rather than NORMAL.
    ''' </summary>
    Private m_cr_mute As String = String.Empty
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.OPT, False, True, "Single:MUTED(Muted),NORMAL(Normal)")>
    Public Property cr_mute() As String

        Get
            Dim returnValue As String = String.Empty
            ' TryEnterReadLock(-1) waits without a time limit. If it still returns False, the
            ' getter returns String.Empty instead of the field.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                returnValue = m_cr_mute
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            ' The value is stored only when the write lock is taken. Otherwise the setter returns
            ' with the field unchanged and raises no error.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_cr_mute = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' This follows the same locked get/set pattern as cr_mute, with DIMMED or NORMAL as its listed
    ''' options.
    ''' </summary>
    Private m_cr_dim As String = String.Empty
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.OPT, False, True, "Single:DIMMED(Dimmed),NORMAL(Normal)")>
    Public Property cr_dim() As String

        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                returnValue = m_cr_dim
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_cr_dim = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' This keeps its own mute state, separate from cr_mute, under the same lock and the same
    ''' option list.
    ''' </summary>
    Private m_st_mute As String = String.Empty
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.OPT, False, True, "Single:MUTED(Muted),NORMAL(Normal)")>
    Public Property st_mute() As String

        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                returnValue = m_st_mute
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_st_mute = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Private m_st_dim As String = String.Empty
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.OPT, False, True, "Single:DIMMED(Dimmed),NORMAL(Normal)")>
    Public Property st_dim() As String

        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                returnValue = m_st_dim
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_st_dim = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The attribute marks this property RO and TXT, yet the public setter and
    ''' SetPropertyValueByName both write it. Nothing in this class checks the flag.
    ''' </summary>
    Private m_ext_prev As String = String.Empty
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
    Public Property ext_prev() As String

        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                returnValue = m_ext_prev
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_ext_prev = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like ext_prev, this is a read-only text property by its attribute but is still writable
    ''' here.
    ''' </summary>
    Private m_tt_ext As String = String.Empty
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
    Public Property tt_ext() As String

        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                returnValue = m_tt_ext
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_tt_ext = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' This follows the same read-only-by-attribute text pattern as tt_ext.
    ''' </summary>
    Private m_tt_cr As String = String.Empty
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
    Public Property tt_cr() As String

        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                returnValue = m_tt_cr
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_tt_cr = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' This follows the same read-only-by-attribute text pattern as tt_ext.
    ''' </summary>
    Private m_tt_st As String = String.Empty
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
    Public Property tt_st() As String

        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                returnValue = m_tt_st
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_tt_st = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The attribute declares ElementFaderModuleButton as the child type. The getter returns the
    ''' cm_ObjectChildren list itself, so callers that add or remove items change this module's
    ''' children.
    ''' </summary>
    <SapSubObjectList(GetType(ElementFaderModuleButton))>
    Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
        Get
            Return cm_ObjectChildren
        End Get
    End Property
#Enable Warning BC42008 ' ThreadLocker lockstatement warning

    Public Function GetSeeds() As List(Of String)
        ' The instance form forwards to the shared overload with this module.
        Return mon.GetSeeds(Me)
    End Function

    ''' <summary>
    ''' Builds one request line from the Get operation, the fixed name mon, and all names
    ''' GetSapDecoratedPropertyNames returns for this object. The names are joined by commas without
    ''' spaces.
    ''' </summary>
    Public Shared Function GetSeeds(ByVal monitorMod As Lwcp.DataRoot.Generic.Element.mon) As List(Of String)
        Dim seeds As New List(Of String)
        Dim SeedSubs As String
        Dim properties As List(Of String) = StaticObject.GetSapDecoratedPropertyNames(monitorMod, True)
        SeedSubs = String.Join(",", properties.ToArray)
        ' For names cr_mute and cr_dim, the line is the Get operation text, a space, mon, a space,
        ' cr_mute,cr_dim, then CR LF. No Id is included, unlike the LwCH seed line.
        seeds.Add(String.Format("{0} {1} {2}", LwcpMessage.Operations.Get, "mon", SeedSubs) & New String(ControlChars.CrLf))
        Return seeds
    End Function

    ''' <summary>
    ''' Matches the name case-insensitively and assigns the cleaned value only when it differs from
    ''' the current one. Unknown names are ignored and not passed on to the base class.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
        'Process the property
        Dim UpdatedProperty As Boolean = False
        ' Every branch compares and stores this cleaned form, so a raw value that equals the
        ' current value only after cleaning counts as unchanged.
        Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

        If String.Equals(PropertyName, "cr_mute", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.cr_mute = cleanValue Then
                Me.cr_mute = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "cr_dim", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.cr_dim = cleanValue Then
                Me.cr_dim = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "st_mute", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.st_mute = cleanValue Then
                Me.st_mute = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "st_dim", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.st_dim = cleanValue Then
                Me.st_dim = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "ext_prev", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.ext_prev = cleanValue Then
                Me.ext_prev = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "tt_ext", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.tt_ext = cleanValue Then
                Me.tt_ext = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.tt_cr = cleanValue Then
                Me.tt_cr = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.tt_st = cleanValue Then
                Me.tt_st = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
        ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
            ' Name and Id are written through the base members. An ObjectFullName request is
            ' matched just above but writes nothing, so it always yields an empty result.
            If Not Me.Name = cleanValue Then
                Me.Name = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.Id = cleanValue Then
                Me.Id = cleanValue
                UpdatedProperty = True
            End If
        End If

        ' The name is returned as the caller spelled it, so a request for CR_MUTE that changes
        ' cr_mute returns CR_MUTE. An unchanged value or an unknown name returns an empty list.
        Dim ReturnObjects As New List(Of String)
        If UpdatedProperty Then
            ReturnObjects.Add(PropertyName)
        End If

        Return ReturnObjects

    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Dim ReturnObject As Object = Nothing
#Disable Warning BC42016 ' Conversion from 'String' to 'Object' is implied.

        ' Getters read under the lock, so if the lock cannot be taken the result is String.Empty,
        ' not Nothing, and no base lookup follows.
        If String.Equals(propertyName, "cr_mute", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.cr_mute
        ElseIf String.Equals(propertyName, "cr_dim", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.cr_dim
        ElseIf String.Equals(propertyName, "st_mute", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.st_mute
        ElseIf String.Equals(propertyName, "st_dim", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.st_dim
        ElseIf String.Equals(propertyName, "ext_prev", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.ext_prev
        ElseIf String.Equals(propertyName, "tt_ext", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.tt_ext
        ElseIf String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.tt_cr
        ElseIf String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.tt_st
        ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
            ' This returns the overridden list, the same one the constructor filled with the four
            ' buttons.
            ReturnObject = Me.ObjectChildren
        ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.FullName
        ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.Name
        ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.Id
        ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.Children
        ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.Properties
        ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.ObjectProperties
#Enable Warning BC42016 ' Conversion from 'String' to 'Object' is implied.
        End If

#Disable Warning BC42016 ' Conversion from 'Object' to 'String' is implied.
        ' The base lookup runs whenever no branch matched or a matched member yielded Nothing, so
        ' names unknown here may still resolve there.
        If (ReturnObject Is Nothing) Then ReturnObject = MyBase.GetPropertyValueByName(propertyName)
#Enable Warning BC42016 ' Conversion from 'Object' to 'String' is implied.
        Return ReturnObject
    End Function
End Class
End Namespace
