Imports System.Net
Imports NLog
Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Lwrp
Imports SeltaVo.Pathfinder.Net
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Livewire.IOs
Imports SeltaVo.Pathfinder.PCPConversion.SapDevices
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire

    ''' <summary>
    ''' Base router for Livewire networks. It is never virtual, it always allows locking, and each
    ''' concrete router must state its GPIO and meter support.
    ''' </summary>
    <SapObjectAttribute()>
    Public MustInherit Class LivewireRouter
        Inherits BaseRouter
        Implements ILivewireRouter


#Region "Variable Declaration"

        ''' <summary>
        ''' Logger used for this classes logging
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(LivewireRouter).FullName)


#End Region

#Region "Properties"

        ''' <summary>Flag marking this router to lock sources to router lock sets or not.</summary>
        <SapPropertyAttribute()>
        Public Overrides ReadOnly Property CanLock As Boolean
            Get
                ' Always True for every Livewire router.
                Return True
            End Get
        End Property


        ''' <summary>Is the router has Gpio Ports</summary>
        Public MustOverride Overrides ReadOnly Property HasGpio As Boolean


        ''' <summary> Is GPIO referenced by one pin number or by a stream with x number of pins.</summary>
        ''' True if GPIO is referenced by one pin number. False if GPIO is referenced by a stream with x number of pins.
        ''' <remarks>
        ''' General Purpose Input/Output
        ''' GPI (General purpose input) Message Number: Dest.04 Value: 2 bytes
        ''' GPO (General purpose output) Message Number: Source.04 Value: 2 bytes
        ''' </remarks>
        Public MustOverride Overrides ReadOnly Property IsGpioByPin As Boolean

        ''' <summary>Is the router has meters</summary>
        Public MustOverride Overrides ReadOnly Property HasMeters As Boolean
        ''' <summary>
        ''' Is this a virtual router used only for testing all PCP terminals
        ''' at the same time.  This router should not generally be available 
        ''' to lock terminal devices to and should not be able to take
        ''' low level routing commands directly.
        ''' </summary>
        Public Overrides ReadOnly Property IsVirtual As Boolean
            Get
                ' Always False, so Livewire routers accept terminal locks and low-level routing
                ' commands.
                Return False
            End Get
        End Property

#End Region

