' Base class for routing inputs and outputs that keeps identity and descriptive state behind one
' ReaderWriterLockSlim, exposed to subclasses as m_ThreadLocker so their own fields share the same
' lock. Each accessor takes the read or write lock for a single field and releases it before
' returning. Three setters raise DataStorePropertyChanged, but only after the lock is released and
' only when the value changed. SetPropertyValueByName and GetPropertyValueByName give text access
' keyed by property name, and SetInitialProperties feeds name=value statements through the
' overridable setter so subclasses can handle their own names. The constructor creates the lock
' before any accessor may run.
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Local.Data
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Net
Imports SeltaVo.Pathfinder.Sap2
Imports System.Threading

Namespace Internal.Routing
    <SapObject()>
    Public Class RoutingIO
        Inherits ClusterItemBase
        Implements IRoutableIO

#Region "Member Variables"

        Private m_ShortID As String
        Private m_Path As PathIO
        Private m_Name As String
        Private m_Alias As String
        Private m_Description As String
        Private m_Address As String
        Private m_Initialized As Boolean
        Private m_RouterIOType As RouterTypes
        Private m_LastContact As DateTimeOffset
        ''' <summary>
        ''' Created with default settings, so it does not allow recursive entry; an accessor must
        ''' not call another locked accessor while it holds this lock.
        ''' </summary>
        Protected m_ThreadLocker As ReaderWriterLockSlim

#End Region

#Region "Qualifiers"

        ''' <summary>
        ''' Property names carried in the DataStorePropertyChanged arguments by the setters that
        ''' raise the event.
        ''' </summary>
        Public Shared sm_InternalAddress_PropertyName As String = "InternalAddress"
        Public Shared sm_Path_PropertyName As String = "Path"
        Public Shared sm_Name_PropertyName As String = "Name"
        Public Shared sm_Description_PropertyName As String = "Description"

#End Region

