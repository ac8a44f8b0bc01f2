' Models one router input or output as a SAP object whose identity and path fields sit behind a
' single reader-writer lock. Each setter compares and stores the value under the write lock, then
' raises RouterIoChanged only after releasing the lock, and only when the value really changed.
' Get/SetPropertyValueByName map the shared property-name strings onto those same properties, so
' text-driven updates raise the same events. The shared CreateIo factory picks a concrete subclass
' from an indication message, stamps its SapPath, then hands the message to the subclass's
' ProcessSapIoMessage. Sub-object add and remove events from the assigned routing device are
' forwarded to the inherited handlers.
Option Strict On
Option Explicit On

Imports System.Threading

Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.PCPConversion.SapDevices

Namespace Routers
''' <summary>
''' Interface for Io (input or Output) object.	Inputs and Outputs are used for cross references
''' </summary>
Public MustInherit Class BaseIO
    Inherits Sap2.SapObject
    Implements IIO

#Region " Structure "

    ''' <summary>
    ''' Guards every m_ field below; it is created in the parameterless constructor, and both other
    ''' constructors chain to that one first, so it exists before any property runs.
    ''' ReaderWriterLockSlim is non-recursive by default, so code holding the write lock must not
    ''' call a getter on the same thread.
    ''' </summary>
    Protected m_ThreadLocker As ReaderWriterLockSlim
    ''' <summary>
    ''' Milliseconds a getter waits for the read lock before it gives up and returns its default.
    ''' </summary>
    Protected m_ThreadLockerWaitTime As Integer = 1000
    Protected m_Id As Integer
    Protected m_Name As String
    Protected m_Description As String

    ''' <summary>
    ''' Reached through the SapPath property; CreateIo sets it to an Indi message built from the
    ''' creating message's object path.
    ''' </summary>
    Protected m_SapPath As SapMessageAsSapObject    ' SAP Path for this Io
    Protected m_Path As PathIO
    ''' <summary>
    ''' Location of this IO inside its routing device, kept separately from SapPath and compared the
    ''' same way, with SapMessage.IsEquivalentTo.
    ''' </summary>
    Protected m_SapDeviceIoPath As SapMessageAsSapObject    ' Path for to location in routing device of this IIO

    ''' <summary>
    ''' WithEvents means that assigning a device unhooks the previous device's
    ''' SubObjectAdded/SubObjectRemoved handlers and hooks the new one's, so only the current device
    ''' drives the handlers below.
    ''' </summary>
    Private WithEvents m_RoutingDevice As IPcpSapDevice

    ''' <summary>
    ''' These strings serve as case-insensitive keys in Get/SetPropertyValueByName and as the
    ''' property name carried in RouterIoChangedEventArgs; Shadows hides any same-named base member.
    ''' </summary>
    Public Shared Shadows sm_Id_PropertyName As String = "Id"
    Public Shared Shadows sm_Name_PropertyName As String = "Name"
    Public Shared Shadows sm_Description_PropertyName As String = "Description"
    Public Shared Shadows sm_SapPath_PropertyName As String = "SapPath"
    Public Shared Shadows sm_Path_PropertyName As String = "Path"
    Public Shared Shadows sm_SapDeviceIoPath_PropertyName As String = "SapDeviceIoPath"
    Public Shared Shadows sm_SapPathObjectPath_PropertyName As String = "SapPathObjectPath"

#End Region

#Region " IIO Properties "

    ''' <summary>
    ''' Unique Identifier for this Io
    ''' </summary>
    Public Property Id As Integer Implements IIO.Id
        Get
            ' Falls back to 0 only if the lock is not taken; with an infinite timeout the call
            ' waits instead.
            Dim rVal As Integer = 0

            If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                rVal = m_Id
                m_ThreadLocker.ExitReadLock()
            End If

            Return rVal
        End Get
        Set(value As Integer)
            Dim bChanged As Boolean = False
            If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                ' Id 5 set to 5 leaves bChanged False, so no event fires.
                If m_Id <> value Then
                    m_Id = value
                    bChanged = True
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            ' The event is raised outside the lock so handlers can read this object's properties;
            ' reading while the write lock is still held on the same thread would throw a
            ' recursion exception.
            If bChanged Then
                Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, sm_Id_PropertyName))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Name of Io, should be alphanumeric
    ''' </summary>
    Public Property Name As String Implements IIO.Name
        Get
            Dim rVal As String = String.Empty

            If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                rVal = m_Name
                m_ThreadLocker.ExitReadLock()
            End If

            Return rVal
        End Get
        Set(value As String)
            Dim bChanged As Boolean = False
            If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                ' VB string inequality treats Nothing and String.Empty as equal and is
                ' case-sensitive, so "" replacing Nothing is no change, but "Mic" replacing "mic"
                ' raises the event.
                If m_Name <> value Then
                    m_Name = value
                    bChanged = True
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            If bChanged Then
                Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, sm_Name_PropertyName))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Full Description of Io, may be more descriptive than Name
    ''' </summary>
    Public Property Description As String Implements IIO.Description
        Get
            Dim rVal As String = String.Empty

            If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                rVal = m_Description
                m_ThreadLocker.ExitReadLock()
            End If

            Return rVal
        End Get
        Set(value As String)
            Dim bChanged As Boolean = False
            If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                If m_Description <> value Then
                    m_Description = value
                    bChanged = True
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            If bChanged Then
                Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, sm_Description_PropertyName))
            End If
        End Set
    End Property

    ''' <summary>
    ''' SAP Object for Path
    ''' </summary>
    Public Property SapPath As SapMessageAsSapObject Implements IIO.SapPath
        Get
            ' The getter returns the stored instance itself, not a copy; changing its members
            ' bypasses the lock and raises no RouterIoChanged.
            Dim rVal As New SapMessageAsSapObject

            If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                rVal = m_SapPath
                m_ThreadLocker.ExitReadLock()
            End If

            Return rVal
        End Get
        Set(value As SapMessageAsSapObject)
            Dim bChanged As Boolean = False
            If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                ' Equivalence, not reference identity, decides the change, so an equivalent new
                ' instance is discarded and the old one stays stored.
                If Not SapMessage.IsEquivalentTo(m_SapPath, value) Then
                    m_SapPath = value
                    bChanged = True
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            If bChanged Then
                Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, sm_SapPath_PropertyName))
            End If
        End Set
    End Property

    Public ReadOnly Property SapPathObjectPath As String Implements IIO.SapPathObjectPath
        Get
            ' Reads through the SapPath getter, so it takes the read lock; no separate event
            ' reports this value, and it changes only when SapPath changes.
            Return SapPath.ObjectPath
        End Get
    End Property

    ''' <summary>
    ''' Path for SapPath
    ''' </summary>
    Public Property Path As PathIO Implements IIO.Path
        Get
            Dim rVal As New PathIO()

            If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                rVal = m_Path
                m_ThreadLocker.ExitReadLock()
            End If

            Return rVal
        End Get
        Set(value As PathIO)
            Dim bChanged As Boolean = False
            If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                ' Uses PathIO's own Equals; a new value equal to the stored one is ignored and no
                ' event is raised.
                If Not m_Path.Equals(value) Then
                    m_Path = value
                    bChanged = True
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            If bChanged Then
                Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, sm_Path_PropertyName))
            End If
        End Set
    End Property

    Public Property SapDeviceIoPath As SapMessageAsSapObject Implements IIO.SapDeviceIoPath
        Get
            Dim rVal As New SapMessageAsSapObject

            If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                rVal = m_SapDeviceIoPath
                m_ThreadLocker.ExitReadLock()
            End If

            Return rVal
        End Get
        Set(value As SapMessageAsSapObject)
            ' Object Path in Router for this IO
            Dim bChanged As Boolean = False
            ' Same compare-store-notify pattern as SapPath, keyed by
            ' sm_SapDeviceIoPath_PropertyName.
            If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                If Not SapMessage.IsEquivalentTo(m_SapDeviceIoPath, value) Then
                    m_SapDeviceIoPath = value
                    bChanged = True
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            If bChanged Then
                Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, sm_SapDeviceIoPath_PropertyName))
            End If
        End Set
    End Property

    ''' <summary>
    ''' 'Pointer in to base class of Routing Device of this Io
    ''' </summary>
    Public Property RoutingDevice As IPcpSapDevice Implements IIO.RoutingDevice
        Get
            Dim rVal As IPcpSapDevice = Nothing

            If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                rVal = m_RoutingDevice
                m_ThreadLocker.ExitReadLock()
            End If

            Return rVal
        End Get
        Set(value As IPcpSapDevice)
            ' Unlike the other setters it neither compares values nor raises RouterIoChanged; the
            ' WithEvents rewiring happens while the write lock is held.
            If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                m_RoutingDevice = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

#End Region

#Region "SAP Messaging"

    ''' <summary>
    ''' SAPId of this SapIObect
    ''' </summary>
    Public Overrides ReadOnly Property SapId As String
        Get
            ' The SAP id is the decimal text of Id, so Id 12 gives "12".
            Return Me.Id.ToString
        End Get
    End Property

    ' Abstract classes but usefull throughout
    '   ProcessSapIoMessage
    '   IsDestination
    '   IsSource

    Public MustOverride ReadOnly Property IsDestination As Boolean
    Public MustOverride ReadOnly Property IsSource As Boolean

    ''' <summary>
    ''' CreateIo calls this on a freshly built subclass only after it has set SapPath, so
    ''' implementations can rely on SapPath being populated.
    ''' </summary>
    Public MustOverride Sub ProcessSapIoMessage(ByVal message As Sap2.SapMessage) Implements Routers.IIO.ProcessSapIoMessage

