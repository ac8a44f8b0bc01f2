' Holds the full state of one device as a tree of LWRP elements and applies incoming LWRP commands
' to it. It exposes single elements and indexed element lists behind a shared reader/writer lock.
' ExecuteUpdate finds the target element through FindOrCreateObject, creating and customizing list
' items on first sight, then applies the command's attributes and adds any new item to its list.
' The root relays its children's sub-object and device-name events, and wires GPIO items to the
' Cfg GPO names. It also renders itself as text in two layouts: ToString and a sectioned config
' file.
Imports System.Reflection
Imports System.Threading
Imports NLog
Imports Newtonsoft.Json
Imports SeltaVo.Collections
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Lwrp.Elements
Imports SeltaVo.Pathfinder.Lwrp.Elements.SubElements
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp
    <SapObject()>
    Partial Public Class LwrpRoot
        Inherits SapObject
        Implements ILwrpRoot



#Region "Class members"
        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below follow whatever object the field
        ''' currently holds; assigning a new value through a setter moves those subscriptions to the
        ''' new object.
        ''' </summary>
        Private WithEvents m_Gpi As LwrpIndexedElementList(Of Lwrp.Elements.Gpi)
        Private WithEvents m_Gpo As LwrpIndexedElementList(Of Lwrp.Elements.Gpo)
        Private WithEvents m_Cfg As Lwrp.Elements.Cfg
        Private WithEvents m_Icom As Lwrp.Elements.Icom
        Private WithEvents m_Ip As Lwrp.Elements.Ip
        Private WithEvents m_Set As Lwrp.Elements.Set
        Private WithEvents m_Src As LwrpIndexedElementList(Of Lwrp.Elements.Src)
        Private WithEvents m_Dst As LwrpIndexedElementList(Of Lwrp.Elements.Dst)
        Private WithEvents m_Mix As LwrpIndexedElementList(Of Lwrp.Elements.Mix)
        Private WithEvents m_Inp As LwrpIndexedElementList(Of Lwrp.Elements.Inp)
        Private WithEvents m_Ver As Lwrp.Elements.Ver
        Private WithEvents m_Levels As Lwrp.Elements.Lvl
        ''' <summary>
        ''' Guards every field: getters take the read lock and setters take the write lock. It is
        ''' created first in the constructor, so it must exist before any property is touched.
        ''' </summary>
        Private m_ThreadLocker As ReaderWriterLockSlim


        ''' <summary>
        ''' Starts as an empty string, and only SetPropertyValueByName or the Passwd setter change
        ''' it.
        ''' </summary>
        Private m_Passwd As String


        ''' <summary>
        ''' Shared by all instances and named after the full type name; ToString(target) uses it to
        ''' record errors.
        ''' </summary>
        Private Shared m_Logger As Logger = LogManager.GetLogger(GetType(LwrpRoot).FullName)

        ''' <summary>
        ''' Holds a double quote, a space and a tab, the characters to strip from raw values.
        ''' </summary>
        Public Shared CleanTrimChars As Char() = {""""c, " "c, ControlChars.Tab}

#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Same locked pattern as every single-element property here: the getter copies the field
        ''' under the read lock, and the setter swaps it under the write lock.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObject()>
        Public Property [Set] As Lwrp.Elements.Set Implements ILwrpRoot.[Set]
            Get
                Dim result As Lwrp.Elements.Set = Nothing

                ' A timeout of -1 waits without limit, so the branch runs once the lock is held.
                ' Only the reference is copied; the caller then uses the element outside the lock.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Set
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
            Set(ByVal value As Lwrp.Elements.Set)
                ' Replacing the element here also rehooks its SubObjectAdded and SubObjectRemoved
                ' events to this root, through WithEvents.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Set = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Set || Ver || Screen info
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObject()>
        Public Property Ver As Lwrp.Elements.Ver Implements ILwrpRoot.Ver
            Get
                Dim result As Lwrp.Elements.Ver = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Ver
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
            Set(ByVal value As Lwrp.Elements.Ver)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Ver = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The IpAddress of this element is also what RootId returns as the root's identity.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObject()>
        Public Property Ip As Lwrp.Elements.Ip Implements ILwrpRoot.Ip
            Get
                Dim result As Lwrp.Elements.Ip = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Ip
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
            Set(ByVal value As Lwrp.Elements.Ip)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Ip = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' SRC || 11 hsdi:Game:1             !
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObjectList(GetType(Elements.Src))>
        Public ReadOnly Property Src As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Src) Implements ILwrpRoot.Src
            Get
                ' The list instance is only assigned in the constructor, so callers always get the
                ' same list and change its contents rather than replace it.
                Dim result As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Src) = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Src
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
        End Property

        ''' <summary>
        ''' DST || 2 hsdi:Game:2             !
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObjectList(GetType(Elements.Dst))>
        Public ReadOnly Property Dst As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Dst) Implements ILwrpRoot.Dst
            Get
                Dim result As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Dst) = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Dst
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
        End Property

        ''' <summary>
        ''' INP || 1 1 s589:6
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObjectList(GetType(Elements.Inp))>
        Public ReadOnly Property Inp As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Inp) Implements ILwrpRoot.Inp
            Get
                Dim result As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Inp) = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Inp
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
        End Property

        ''' <summary>
        ''' MIX || 11 1 1 s43:10             !
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObjectList(GetType(Elements.Mix))>
        Public ReadOnly Property Mix As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Mix) Implements ILwrpRoot.Mix
            Get
                Dim result As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Mix) = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Mix
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Unlike Set, Ver and Ip it carries no SapSubObject attribute, but GetSapSubObjects still
        ''' adds it explicitly.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property Icom As Lwrp.Elements.Icom Implements ILwrpRoot.Icom
            Get
                Dim result As Lwrp.Elements.Icom = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Icom
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
            Set(ByVal value As Lwrp.Elements.Icom)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Icom = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' GPO || 12 nm:Primary-GPIO-12         ! fh dname
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObjectList(GetType(Elements.Gpo))>
        Public ReadOnly Property Gpo As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Gpo) Implements ILwrpRoot.Gpo
            Get
                Dim result As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Gpo) = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Gpo
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
        End Property

        ''' <summary>
        ''' GPI || 27 nm:Camera-Chaff-14        ! 0
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObjectList(GetType(Elements.Gpi))>
        Public ReadOnly Property Gpi As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Gpi) Implements ILwrpRoot.Gpi
            Get
                Dim result As Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Gpi) = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Gpi
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObject()>
        Public Property Cfg As Lwrp.Elements.Cfg Implements ILwrpRoot.Cfg
            Get
                Dim result As Lwrp.Elements.Cfg = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Cfg
                    m_ThreadLocker.ExitReadLock()
                End If

                Return result
            End Get
            Set(ByVal value As Lwrp.Elements.Cfg)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Cfg = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property


        ''' <summary>
        ''' The getter falls back to String.Empty. ToConfigString writes this value as the body of
        ''' the [passwd] section.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property Passwd As String Implements ILwrpRoot.Passwd
            Get
                Dim result As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Passwd
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Passwd = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Name lookups in GetPropertyValueByName and SetPropertyValueByName use the key "Lvl" for
        ''' this property, not "Levels".
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapSubObject()>
        Public Property Levels As Lwrp.Elements.Lvl Implements ILwrpRoot.Levels
            Get
                Dim result As Lwrp.Elements.Lvl = Nothing
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Levels
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
            Set(ByVal value As Lwrp.Elements.Lvl)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Levels = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set

        End Property

        ''' <summary>
        ''' Identifies the root by the Ip element's IpAddress, read under the shared lock.
        ''' </summary>
        Public ReadOnly Property RootId As String
            Get
                Dim result As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_Ip.IpAddress
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
        End Property


        ''' <summary>
        ''' Raised with EventArgs.Empty, so listeners must read the new name from Ver.DeviceName
        ''' instead of from the event arguments.
        ''' </summary>
        Public Event _devNewDeviceName As EventHandler Implements ILwrpRoot._devNewDeviceName
        Private Sub On_devNewDeviceName(newDeviceName As String)

            RaiseEvent _devNewDeviceName(Me, EventArgs.Empty)

        End Sub


#Region "Constructor/Destructor"
        ''' <summary>
        ''' Every element and list is created under the write lock, so a reader on another thread
        ''' cannot see a half-built root.
        ''' </summary>
        Public Sub New()
            m_ThreadLocker = New ReaderWriterLockSlim()

            If m_ThreadLocker.TryEnterWriteLock(-1) Then

                m_Set = New Lwrp.Elements.Set()
                m_Ver = New Lwrp.Elements.Ver()
                m_Ip = New Lwrp.Elements.Ip()
                m_Src = New Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Src)()
                m_Dst = New Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Dst)()
                m_Inp = New Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Inp)()
                m_Mix = New Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Mix)()
                m_Icom = New Lwrp.Elements.Icom()
                m_Gpo = New Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Gpo)()
                m_Cfg = New Lwrp.Elements.Cfg()
                m_Gpi = New Lwrp.Elements.LwrpIndexedElementList(Of Lwrp.Elements.Gpi)()
                m_Levels = New Lwrp.Elements.Lvl()
                ' Starting with an empty string keeps comparisons in SetPropertyValueByName and
                ' string concatenation in ToConfigString away from Nothing.
                m_Passwd = ""

                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub


#End Region


        ''' <summary>
        ''' Delegates to the shared ToString(target), which holds the write lock while it builds the
        ''' text.
        ''' </summary>
        Public Overrides Function ToString() As String

            Return ToString(Me)

        End Function


        ''' <summary>
        ''' Adds the six indexed lists to the base dictionary under their property names.
        ''' Dictionary.Add throws on a duplicate key, so the base result must not already contain
        ''' these names.
        ''' </summary>
        Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, IEnumerable)

            Dim returnVal = MyBase.GetSapSubObjectLists()
            returnVal.Add("Src", Me.Src)
            returnVal.Add("Dst", Me.Dst)
            returnVal.Add("Gpi", Me.Gpi)
            returnVal.Add("Gpo", Me.Gpo)
            returnVal.Add("Inp", Me.Inp)
            returnVal.Add("Mix", Me.Mix)

            Return returnVal

        End Function

        ''' <summary>
        ''' Returns the six single elements first, then whatever the base class reports; the two
        ''' flags are passed only to the base call.
        ''' </summary>
        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
            Dim returnVal As New List(Of ISapObject)
            returnVal.Add(Me.Set)
            returnVal.Add(Me.Ver)
            returnVal.Add(Me.Ip)
            returnVal.Add(Me.Cfg)
            returnVal.Add(Me.Levels)
            returnVal.Add(Me.Icom)
            returnVal.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
            Return returnVal
        End Function

        ''' <summary>
        ''' Applies one parsed command and returns one change record per property that actually
        ''' changed. A null command, or one whose target cannot be found or created, yields an empty
        ''' list.
        ''' </summary>
        Public Function ExecuteUpdate(update As LwrpCommand) As IList(Of SapObjectPropertyChangedEventArgs) Implements ILwrpRoot.ExecuteUpdate
            Dim changes As New List(Of SapObjectPropertyChangedEventArgs)
            Dim changedObject As ISapObject
            Dim changedElement As ILwrpElement
            Dim lwrpCommandProcessor As ILwrpCustomCommandProcessor
            Dim newItemForList As ILwrpIndexedElementList = Nothing
            Dim propertyName As String
            If update IsNot Nothing Then

                ' May create a new list item; in that case newItemForList comes back set to the
                ' list that should receive it.
                changedObject = FindOrCreateObject(update, newItemForList)
                If changedObject IsNot Nothing Then
                    changedElement = TryCast(changedObject, ILwrpElement)
                    If changedElement IsNot Nothing Then
                        lwrpCommandProcessor = TryCast(changedElement, ILwrpCustomCommandProcessor)
                        ' An element that processes commands itself handles the whole command, and
                        ' its result replaces the change list. The attribute mapping below is then
                        ' skipped.
                        If lwrpCommandProcessor IsNot Nothing Then
                            changes = lwrpCommandProcessor.ProcessCommand(update)
                        Else
                            ' Each wire attribute key is translated to a property name through the
                            ' element's lookup. Keys with no entry are ignored, and a change is
                            ' recorded only when the setter reports at least one changed property.
                            For Each attributeKVP In update.Attributes
                                propertyName = String.Empty
                                If changedElement.AttributeToPropertyNameLookup.TryGetValue(attributeKVP.Key, propertyName) AndAlso changedObject.SetPropertyValueByName(propertyName, attributeKVP.Value).Count > 0 Then
                                    changes.Add(New SapObjectPropertyChangedEventArgs(changedObject, propertyName, Nothing))
                                End If
                            Next
                            ' The modifier key is used directly as a property name, without the
                            ' attribute lookup, and a blank key is skipped.
                            If Not String.IsNullOrWhiteSpace(update.Modifier.Key) Then
                                If changedObject.SetPropertyValueByName(update.Modifier.Key, update.Modifier.Value).Count > 0 Then
                                    changes.Add(New SapObjectPropertyChangedEventArgs(changedObject, update.Modifier.Key, Nothing))
                                End If
                            End If
                        End If

                    End If
                    ' The new item joins its list only after its properties are set, so the list
                    ' receives an already populated element. This also happens for objects that
                    ' are not ILwrpElement.
                    If newItemForList IsNot Nothing Then
                        newItemForList.TryAdd(changedObject, Nothing)
                    End If
                End If
            End If

            Return changes
        End Function


        ''' <summary>
        ''' Maps the command name to either a single element or a list to search. Names handled by
        ''' an empty Case, such as Add, Del, Ich, Mtr, Och and Stat, find nothing, so the function
        ''' returns Nothing for them.
        ''' </summary>
        Public Function FindOrCreateObject(command As LwrpCommand, ByRef newItemForList As ILwrpIndexedElementList) As ISapObject
            Dim searchList As ILwrpIndexedElementList = Nothing
            Dim returnVal As ISapObject = Nothing
            Dim foundObject As Object = Nothing

            Select Case command.Command
                Case LwrpRoot.ElementNames.Add
                Case LwrpRoot.ElementNames.AddGpi
                Case LwrpRoot.ElementNames.AddGpo
                Case LwrpRoot.ElementNames.Cfg
                    foundObject = Me.Cfg
                    ' A Cfg command with subcommands targets an entry of Cfg's own GPO list, keyed
                    ' by the command identifier, rather than Cfg itself. The list search below
                    ' then overwrites foundObject.
                    If command.SubCommands.Count > 0 Then
                        searchList = Me.Cfg.Gpo
                    End If
                Case LwrpRoot.ElementNames.Del
                Case LwrpRoot.ElementNames.Dst
                    searchList = Me.Dst
                Case LwrpRoot.ElementNames.Gpi
                    searchList = Me.Gpi
                Case LwrpRoot.ElementNames.Gpo
                    searchList = Me.Gpo
                Case LwrpRoot.ElementNames.Ich
                Case LwrpRoot.ElementNames.Icom
                    foundObject = Me.Icom
                Case LwrpRoot.ElementNames.Ip
                    foundObject = Me.Ip
                Case LwrpRoot.ElementNames.Lvl
                    foundObject = Me.Levels
                Case LwrpRoot.ElementNames.Mtr
                Case LwrpRoot.ElementNames.Och
                Case LwrpRoot.ElementNames.Src
                    searchList = Me.Src
                Case LwrpRoot.ElementNames.Stat
                Case LwrpRoot.ElementNames.Ver
                    foundObject = Me.Ver
                Case LwrpRoot.ElementNames.Inp
                    searchList = Me.Inp
                Case LwrpRoot.ElementNames.Mix
                    searchList = Me.Mix
            End Select


            ' For list commands the identifier picks the item; for example, a Dst command with
            ' identifier "2" returns the existing Dst item "2", or a newly created one if the list
            ' has none.
            If searchList IsNot Nothing Then
                foundObject = LwrpRoot.FindIndexedElement(searchList, command.Identifier)

                If foundObject Is Nothing Then
                    ' The current Ver.DeviceName is passed as the device type used to customize
                    ' the new item, so it depends on Ver having been filled in earlier.
                    foundObject = LwrpRoot.CreateIndexedElement(searchList, command.Identifier, Me.Ver.DeviceName)
                    If foundObject IsNot Nothing Then
                        newItemForList = searchList
                    End If
                End If
            End If


            ' A found value that is not an ISapObject also yields Nothing.
            If foundObject IsNot Nothing Then
                returnVal = TryCast(foundObject, ISapObject)
            End If
            Return returnVal
        End Function

        ''' <summary>
        ''' Event handler for when a new device name is announced
        ''' </summary>
        Private Sub LwrpRoot__devNewDeviceName(sender As Object, e As EventArgs) Handles m_Ver._devNewDeviceName
            ' Passes on the Ver element's device-name change as this root's own event.
            On_devNewDeviceName(m_Ver.DeviceName)
        End Sub

        ''' <summary>
        ''' Handles both the GPI and GPO lists. Added GPIO items are subscribed to NeedGpioName and
        ''' deleted ones are unsubscribed, so only items currently in a list are served names. Other
        ''' change types and non-Gpio items are ignored.
        ''' </summary>
        Private Sub m_Gpi_CollectionChanged(sender As Object, e As Collections.ISACollectionChangedEventArgs) Handles m_Gpi.CollectionChanged, m_Gpo.CollectionChanged
            If e.ChangedItem IsNot Nothing Then
                Dim gpInput As Elements.Gpio = TryCast(e.ChangedItem, Elements.Gpio)
                If gpInput IsNot Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        AddHandler gpInput.NeedGpioName, AddressOf m_Gpios_NeedGpioName
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        RemoveHandler gpInput.NeedGpioName, AddressOf m_Gpios_NeedGpioName
                    End If
                End If
            End If

        End Sub


        ''' <summary>
        ''' Every child element and list sends its sub-object events here, and they are passed on
        ''' unchanged, with the original sender, to the inherited _SubObjectAdded.
        ''' </summary>
        Private Sub m_Cfg_SubObjectAdded(sender As Object, e As Sap2.SubObjectAddRemoveEventArgs) Handles m_Gpi.SubObjectAdded, m_Gpo.SubObjectAdded, m_Cfg.SubObjectAdded, m_Icom.SubObjectAdded, m_Ip.SubObjectAdded, m_Set.SubObjectAdded, m_Src.SubObjectAdded, m_Dst.SubObjectAdded, m_Mix.SubObjectAdded, m_Inp.SubObjectAdded, m_Ver.SubObjectAdded, m_Levels.SubObjectAdded
            _SubObjectAdded(sender, e)
        End Sub

        ''' <summary>
        ''' Mirror of the added handler for removals from any child element or list.
        ''' </summary>
        Private Sub m_Cfg_SubObjectRemoved(sender As Object, e As Sap2.SubObjectAddRemoveEventArgs) Handles m_Gpi.SubObjectRemoved, m_Gpo.SubObjectRemoved, m_Cfg.SubObjectRemoved, m_Icom.SubObjectRemoved, m_Ip.SubObjectRemoved, m_Set.SubObjectRemoved, m_Src.SubObjectRemoved, m_Dst.SubObjectRemoved, m_Mix.SubObjectRemoved, m_Inp.SubObjectRemoved, m_Ver.SubObjectRemoved, m_Levels.SubObjectRemoved
            _SubObjectRemoved(sender, e)
        End Sub

        ''' <summary>
        ''' Builds a display name for a GPI or GPO item from the Cfg GPO entry with the same PortId.
        ''' If there is no such entry, e.ReturnName is left untouched.
        ''' </summary>
        Private Sub m_Gpios_NeedGpioName(sender As Object, e As Elements.NeedGpioNameEventArgs)
            Dim senderGpio = TryCast(sender, Elements.Gpio)

            If senderGpio IsNot Nothing AndAlso e IsNot Nothing Then

                Dim foundGpoObject As Object = FindIndexedElement(Me.Cfg.Gpo, senderGpio.PortId)
                If foundGpoObject IsNot Nothing Then
                    Dim foundGpo = TryCast(foundGpoObject, Elements.SubElements.Cfg.Gpo)
                    If foundGpo IsNot Nothing Then
                        ' A name that is empty after trimming falls back to the port id. For
                        ' example, PortId "3" with a blank configured name gives "3 GPI" for a Gpi
                        ' sender.
                        Dim name = foundGpo.Name.Trim()
                        If name.IsNullOrEmpty() Then
                            name = senderGpio.PortId
                        End If
                        ' Gpi is tested before Gpo. A Gpio that is neither gets the bare name with
                        ' no suffix.
                        Dim senderGpi = TryCast(sender, Elements.Gpi)
                        If senderGpi IsNot Nothing Then
                            e.ReturnName = name & " GPI"
                        Else
                            Dim senderGpo = TryCast(sender, Elements.Gpo)
                            If senderGpo IsNot Nothing Then
                                e.ReturnName = name & " GPO"
                            Else
                                e.ReturnName = name
                            End If
                        End If

                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Resolves an element of parentElement by its wire name using reflection. It walks the
        ''' properties of the parent type's nested ElementNames type, and for the one whose value
        ''' equals elementName ignoring case, returns the parent property with the same property
        ''' name. Returns Nothing if parentElement is Nothing or nothing matches.
        ''' </summary>
        Private Shared Function FindElement(parentElement As Object, elementName As String) As Object
            Dim returnElement As Object = Nothing

            Dim propertyValue As Object = Nothing

            Dim propertyValueString As String = Nothing

            Dim foundProperty As PropertyInfo = Nothing

            Dim foundValue As Object = Nothing


            If parentElement IsNot Nothing Then
                'using reflection, loop thru all of the properties of the nested ElementNames class of parentElement and find one 
                'with the value elementName

                Dim elementsNames As Type = parentElement.GetType().GetNestedType("ElementNames")

                ' A parent type without a nested ElementNames type yields Nothing.
                If elementsNames IsNot Nothing Then
                    Dim namePropertyInfoArray = elementsNames.GetProperties()
                    For Each namePropertyInfo In namePropertyInfoArray
                        propertyValue = Nothing
                        propertyValueString = Nothing
                        foundProperty = Nothing
                        foundValue = Nothing
                        Dim validData As Boolean = namePropertyInfo IsNot Nothing


                        If validData Then
                            ' The PropertyInfo itself is passed as the target, so this reads a
                            ' value only for Shared properties, whose target is ignored.
                            propertyValue = namePropertyInfo.GetValue(namePropertyInfo, Nothing)
                            validData = validData And propertyValue IsNot Nothing
                        End If
                        If validData Then
                            propertyValueString = propertyValue.ToString()
                            validData = validData And Not String.IsNullOrEmpty(propertyValueString)
                        End If

                        ' For example, a name property Dst whose value matches elementName leads
                        ' to reading the parent's own property named Dst; the first non-Nothing
                        ' value found ends the loop.
                        If validData AndAlso elementName.Equals(propertyValueString, StringComparison.OrdinalIgnoreCase) Then
                            foundProperty = parentElement.GetType().GetProperty(namePropertyInfo.Name)
                            validData = validData And foundProperty IsNot Nothing

                            If validData Then
                                foundValue = foundProperty.GetValue(parentElement, Nothing)

                                validData = validData And foundValue IsNot Nothing
                            End If

                            If validData Then
                                returnElement = foundValue
                                Exit For
                            End If
                        End If
                    Next
                End If

            End If

            Return returnElement

        End Function

        ''' <summary>
        ''' Looks up an item by identifier in anything that implements ILwrpIndexedElementList; any
        ''' other object gives Nothing.
        ''' </summary>
        Private Shared Function FindIndexedElement(elementList As Object, identifier As String) As Object
            Dim returnVal As Object = Nothing

            Dim indexedElements As ILwrpIndexedElementList

            indexedElements = TryCast(elementList, ILwrpIndexedElementList)

            If indexedElements IsNot Nothing Then
                returnVal = indexedElements.GetItem(identifier)
            End If
            Return returnVal
        End Function

        ''' <summary>
        ''' Asks the list to create an item for the identifier. If the item supports
        ''' ICustomizeByDeviceType, it is tailored to deviceType before being returned. A non-list
        ''' argument gives Nothing.
        ''' </summary>
        Private Shared Function CreateIndexedElement(elementList As Object, identifier As String, deviceType As String) As Object
            Dim returnVal As Object = Nothing
            Dim customizableDictionary As ICustomizeByDeviceType

            Dim indexedElements As ILwrpIndexedElementList

            indexedElements = TryCast(elementList, ILwrpIndexedElementList)

            If indexedElements IsNot Nothing Then
                returnVal = indexedElements.CreateItem(identifier)

                customizableDictionary = TryCast(returnVal, ICustomizeByDeviceType)
                If customizableDictionary IsNot Nothing Then
                    customizableDictionary.Customize(deviceType)
                End If
            End If
            Return returnVal
        End Function

        ''' <summary>
        ''' Writes three sections in order: [lwcap.conf] with Ver values, [lwr.conf] with the Set,
        ''' Src and Dst text, and [passwd] with the raw password. It reads the fields directly,
        ''' without taking the lock.
        ''' </summary>
        Public Shared Function ToConfigString(source As LwrpRoot) As String
            Dim returnString As String = ""
            Dim propertyValue As Object
            Dim propertyValueString As String
            returnString &= "[lwcap.conf]" & vbCrLf

            Dim foundProperty As PropertyInfo


            Dim foundValue As Object

            ' Writes one key=value line per Ver attribute name, except the LWRP version and system
            ' version names. The value comes from a public property of source.Ver named like the
            ' attribute-name property. A missing property, or a value that is Nothing or empty,
            ' produces no line.
            For Each namePropertyInfo In GetType(Lwrp.Elements.Ver.AttributeNames).GetProperties
                If namePropertyInfo IsNot Nothing Then
                    propertyValue = namePropertyInfo.GetValue(namePropertyInfo, Nothing)

                    If propertyValue IsNot Nothing Then
                        propertyValueString = propertyValue.ToString()

                        If propertyValueString <> Lwrp.Elements.Ver.AttributeNames.LwrpVersion AndAlso propertyValueString <> Lwrp.Elements.Ver.AttributeNames.SystemVersion Then
                            foundProperty = source.m_Ver.GetType().GetProperty(namePropertyInfo.Name)
                            If foundProperty IsNot Nothing Then
                                foundValue = foundProperty.GetValue(source.m_Ver, Nothing)

                                If foundValue IsNot Nothing Then
                                    Dim foundValueString = foundValue.ToString()
                                    If Not String.IsNullOrEmpty(foundValueString) Then
                                        ' The device name attribute is written under the key
                                        ' "device" rather than its attribute name; every other
                                        ' line uses the attribute-name value as its key.
                                        If propertyValueString = Lwrp.Elements.Ver.AttributeNames.DeviceName Then
                                            returnString &= String.Format("device={0}", foundValueString)
                                        Else
                                            returnString &= String.Format("{0}={1}", namePropertyInfo.GetValue(namePropertyInfo, Nothing), foundValueString)
                                        End If
                                        returnString &= vbCrLf
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Next

            ' Only Set, Src and Dst go into this section, each followed by a line break. Ip, Icom,
            ' the GPIO lists, Cfg, Levels, Inp and Mix are left out.
            returnString &= "[lwr.conf]" & vbCrLf

            returnString &= source.m_Set.ToString()
            returnString &= vbCrLf
            returnString &= source.m_Src.ToString()
            returnString &= vbCrLf
            returnString &= source.m_Dst.ToString()
            returnString &= vbCrLf
            ' The password section holds m_Passwd as stored, followed by one line break.
            returnString &= "[passwd]" & vbCrLf

            returnString &= source.m_Passwd
            returnString &= vbCrLf


            'conf files for lwrp, lwcap, and the passwd file
            Return returnString
        End Function

        ''' <summary>
        ''' Produces the same text as ToString, so serializing and printing a root give identical
        ''' output.
        ''' </summary>
        Public Function Serialize() As String Implements IDataRoot.Serialize
            Return Me.ToString()
        End Function

        ''' <summary>
        ''' Concatenates the element texts in a fixed order, with no separators added, under the
        ''' write lock so no setter can swap an element during the walk. Inp and Mix are not
        ''' included.
        ''' </summary>
        Public Overloads Shared Function ToString(target As LwrpRoot) As String
            Dim returnString As String = String.Empty


            If target.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Try
                    returnString &= target.m_Set.ToString()
                    returnString &= target.m_Ver.ToString()
                    returnString &= target.m_Ip.ToString()
                    returnString &= target.m_Src.ToString()

                    returnString &= target.m_Dst.ToString()
                    returnString &= target.m_Icom.ToString()
                    returnString &= target.m_Gpo.ToString()
                    returnString &= target.m_Cfg.ToString()
                    returnString &= target.m_Gpi.ToString()
                    returnString &= target.m_Levels.ToString()
                Catch ex As Exception
                    m_Logger.Log(LogLevel.Error, "LwrpRoot_ToString Error:" & ex.Message)
                End Try


                target.m_ThreadLocker.ExitWriteLock()
            End If

            Return returnString
        End Function


        ''' <summary>
        ''' Only Passwd can be changed through this path. The other recognized names are accepted
        ''' and left unchanged, unknown names fall through, and neither case reaches the base class.
        ''' The result holds PropertyName when the value changed and is empty otherwise.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim changedProperties As New List(Of String)

            Dim changed As Boolean = False

            ' The value is cleaned before it is compared, so setting the same cleaned value twice
            ' reports a change only the first time. For example, with Passwd "x", setting a value
            ' that cleans to "x" returns an empty list.
            Dim cleanValueString = Lwcp.LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "Set", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "Ver", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "Ip", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "Icom", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "Cfg", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "Passwd", StringComparison.OrdinalIgnoreCase) Then
                If Passwd <> cleanValueString Then
                    Passwd = cleanValueString
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "Lvl", StringComparison.OrdinalIgnoreCase) Then
            End If

            If changed = True Then
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties
        End Function


        ''' <summary>
        ''' Matches names ignoring case. The key "Lvl" returns Levels, and the base friendly-name
        ''' key returns FriendlyName. Inp and Mix are not listed here, so they are resolved only by
        ''' the base lookup.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnVal As Object = Nothing

            If String.Equals(propertyName, "Set", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Set
            ElseIf String.Equals(propertyName, "Ver", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Ver
            ElseIf String.Equals(propertyName, "Ip", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Ip
            ElseIf String.Equals(propertyName, "Src", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Src
            ElseIf String.Equals(propertyName, "Dst", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Dst
            ElseIf String.Equals(propertyName, "Icom", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Icom
            ElseIf String.Equals(propertyName, "Gpo", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Gpo
            ElseIf String.Equals(propertyName, "Gpi", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Gpi
            ElseIf String.Equals(propertyName, "Cfg", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Cfg
            ElseIf String.Equals(propertyName, "Passwd", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Passwd
            ElseIf String.Equals(propertyName, "Lvl", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.Levels
            ElseIf String.Equals(propertyName, "RootId", StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.RootId
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                returnVal = Me.FriendlyName
            End If

            ' The base lookup also runs when a recognized property currently holds Nothing, not
            ' only for unknown names.
            If returnVal Is Nothing Then
                returnVal = GetBasePropertyValueByName(propertyName)
            End If

            Return returnVal

        End Function


    End Class

End Namespace