#Region "Properties"


        Public Property Initialized As Boolean Implements IRoutableIO.Initialized
            Get
                ' False comes back if the lock is not obtained; the constructors leave the flag at
                ' False.
                Dim oIO As Boolean = False
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    oIO = Me.m_Initialized
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return oIO
            End Get
            Set(value As Boolean)
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    Me.m_Initialized = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
        Public Property LastContact As DateTimeOffset Implements IRoutableIO.LastContact
            Get
                ' Falls back to the current time only when the read lock is not obtained; a
                ' freshly built object reports the default DateTimeOffset value until LastContact
                ' is set.
                Dim oIO As DateTimeOffset = DateTimeOffset.Now
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    oIO = Me.m_LastContact
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return oIO
            End Get
            Set(value As DateTimeOffset)
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    Me.m_LastContact = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Overridable ReadOnly Property RouterIOType() As RouterTypes Implements IRoutableIO.RouterIOType
            Get
                Dim oIO As RouterTypes = RouterTypes.Unknown
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    oIO = Me.m_RouterIOType
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return oIO
            End Get
        End Property

        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
        Public Overridable ReadOnly Property RouterLevel As String Implements IRoutableIO.RouterLevel
            Get
                ' Empty when no path has been assigned; the field is read directly because the
                ' Path property would substitute a new PathIO.
                Dim oReturn As String = String.Empty
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    If (Me.m_Path IsNot Nothing) Then
                        oReturn = Me.m_Path.Level
                    End If
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return oReturn
            End Get
        End Property

        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
        Public ReadOnly Property Direction() As String
            Get
                ' Path never returns Nothing, so with no path set this gives the direction of a
                ' new PathIO.
                Return Me.Path.Direction.ToString
            End Get
        End Property

        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Overridable Property InternalAddress() As String Implements IRoutableIO.InternalAddress
            Get
                Dim sReturn As String = String.Empty
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sReturn = Me.m_Address
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return sReturn
            End Get
            Set(ByVal value As String)
                ' Comparison and assignment happen under one write lock; the event is raised after
                ' the lock is released so handlers can read this object's properties without
                ' re-entering a non-recursive lock the thread already holds.
                Dim bChanged As Boolean = False
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    If (Me.m_Address <> value) Then
                        bChanged = True
                        Me.m_Address = value
                    End If
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                If (bChanged) Then
                    Me.OnDataStorePropertyChanged(New SapObjectPropertyChangedEventArgs(Me, sm_InternalAddress_PropertyName))
                End If
            End Set
        End Property

        <SapObjectId>
        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Overridable Property Path As PathIO Implements IRoutableIO.Path
            Get
                ' Hands out the stored instance itself; when no path is set, each call creates a
                ' new PathIO, so changes made to that returned object are not kept.
                Dim oReturn As PathIO = Nothing
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    oReturn = Me.m_Path
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                If (oReturn Is Nothing) Then
                    oReturn = New PathIO
                End If
                Return oReturn
            End Get
            Set(ByVal value As PathIO)
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    ' Stores the reference as given, whereas the destination's source-path
                    ' properties go through ShallowCopy.
                    Me.m_Path = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False)>
        Public Overridable Property [Alias]() As String Implements IRoutableIO.[Alias]
            Get
                Dim sReturn As String = String.Empty
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sReturn = Me.m_Alias
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return sReturn
            End Get
            Set(ByVal value As String)
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    Me.m_Alias = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        <SetsLastUpdate()>
        Public Overridable Property Description() As String Implements IRoutableIO.Description
            Get
                Dim sReturn As String = String.Empty
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sReturn = Me.m_Description
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return sReturn
            End Get
            Set(ByVal value As String)
                ' Same compare, assign and notify-after-unlock pattern as InternalAddress.
                Dim bChanged As Boolean = False
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    If (Me.m_Description <> value) Then
                        Me.m_Description = value
                        bChanged = True
                    End If
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                If (bChanged) Then
                    Me.OnDataStorePropertyChanged(New SapObjectPropertyChangedEventArgs(Me, sm_Description_PropertyName))
                End If
            End Set
        End Property

        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, , True)>
        <SetsLastUpdate()>
        Public Overridable Property Name() As String Implements IRoutableIO.Name
            Get
                Dim sReturn As String = String.Empty
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sReturn = Me.m_Name
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return sReturn
            End Get
            Set(ByVal value As String)
                ' Same compare, assign and notify-after-unlock pattern; the event carries
                ' sm_Name_PropertyName.
                Dim bChanged As Boolean = False
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    If (Me.m_Name <> value) Then
                        Me.m_Name = value
                        bChanged = True
                    End If
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                If (bChanged) Then
                    Me.OnDataStorePropertyChanged(New SapObjectPropertyChangedEventArgs(Me, sm_Name_PropertyName))
                End If
            End Set
        End Property

        <FriendlyName()>
        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Overrides ReadOnly Property FriendlyName As String
            Get
                ' The label starts with the sortable form of the control host IP, followed by the
                ' HostIOID and the name. A positive numeric HostIOID is zero-padded to three
                ' digits, so "7" becomes "007" and "42" becomes "042". Zero, negative or
                ' non-numeric ids such as "0" or "abc" are used unchanged. Subclasses replace this
                ' with their own format.
                Dim iHostIo As Integer
                If Integer.TryParse(Me.Path.HostIOID, iHostIo) Then
                    If iHostIo > 0 Then
                        Return Net.IpExtensions.GetSortableIp(Me.Path.ControlPortHostIp) & " " &
                       iHostIo.ToString("000.##") &
                       "  " &
                       Me.Name
                    Else
                        Return Net.IpExtensions.GetSortableIp(Me.Path.ControlPortHostIp) & " " &
                       Me.Path.HostIOID &
                       "  " &
                       Me.Name
                    End If
                Else
                    Return Net.IpExtensions.GetSortableIp(Me.Path.ControlPortHostIp) & " " &
                       Me.Path.HostIOID &
                       "  " &
                       Me.Name
                End If

            End Get
        End Property

        Public Overrides ReadOnly Property SapId As String
            Get
                ' The object's identity is the path text, which matches the SapObjectId attribute
                ' on Path.
                Return Me.Path.ToString
            End Get
        End Property

#End Region

#Region "Events"

        Public Event DataStorePropertyChanged As EventHandler(Of SapObjectPropertyChangedEventArgs) Implements IRoutableIO.DataStorePropertyChanged

        ''' <summary>
        ''' Called by the InternalAddress, Description and Name setters after they have released
        ''' m_ThreadLocker.
        ''' </summary>
        Protected Sub OnDataStorePropertyChanged(e As SapObjectPropertyChangedEventArgs)
            RaiseEvent DataStorePropertyChanged(Me, e)
        End Sub

#End Region

#Region "Constructors"
        Public Sub New()

            ' The lock must exist first because every accessor enters it, including those used by
            ' subclass constructors. Path starts as Nothing, which the Path and RouterLevel
            ' getters report as a new PathIO and an empty level.
            Me.m_ThreadLocker = New ReaderWriterLockSlim
            If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                Me.m_Alias = String.Empty
                Me.m_Description = String.Empty
                Me.m_Name = String.Empty
                Me.m_Path = Nothing
                Me.m_ShortID = String.Empty
                Me.m_RouterIOType = RouterTypes.Unknown
                Me.m_LastContact = Nothing
                Me.m_Address = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        Public Sub New(routerIOType As RouterTypes)
            ' Chains to the parameterless constructor so the lock exists before the router type is
            ' written.
            Me.New()
            If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                Me.m_RouterIOType = routerIOType
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