#End Region

#Region "RouterIoChangedEventArgs As EventHandler"

    ''' <summary>
    ''' Raised after modification to any source property to assist in updating serialized data
    ''' </summary>
    Public Event RouterIoChanged As EventHandler(Of RouterIoChangedEventArgs) Implements IIO.RouterIoChanged

    ''' <summary>
    ''' Raise RouterIoChanged event
    ''' </summary>
    Protected Sub OnRouterIoChanged(e As RouterIoChangedEventArgs)
        ' Raising with no subscribers does nothing; callers invoke this only after releasing the
        ' lock.
        RaiseEvent RouterIoChanged(Me, e)
        Exit Sub
    End Sub

#End Region

#Region "Constructors and New"

    ''' <summary>
    ''' Constructor for IIO
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' The lock is created before anything else so the later write-locked blocks, and the
        ' chained constructors, have something to enter.
        m_ThreadLocker = New ReaderWriterLockSlim()
        ' Strings start empty and paths start as new objects, so getters do not return Nothing for
        ' them right after construction; RoutingDevice is the exception and stays Nothing until
        ' assigned.
        If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
            m_Id = 0
            m_Name = String.Empty
            m_Description = String.Empty
            m_SapPath = New SapMessageAsSapObject()
            m_Path = New PathIO()
            m_SapDeviceIoPath = New SapMessageAsSapObject()
            m_RoutingDevice = Nothing

            m_ThreadLocker.ExitWriteLock()
        End If

        Exit Sub
    End Sub

    ''' <summary>
    ''' Constructor for IIO
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal name As String)
        ' MyClass.New runs this class's parameterless constructor, which creates the lock and the
        ' defaults; id and name are then written straight to the fields, so construction raises no
        ' RouterIoChanged.
        MyClass.New()

        If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
            m_Id = id
            m_Name = name
            ' With no description given, Description starts out equal to name.
            m_Description = name
            m_ThreadLocker.ExitWriteLock()
        End If

        Exit Sub
    End Sub
    ''' <summary>
    ''' Constructor for IIO
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal description As String)
        ' Same chaining as the two-argument constructor, with an explicit description.
        MyClass.New()

        If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
            m_Id = id
            m_Name = name
            m_Description = description
            m_ThreadLocker.ExitWriteLock()
        End If

        Exit Sub
    End Sub

