' Represents a Livewire audio router to the SAP layer and, through ConvertSource and
' ConvertDestination, replaces generic IOs with the mixer types that their names and device type
' call for. Each conversion asks LivewireIO.GetIoTypeFromName to classify the IO. For a matched
' type it builds a new typed object and copies the common IO fields. When the input is already a
' Livewire audio IO, it also copies the Livewire fields. Every other IO comes back as the same
' instance. The GPIO and meter flags are fixed answers for this router type.
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Livewire.IOs
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire
    <SapObject>
    Public Class AudioRouter
        Inherits LivewireRouter

#Region "Constructors"

        ''' <summary>
        ''' Each constructor only forwards its arguments to LivewireRouter; this type adds no state
        ''' of its own.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal routerId As Integer)
            MyBase.New(routerId)
        End Sub

        Public Sub New(ByVal routerId As Integer, ByVal routerName As String)
            MyBase.New(routerId, routerName)
        End Sub

        Public Sub New(ByVal routerId As Integer, ByVal routerName As String, ByVal sapPath As Sap2.SapMessage)
            MyBase.New(routerId, routerName, sapPath)
        End Sub

        Public Sub New(ByVal routerId As Integer, ByVal sapPath As SapMessage)
            MyBase.New(routerId, sapPath)
        End Sub

#End Region

        ''' <summary>
        ''' Audio routers report no GPIO, and the attribute exposes the flag as a read-only Bool SAP
        ''' property, as it does for HasMeters and IsGpioByPin.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.Read, SapPropertyAttribute.SyntaxTypes.Bool, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property HasGpio As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Meters are reported as present for every audio router.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.Read, SapPropertyAttribute.SyntaxTypes.Bool, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property HasMeters As Boolean
            Get
                Return True
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.Read, SapPropertyAttribute.SyntaxTypes.Bool, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property IsGpioByPin As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Tells callers which kind of system IO this router carries, here the fixed value
        ''' LivewireAudio.
        ''' </summary>
        Public Overrides ReadOnly Property SystemIoType As SystemIoTypes
            Get
                Return SystemIoTypes.LivewireAudio
            End Get
        End Property