#Region "Methods"

        Sub New()


            MyBase.New()
        End Sub

        ''' <summary>
        ''' Load send only a id to use for this object and is used by 
        ''' the object factory to reconstitute an object from the database
        ''' and may be used other places.
        ''' </summary>
        ''' <param name="routerId"></param>
        ''' <remarks>
        ''' The name is assigned strictly for convenience during develop
        ''' and should not be used by products.  Sets and gets are not
        ''' thread safe until the Id is set other then to theObject.Id = routerID
        ''' where the declaration of routerID is Dim routerId as BaseRouter.
        ''' </remarks>
        Sub New(routerId As Integer)
            MyBase.New(routerId)
        End Sub

        ''' <summary>
        ''' Constructor to be used to create a new object that has
        ''' not yet been saved into the database and provides and
        ''' SapPath to the device.
        ''' </summary>
        ''' <param name="routerId">Router id to use</param>
        ''' <param name="routerName">Name of router for use in pick lists</param>
        ''' <remarks></remarks>
        Sub New(routerId As Integer, routerName As String)
            MyBase.New(routerId, routerName)
        End Sub


        ''' <summary>
        ''' Constructor to be used to create a new object that has
        ''' not yet been saved into the database and provides and
        ''' SapPath to the device.
        ''' </summary>
        ''' <param name="routerId">Router id to use</param>
        ''' <param name="routerName">Name of router for use in pick lists</param>
        ''' <param name="sapPath">Provides SeltaVo Application Path to this object</param>
        ''' <remarks></remarks>
        Sub New(routerId As Integer,
                    routerName As String,
                    sapPath As SapMessage)
            MyBase.New(routerId, routerName, sapPath)
        End Sub

        ''' <summary>
        ''' This creates a new object with the incoming routerId and that
        ''' object is then associated with the sapPath of an existing device. 
        ''' This will typically be used to configure a physically found device
        ''' to the application. There should be very similar usage examples in
        ''' relation to the sapPath in other objects not in just the BaseRouter.
        ''' </summary>
        ''' <param name="routerId">Router id to use</param>
        ''' <param name="sapPath">Provides SeltaVo Application Path to this object</param>
        ''' <remarks></remarks>
        Sub New(routerId As Integer,
                    sapPath As SapMessage)
            MyBase.New(routerId, sapPath)
        End Sub

        ''' <summary>
        ''' From within the console builds All sources and destinations, How many sources and destinations there are on the console.
        ''' Name, Description, Address, Channel number, Card number, Source number, Current Source Number ( Destinations only).
        ''' </summary>
        ''' <returns> A <see cref="PCPConversion.PcpCommand">PcpCommand</see> with an array</returns>
        ''' <remarks></remarks>
        Public Overrides Function Get_hdrSToC_PatchNames() As PcpCommand

            Dim returnValue As New PcpCommand, sourcesArray() As String = Nothing, destinationArray() As String = Nothing
            Dim source As LivewireSource, destination As LivewireDestination, sourcesCount As Integer
            Dim desc As String
            Dim sources As String, destinations As String


            ' Sync is only requested here. The list below is built from whatever the collections
            ' hold when the read lock is taken.
            If (Not (Me.IsSynced)) Then
                Me.SendSyncMessages()
            End If

            ' Each list is sorted into one snapshot, so the array sized from it matches the items
            ' enumerated.
            If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                Try
                    ' Sorting by Path.Sortable gives panels the same order regardless of
                    ' insertion order.
                    Dim sortedSources As List(Of LivewireSource) = (From item As LivewireSource In Me.m_Sources Order By item.Path.Sortable).ToList
                    If (sortedSources.Count > 0) Then
                        'Loop Count equals the number of sources
                        ReDim sourcesArray(sortedSources.Count - 1)
                        sourcesCount = 0
                        For Each source In sortedSources
                            'Get this value for source or destination
                            desc = source.Description
                            If (String.IsNullOrWhiteSpace(desc)) Then
                                desc = source.Name
                            End If
                            ' For example, a description "Mic 1" on a device named "Studio A"
                            ' becomes "Mic 1 ON Studio A".
                            If (source.RoutingDevice IsNot Nothing) Then
                                desc &= " ON " & source.RoutingDevice.Name
                            End If
                            'delimeter updated to 3 pipes to avoid conflict with comma's within
                            'the 9900 naming convention, as is documented everywhere that using
                            'the | charater is forbidden that symbol may be used 
                            sourcesArray(sourcesCount) = String.Format("{0}{1}_{2}{0}{3}{0}{4}{0}{5}{0}{6}{0}{7}{0}{8}",
                                                   "|||",
                                                   source.Id.ToString, 'should equal the index of the iteration
                                                   source.Name,
                                                   desc,             'Description
                                                   source.ControlIp.ToString,                     'Ip Address
                                                   source.DeviceName,                   'Controller
                                                   source.HostIo,
                                                   source.GetLivewireChannel,             'CardSlot or IO on device
                                                   source.LivewireStreamAddress)
                            sourcesCount += 1
                        Next

                    End If
                    Dim sortedDestinations As List(Of LivewireDestination) = (From item As LivewireDestination In Me.m_Destinations Order By item.Path.Sortable).ToList
                    If (sortedDestinations.Count > 0) Then
                        'Loop Count equals the number of sources
                        ReDim destinationArray(sortedDestinations.Count - 1)
                        ' The same counter is reused as the index into the destination array.
                        sourcesCount = 0
                        For Each destination In sortedDestinations
                            'Get this value for source or destination
                            desc = destination.Description
                            If (String.IsNullOrWhiteSpace(desc)) Then
                                desc = destination.Name
                            End If
                            If (destination.RoutingDevice IsNot Nothing) Then
                                desc &= " ON " & destination.RoutingDevice.Name
                            End If
                            destinationArray(sourcesCount) =
                               String.Format("{0}{1}_{2}{0}{3}{0}{4}{0}{5}{0}{6}",
                                             "|||",
                                             destination.Id.ToString,
                                             destination.Name,                         'Name
                                             desc,                        'Description
                                             destination.ControlIp.ToString,                     'Ip Address
                                             destination.DeviceName,                   'Controller
                                             destination.HostIo)
                            sourcesCount += 1
                        Next
                    End If
                Catch ex As Exception
                    sm_Logger.Log(LogLevel.Error, "LivewireRouter_Get_hdrSToC_PatchNames Error:" & ex.Message)
                End Try

                ' Release happens outside the Try, so a failure while building still lets go of
                ' the lock.
                m_ThreadLocker.ExitReadLock()
            End If

            'Set the values from the array
            With returnValue
                .Command = PcpCommand.Commands.RouterNameList
                .RouterId = Me.RouterId
                ' An empty router yields empty sections, but sm_EOE always separates the source
                ' section from the destination section.
                If (sourcesArray IsNot Nothing) AndAlso (sourcesArray.Count > 0) Then
                    sources = String.Join(PcpCommand.sm_End255, sourcesArray)
                Else
                    sources = String.Empty
                End If
                If (destinationArray IsNot Nothing) AndAlso (destinationArray.Count > 0) Then
                    destinations = String.Join(PcpCommand.sm_End255, destinationArray)
                Else
                    destinations = String.Empty
                End If
                .Data = String.Format("{0}{1}{2}", sources, PcpCommand.sm_EOE, destinations)
            End With
            Return returnValue
        End Function


        Public Overrides Function Get_hdrSToC_PatchColNames() As PcpCommand

            Dim returnValue As New PcpCommand

            'Set the values from the array
            With returnValue
                ' Column names are comma separated, and "|||" splits source columns from
                ' destination columns. The order and count must stay in step with the fields
                ' written in Get_hdrSToC_PatchNames.
                .Data = "Name,#,Description,Host IP,Host Name,Host Port,Axia Channel,Axia Stream IP|||Name,#,Description,Host IP,Host Name,Host Port"
                .Command = PcpCommand.Commands.RouterColumnNamesList
                .RouterId = Me.RouterId
            End With
            Return returnValue
        End Function


        ''' <summary>
        ''' Linear search, limited to the IOs of the path's direction. The first equal path wins.
        ''' Any other direction, or no match, returns Nothing.
        ''' </summary>
        Public Function GetLwrpIo(path As PathIO) As IIO Implements ILivewireRouter.GetLwrpIo
            Dim returnValue As IIO = Nothing

            If (path.Direction = PathIO.PathIODirectionType.Source) Then
                For Each lsource As ISource In Me.GetAllSources
                    ' Shared Equals is used so an IO whose Path is Nothing is compared without
                    ' throwing.
                    If (Equals(lsource.Path, path)) Then
                        returnValue = lsource
                        Exit For
                    End If
                Next
            ElseIf (path.Direction = PathIO.PathIODirectionType.Destination) Then
                For Each ldestination As IDestination In Me.GetAllDestinations
                    If (Equals(ldestination.Path, path)) Then
                        returnValue = ldestination
                        Exit For
                    End If
                Next
            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' From within the list of sources and destination find the 
        ''' requested one give the name of the matching one given the
        ''' id of one and defaulting to the destination if both are
        ''' provided.  So if they are looking for source 1 and destination
        ''' 1 then they get destination 1 back.
        ''' </summary>
        ''' <param name="command">A hdrSToC_getLocationDetails Command</param>
        ''' <returns>A command to be sent back to controller containing location 
        ''' details or the string (none) if not found .</returns>
        ''' <remarks></remarks>
        Public Overrides Function Get_hdrCToS_getLocationDetails(command As PcpCommand) As PcpCommand
            ' The source is found only through the destination's current route, never from
            ' command.SourceId. The reply is one CrLf-joined text block listing the source and
            ' then the destination.
            Dim listLwrpPaths As IList(Of String)
            Dim destination As IDestination = Nothing
            Dim liveStreamIsFound As Boolean
            Dim asource As LivewireAudioSource
            Dim lwSource As LivewireSource
            Dim terminal As IRoutingDevice
            Dim returnValue As String
            Dim pathSource As ISource = Nothing
            destination = Nothing
            listLwrpPaths = New List(Of String)
            destination = Me.GetDestination(command.DestinationId)
            ' A current source id of zero or less means nothing is routed, and "Source - (None)"
            ' is reported.
            If (destination IsNot Nothing) AndAlso (destination.CurrentSourceId > 0) Then
                pathSource = Me.GetSource(destination.CurrentSourceId)
            End If

            If (pathSource IsNot Nothing) Then
                listLwrpPaths.Add("Source - " & pathSource.Name)
                listLwrpPaths.Add("   Description - ")
                listLwrpPaths.Add("      " & pathSource.Description)
                listLwrpPaths.Add("   TerminalIPAddress - " & pathSource.Path.ControlPortHostIp)
                liveStreamIsFound = False
                If (pathSource.RoutingDevice IsNot Nothing) Then
                    terminal = TryCast(pathSource.RoutingDevice, IRoutingDevice)
                    If (terminal IsNot Nothing) Then
                        listLwrpPaths.Add("   TerminalName - " & terminal.Name)
                        listLwrpPaths.Add("   TerminalSources - " & terminal.SourceCount.ToString)
                        listLwrpPaths.Add("   TerminalDestinations - " & terminal.DestinationCount.ToString)
                        liveStreamIsFound = True
                    End If
                End If
                ' Without a routing device, the counts are shown as -1 so the panel can tell
                ' "unknown" from a real zero.
                If (Not (liveStreamIsFound)) Then
                    listLwrpPaths.Add("   TerminalName - Unknown")
                    listLwrpPaths.Add("   TerminalSources - -1")
                    listLwrpPaths.Add("   TerminalDestinations - -1")
                End If
                listLwrpPaths.Add("   SourceNumber - " & pathSource.Path.HostIoId)
                ' The stream address is shown only for Livewire sources, and channel and backfeed
                ' only for Livewire audio sources.
                lwSource = TryCast(pathSource, LivewireSource)
                If (lwSource IsNot Nothing) Then
                    listLwrpPaths.Add("   Stream Address - " & lwSource.LivewireStreamAddress)
                    asource = TryCast(lwSource, LivewireAudioSource)
                    If (asource IsNot Nothing) Then
                        listLwrpPaths.Add("   Channel - " & asource.LivewireChannel)
                        listLwrpPaths.Add("   Backfeed - " & asource.IsBackfeed.ToString)
                    End If
                End If

                listLwrpPaths.Add(" ")
            Else
                listLwrpPaths.Add("Source - (None)")
                listLwrpPaths.Add(" ")
            End If

            If (destination IsNot Nothing) Then
                listLwrpPaths.Add("Destination - " & destination.Name)
                listLwrpPaths.Add("   Description - ")
                listLwrpPaths.Add("      " & destination.Description)
                listLwrpPaths.Add("   TerminalIPAddress - " & destination.Path.ControlPortHostIp)

                liveStreamIsFound = False
                If (destination.RoutingDevice IsNot Nothing) Then
                    terminal = TryCast(destination.RoutingDevice, IRoutingDevice)
                    If (terminal IsNot Nothing) Then
                        listLwrpPaths.Add("   TerminalName - " & terminal.Name)
                        listLwrpPaths.Add("   TerminalSources - " & terminal.SourceCount.ToString)
                        listLwrpPaths.Add("   TerminalDestinations - " & terminal.DestinationCount.ToString)
                        liveStreamIsFound = True
                    End If
                End If
                If (Not (liveStreamIsFound)) Then
                    listLwrpPaths.Add("   TerminalName - Unknown")
                    listLwrpPaths.Add("   TerminalSources - -1")
                    listLwrpPaths.Add("   TerminalDestinations - -1")
                End If

                listLwrpPaths.Add("   DestinationNumber - " & destination.Path.HostIoId)
                listLwrpPaths.Add(" ")
            Else
                listLwrpPaths.Add("Destination - (None)")
            End If
            'Now comes the hard part put it all together
            returnValue = String.Join(ControlChars.CrLf, listLwrpPaths.ToArray)

            Return New PcpCommand(PcpCommand.Commands.RouterLocationDetails,
                                  Me.RouterId, 0, command.DestinationId, returnValue)
        End Function

        ''' <summary>
        ''' Removes every source and destination whose control IP matches the device's host IP.
        ''' Nothing is removed when that IP does not parse.
        ''' </summary>
        Public Sub RemoveDevice(devicePath As PathIO) Implements ILivewireRouter.RemoveDevice
            Dim deviceAddress As IPAddress = Nothing
            Dim lwSource As LivewireSource
            Dim sourcesToRemove As New List(Of ISource)
            Dim lwDestination As LivewireDestination
            Dim destinationsToRemove As New List(Of IDestination)

            If (IPAddress.TryParse(devicePath.ControlPortHostIp.CleanIpString, deviceAddress)) Then
                ' Each entry is cast to LivewireSource, so the collection must hold only those.
                ' The same rule applies to Destinations and LivewireDestination.
                For Each lwSource In Me.Sources
                    ' The match is textual against the parsed device address, written the way
                    ' IPAddress.ToString writes it.
                    If (lwSource.ControlIp.ToString = deviceAddress.ToString) Then
                        sourcesToRemove.Add(lwSource)
                    End If
                Next
                ' Matches are collected first and removed afterwards, so nothing is removed from
                ' the collection while it is being enumerated.
                For Each lwSource In sourcesToRemove
                    Me.Sources.TryRemove(lwSource, Nothing)
                Next

                For Each lwDestination In Me.Destinations
                    If (lwDestination.ControlIp.ToString = deviceAddress.ToString) Then
                        destinationsToRemove.Add(lwDestination)
                    End If
                Next
                For Each lwDestination In destinationsToRemove
                    Me.Destinations.TryRemove(lwDestination, Nothing)
                Next


            End If

        End Sub

        ''' <summary>
        ''' Sets a property value by the name of a property.
        ''' </summary>
        ''' <param name="PropertyName">Name of property to set.</param>
        ''' <param name="value">New value for property.  May be empty string but not nothing (null).</param>
        ''' <returns>A list of properties that where changed as a result of this action.</returns>
        ''' <remarks>
        ''' A property that is not mapable to a property will cause the most derived class's (most
        ''' descendant) ApplyPropertiesImplementation method to be invoked with no properties changes. 
        ''' Failure to call his method will result in the retained value to not be set into place and 
        ''' lost once GC claims the object.
        ''' </remarks>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            ' The router adds no settable properties, so every name goes to BaseRouter.
            Return MyBase.SetPropertyValueByName(PropertyName, value)
        End Function

        ''' <summary>
        ''' Every value matched here is a Boolean and never Nothing, so only names not listed here
        ''' reach the base class.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            If (String.Equals(propertyName, "CanLock", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.CanLock
            ElseIf (String.Equals(propertyName, "HasGpio", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.HasGpio
            ElseIf (String.Equals(propertyName, "HasGpio", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.HasGpio
            ElseIf (String.Equals(propertyName, "IsGpioByPin", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.IsGpioByPin
            ElseIf (String.Equals(propertyName, "IsVirtual", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.IsVirtual
            End If
            If (returnValue Is Nothing) Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function

#End Region

    End Class
End Namespace