#End Region

#Region "RoutingDevice SubObject Events"

    ''' <summary>
    ''' Forwards the routing device's add notification to the inherited handler, passing False as
    ''' its third argument.
    ''' </summary>
    Private Sub m_RoutingDevice_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_RoutingDevice.SubObjectAdded
        _SubObjectAdded(sender, e, False)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Mirror of the add handler for removals, also passing False.
    ''' </summary>
    Private Sub m_RoutingDevice_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_RoutingDevice.SubObjectRemoved
        _SubObjectRemoved(sender, e, False)
        Exit Sub
    End Sub

#End Region

#Region "Interface Specific Methods"

    ''' <summary>
    ''' Create an IIO Object based on an Indication Message
    ''' </summary>
    Public Shared Function CreateIo(ByVal message As Sap2.SapMessage) As IIO
        ' Returns Nothing unless all three checks pass: the message has a "Path" property, the
        ' last object-path segment parses with a non-null Id, and its name matches a known case.
        Dim rVal As IIO = Nothing
        Dim ofn As LwcpMessageObjectFullName

        ' This lets us ensure we deal only with section 4.1.1 and 4.1.2 Ios (source and destination)
        ' If message contains ANY Path reference, then it was created before creating Io.
        ' To create, a message MUST contain the IO Id to set Path Index
        If message.GetPropertyList.ContainsKey("Path") Then
            ' We can create this Io
            Dim ObjectPath As IList(Of String) = message.GetEnumeratedObjectPath(True)
            ' Last throws on an empty sequence, so the enumerated object path must have at least
            ' one segment.
            ofn = LwcpMessageObjectFullName.Parse(ObjectPath.Last)

            If ofn.Id IsNot Nothing Then
                ' Path[0] contains sections of the Id This must be Path[1..] Id
                Select Case ofn.Name.ToLower
                    Case "axiaaudiosource", "axiaaudiobackfeedsource"
                        rVal = New Livewire.IOs.LivewireAudioSource
                    Case "axiaaudiodestination"
                        rVal = New Livewire.IOs.LivewireAudioDestination

                    Case "axiagpiosource" ' Note this is also GpoSource device name
                        rVal = New Livewire.IOs.LivewireGpioSource

                    Case "axiagpiodestination"
                        rVal = New Livewire.IOs.LivewireGpioDestination

                    Case "virtualsource"
                        rVal = New Virtual.IOs.VirtualSource

                    Case "virtualdestination"
                        rVal = New Virtual.IOs.VirtualDestination

                    Case "aes67source"
                        rVal = New Routers.Livewire.IOs.Aes67Source

                    Case Else
                        ' Nothing built

                End Select

                If rVal IsNot Nothing Then

                    ' Need to update SapPath Property
                    rVal.SapPath = New SapMessageAsSapObject(Sap2.SapMessage.Operations.Indi, message.ObjectPath, Nothing, Nothing)

                    rVal.ProcessSapIoMessage(message)
                End If
            End If
        End If

        Return rVal
    End Function