#End Region

#Region "Methods"

        Public Overridable Sub SetInitialProperties(ByVal properties As IList(Of String))
            Dim oPath As New PathIO

            With Me
                For Each sPropertyStatement In properties
                    ' Splits each statement at its first "=" only, so a value may itself contain
                    ' "="; statements without "=" are skipped. All double quotes are removed from
                    ' the value, and the pair goes through the overridable SetPropertyValueByName
                    ' so subclasses receive their own names. For example Description="a=b" sets
                    ' Description to a=b.
                    Dim oPropSet() As String = sPropertyStatement.Split(New Char() {"="c}, 2)
                    If (oPropSet.Count = 2) Then
                        Dim sPropName = oPropSet(0)
                        Dim sPropValue = oPropSet(1).Replace(Chr(34), String.Empty) 'replace quotes
                        Me.SetPropertyValueByName(sPropName, sPropValue)
                    End If
                Next
            End With

        End Sub

        Public Overridable Function GetLocalRoutingAddress() As String Implements IRoutableIO.GetLocalRoutingAddress
            ' The local routing address is the path's HostIOID.
            Return Me.Path.HostIOID
        End Function

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim bSuccess As Boolean = False
            ' The value is cleaned by LwcpMessageProperty.CleanString before any comparison, and
            ' each case writes only when the cleaned value differs, so the result names the
            ' property only after a real change.
            Dim sActual As String = SeltaVo.Pathfinder.Lwcp.LwcpMessageProperty.CleanString(value)

            Select Case True
                Case String.Equals(PropertyName, "LastContact", StringComparison.OrdinalIgnoreCase)
                    Dim oTime As DateTimeOffset
                    ' Time text that does not parse is ignored and reported as no change.
                    If (SapMessage.TryParseDateTime(sActual, True, False, oTime)) Then
                        If (Me.LastContact <> oTime) Then
                            Me.LastContact = oTime
                            bSuccess = True
                        End If
                    End If
                Case String.Equals(PropertyName, "InternalAddress", StringComparison.OrdinalIgnoreCase)
                    If (Me.InternalAddress <> sActual) Then
                        Me.InternalAddress = sActual
                        bSuccess = True
                    End If
                Case String.Equals(PropertyName, "Path", StringComparison.OrdinalIgnoreCase)
                    Dim sPath As PathIO = Nothing
                    ' The new path must parse and must differ by Object.Equals, which depends on
                    ' PathIO's own equality.
                    If (PathIO.TryParse(sActual, sPath)) Then
                        If (Not Object.Equals(Me.Path, sPath)) Then
                            Me.Path = sPath
                            bSuccess = True
                        End If
                    End If
                Case String.Equals(PropertyName, "Alias", StringComparison.OrdinalIgnoreCase)
                    If (Me.[Alias] <> sActual) Then
                        Me.[Alias] = sActual
                        bSuccess = True
                    End If
                Case String.Equals(PropertyName, "Description", StringComparison.OrdinalIgnoreCase)
                    If (Me.Description <> sActual) Then
                        Me.Description = sActual
                        bSuccess = True
                    End If
                Case String.Equals(PropertyName, "Name", StringComparison.OrdinalIgnoreCase)
                    If (Me.Name <> sActual) Then
                        Me.Name = sActual
                        bSuccess = True
                    End If
            End Select

            ' Unknown names and unchanged values give an empty list; unlike the getter, this
            ' method has no fallback to ClusterItemBase.
            Dim oOut As New List(Of String)
            If (bSuccess) Then
                oOut.Add(PropertyName)
            End If

            Return oOut
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim oReturn As Object = Nothing

            ' Matching is case-insensitive. Value-type members come back boxed and are never
            ' Nothing, so only a reference member holding Nothing or an unknown name reaches
            ' ClusterItemBase.
            Select Case True
                Case String.Equals(propertyName, "LastContact", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.LastContact
                Case String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.FriendlyName
                Case String.Equals(propertyName, "RouterIOType", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.RouterIOType
                Case String.Equals(propertyName, "RouterLevel", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.RouterLevel
                Case String.Equals(propertyName, "InternalAddress", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.InternalAddress
                Case String.Equals(propertyName, "Path", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.Path
                Case String.Equals(propertyName, "Alias", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.[Alias]
                Case String.Equals(propertyName, "Description", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.Description
                Case String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.Name
                Case String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.FriendlyName
                Case String.Equals(propertyName, "Direction", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.Direction
            End Select

            If (oReturn Is Nothing) Then
                oReturn = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return oReturn

        End Function

#End Region

    End Class
End Namespace