#Region " Set IO Functions "

        ''' <summary>
        ''' Returns either a new LivewireVmixSubMixOut built from source or source itself. The input
        ''' object is not modified, so a caller must keep the returned object to see the conversion.
        ''' A null source throws at the first line because RoutingDevice is read without a check.
        ''' </summary>
        Public Overrides Function ConvertSource(source As ISource) As ISource
            Dim newSource As ISource = Nothing

            ' Without a routing device there is no device type to classify by, so the source
            ' passes through unchanged.
            If source.RoutingDevice IsNot Nothing Then
                ' The False argument here is the counterpart of the True that ConvertDestination
                ' passes for the same lookup.
                Dim sourceType = LivewireIO.GetIoTypeFromName(source.Name, False, source.RoutingDevice.DeviceType)

                Select Case sourceType
                    ' Only this type is converted; a name classified as VmixSubOut becomes a
                    ' LivewireVmixSubMixOut carrying the same Id, paths and routing device.
                    Case LivewireIoTypes.VmixSubOut
                        Dim vmixOut As New LivewireVmixSubMixOut
                        With vmixOut
                            .Name = source.Name
                            .Path = source.Path
                            .Description = source.Description
                            .Id = source.Id
                            .RoutingDevice = source.RoutingDevice
                            .SapDeviceIoPath = source.SapDeviceIoPath
                            .SapPath = source.SapPath

                            ' Control IP, gain, stream address, channel, backfeed flag and gain
                            ' path are read from a LivewireAudioSource; for any other ISource the
                            ' new object keeps its own defaults for them.
                            Dim liveWireAudioInput = TryCast(source, IOs.LivewireAudioSource)

                            If liveWireAudioInput IsNot Nothing Then
                                .ControlIp = liveWireAudioInput.ControlIp
                                .Gain = liveWireAudioInput.Gain
                                .DeviceName = liveWireAudioInput.DeviceName
                                .HostIo = liveWireAudioInput.HostIo
                                .LivewireChannel = liveWireAudioInput.LivewireChannel
                                .LivewireStreamAddress = liveWireAudioInput.LivewireStreamAddress
                                .IsBackfeed = liveWireAudioInput.IsBackfeed
                                .GainControlPath = liveWireAudioInput.GainControlPath

                            End If

                        End With

                        newSource = vmixOut

                    ' Every other classification keeps the original instance.
                    Case Else
                        newSource = source

                End Select

            Else
                newSource = source

            End If

            Return newSource

        End Function

        ''' <summary>
        ''' Mirrors ConvertSource for destinations, with two converted cases: VmixFaderIn becomes
        ''' LivewireVmixChannel and ElementFaderIn becomes FaderChannelInput. In both cases the
        ''' returned object is new and must replace the caller's reference. Destinations without a
        ''' routing device are returned as they are.
        ''' </summary>
        Public Overrides Function ConvertDestination(destination As IDestination) As IDestination
            Dim newDestination As IDestination = Nothing

            If destination.RoutingDevice IsNot Nothing Then
                Dim destType = LivewireIO.GetIoTypeFromName(destination.Name, True, destination.RoutingDevice.DeviceType)

                Select Case destType
                    Case LivewireIoTypes.VmixFaderIn
                        Dim vmixFader As New LivewireVmixChannel
                        With vmixFader
                            .Name = destination.Name
                            .Path = destination.Path
                            .Description = destination.Description
                            .Id = destination.Id
                            .RoutingDevice = destination.RoutingDevice
                            .SapDeviceIoPath = destination.SapDeviceIoPath
                            .SapPath = destination.SapPath

                            ' Besides gain and host data, the current-source name, id and paths
                            ' are copied, so the converted destination still reports its current
                            ' source.
                            Dim CastDest = TryCast(destination, IOs.LivewireAudioDestination)

                            If CastDest IsNot Nothing Then
                                .ControlIp = CastDest.ControlIp
                                .Gain = CastDest.Gain
                                .DeviceName = CastDest.DeviceName
                                .HostIo = CastDest.HostIo
                                .CurrentSource = CastDest.CurrentSource
                                .CurrentSourceId = CastDest.CurrentSourceId
                                .CurrentSourcePath = CastDest.CurrentSourcePath
                                .CurrentSourceSapPath = CastDest.CurrentSourceSapPath
                                .Gain = CastDest.Gain
                                .GainControlPath = CastDest.GainControlPath

                            End If

                        End With

                        newDestination = vmixFader

                    ' An ElementFaderIn yields a FaderChannelInput whose On_State and Asg_PGM1 to
                    ' Asg_PGM4 start empty; those values are not copied from the original
                    ' destination.
                    Case LivewireIoTypes.ElementFaderIn
                        Dim elementFader As New FaderChannelInput
                        With elementFader
                            .Name = destination.Name
                            .Path = destination.Path
                            .Description = destination.Description
                            .Id = destination.Id
                            .RoutingDevice = destination.RoutingDevice
                            .SapDeviceIoPath = destination.SapDeviceIoPath
                            .SapPath = destination.SapPath

                            Dim liveWireDestination = TryCast(destination, IOs.LivewireAudioDestination)

                            If liveWireDestination IsNot Nothing Then
                                .ControlIp = liveWireDestination.ControlIp
                                .Gain = liveWireDestination.Gain
                                .DeviceName = liveWireDestination.DeviceName
                                .HostIo = liveWireDestination.HostIo
                                .CurrentSource = liveWireDestination.CurrentSource
                                .CurrentSourceId = liveWireDestination.CurrentSourceId
                                .CurrentSourcePath = liveWireDestination.CurrentSourcePath
                                .CurrentSourceSapPath = liveWireDestination.CurrentSourceSapPath
                                .Gain = liveWireDestination.Gain
                                .GainControlPath = liveWireDestination.GainControlPath

                            End If

                        End With

                        newDestination = elementFader

                    Case Else
                        newDestination = destination

                End Select

            Else
                newDestination = destination

            End If

            Return newDestination

        End Function

#End Region

#Region " SAP : Receive Data "

        ''' <summary>
        ''' No audio-specific writable properties exist here, so every write goes to LivewireRouter
        ''' and its list of changed names is returned unchanged.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Return MyBase.SetPropertyValueByName(PropertyName, value)

        End Function

        ''' <summary>
        ''' Answers CanLock, HasGpio, IsGpioByPin and IsVirtual locally, matching names without
        ''' regard to case; for example, "hasgpio" returns a boxed False.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim value As Object = Nothing

            If String.Equals(propertyName, "CanLock", StringComparison.OrdinalIgnoreCase) Then
                value = Me.CanLock

            ElseIf String.Equals(propertyName, "HasGpio", StringComparison.OrdinalIgnoreCase) Then
                value = Me.HasGpio

            ElseIf String.Equals(propertyName, "HasGpio", StringComparison.OrdinalIgnoreCase) Then
                value = Me.HasGpio

            ElseIf String.Equals(propertyName, "IsGpioByPin", StringComparison.OrdinalIgnoreCase) Then
                value = Me.IsGpioByPin

            ElseIf String.Equals(propertyName, "IsVirtual", StringComparison.OrdinalIgnoreCase) Then
                value = Me.IsVirtual

            End If

            ' Only when no local name matched, or a matched property produced Nothing, is the base
            ' router asked.
            If value Is Nothing Then
                value = MyBase.GetPropertyValueByName(propertyName)

            End If

            Return value

        End Function

#End Region

    End Class

End Namespace