#End Region

#Region "SAP Message Sub-Object Pointers"

    ''' <summary>
    ''' The routing device, when one is set, comes first, followed by whatever the base class
    ''' reports; with no device the list holds only the base entries.
    ''' </summary>
    Public Overrides Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean, ByVal includeMounts As Boolean) As System.Collections.Generic.List(Of ISapObject)
        Dim rVal As New List(Of ISapObject)

        If Me.RoutingDevice IsNot Nothing Then
            rVal.Add(Me.RoutingDevice)
        End If

        rVal.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))

        Return rVal
    End Function

#End Region

#Region "ISapObject Property methods"

    ''' <summary>
    ''' Update specified property value
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
        ' Returns a list holding PropertyName, in the caller's casing, when a value actually
        ' changed, and an empty list otherwise, including for unrecognised names, which are not
        ' passed to the base.
        Dim rVal As New List(Of String)
        Dim bChanged As Boolean = False
        ' Every branch works on the cleaned text, not the raw value.
        Dim strValue As String = LwcpMessageProperty.CleanString(value)

        If String.Equals(PropertyName, sm_Id_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            Dim tmpId As Integer
            ' Unparseable text leaves Id alone: "12" sets 12, "abc" changes nothing.
            If Integer.TryParse(strValue, tmpId) Then
                If Me.Id <> tmpId Then
                    Me.Id = tmpId
                    bChanged = True
                End If
            End If
        ElseIf String.Equals(PropertyName, sm_Name_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            If Me.Name <> strValue Then
                Me.Name = strValue
                bChanged = True
            End If
        ElseIf String.Equals(PropertyName, sm_Description_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            If Me.Description <> strValue Then
                Me.Description = strValue
                bChanged = True
            End If
        ElseIf String.Equals(PropertyName, sm_SapPath_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            Dim tmp As SapMessageAsSapObject = Nothing
            ' CrLf is appended to complete the message text before parsing; if parsing yields
            ' Nothing, the current SapPath is kept.
            tmp = Sap2.SapMessageAsSapObject.Parse(strValue + ControlChars.CrLf)
            If tmp IsNot Nothing Then
                If Not Sap2.SapMessage.IsEquivalentTo(Me.SapPath, tmp) Then
                    Me.SapPath = tmp
                    bChanged = True
                End If
            End If
        ElseIf String.Equals(PropertyName, sm_Path_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            Dim tmp As PathIO = Nothing
            ' If TryParse fails, Path is left unchanged and nothing is reported.
            If PathIO.TryParse(strValue, tmp) Then
                ' This check decides whether the name is reported back, and the setter repeats its
                ' own comparison to decide whether the event fires.
                If Not Object.Equals(Me.Path, tmp) Then
                    Me.Path = tmp
                    bChanged = True
                End If
            End If
        ElseIf String.Equals(PropertyName, sm_SapDeviceIoPath_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            Dim tmp As SapMessageAsSapObject = Nothing
            tmp = Sap2.SapMessageAsSapObject.Parse(strValue + ControlChars.CrLf)
            If tmp IsNot Nothing Then
                If Not Sap2.SapMessage.IsEquivalentTo(Me.SapDeviceIoPath, tmp) Then
                    Me.SapDeviceIoPath = tmp
                    bChanged = True
                End If
            End If
        End If

        If bChanged Then
            rVal.Add(PropertyName)
        End If

        Return rVal
    End Function

#End Region

#Region "ISapObject Property methods"

    ''' <summary>
    ''' Get property value
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        ' Falls back to the base lookup whenever the match here yields Nothing, for an unknown
        ' name and also for "RoutingDevice" while no device is set.
        Dim rVal As Object = Nothing

        If String.Equals(propertyName, sm_Id_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            rVal = Me.Id
        ElseIf String.Equals(propertyName, sm_Name_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            rVal = Me.Name
        ElseIf String.Equals(propertyName, sm_Description_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            rVal = Me.Description
        ElseIf String.Equals(propertyName, sm_SapPath_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            rVal = Me.SapPath
        ElseIf String.Equals(propertyName, sm_Path_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            rVal = Me.Path
        ElseIf String.Equals(propertyName, sm_SapDeviceIoPath_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            rVal = Me.SapDeviceIoPath
        ElseIf String.Equals(propertyName, "RoutingDevice", StringComparison.OrdinalIgnoreCase) Then
            rVal = Me.RoutingDevice
        ElseIf String.Equals(propertyName, sm_SapPathObjectPath_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            rVal = Me.SapPathObjectPath
        ElseIf String.Equals(propertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            rVal = Me.FriendlyName
        End If

        ' Id returns a boxed Integer, so an Id lookup never reaches the base fallback.
        If rVal Is Nothing Then
            rVal = MyBase.GetBasePropertyValueByName(propertyName)
        End If

        Return rVal
    End Function

#End Region

End Class
End Namespace
