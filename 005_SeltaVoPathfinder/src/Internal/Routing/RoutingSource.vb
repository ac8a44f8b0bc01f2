' Routing source built on RoutingIO that keeps no state of its own. It adds a "SRC_" label format
' and a helper that builds virtual source paths, and passes property access by name straight to
' the base.
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Local.Data
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Net
Imports SeltaVo.Pathfinder.Sap2

Namespace Internal.Routing
    <SapObject()>
    Public Class RoutingSource
        Inherits RoutingIO
        Implements IRoutableSource


        <FriendlyName()>
        <SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Overrides ReadOnly Property FriendlyName As String
            Get
                ' Same fixed-width layout as the destination label but with the prefix "SRC_": the
                ' IP is padded to 15 characters, the HostIOID is zero-padded to three, then the
                ' name follows.
                Return "SRC_" &
                      Me.Path.ControlPortHostIp.PadRight(15) &
                      "    " &
                      Me.Path.HostIOID.PadLeft(3, "0"c) &
                      "    " &
                      Me.Name
            End Get
        End Property

#Region "Constructors"

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(routerIOType As RouterTypes)
            MyBase.New(routerIOType)
        End Sub

#End Region

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            ' Only RoutingIO properties are settable by name; the result is the base's list of
            ' changed names.
            Dim oReturn = MyBase.SetPropertyValueByName(PropertyName, value)

            Return oReturn
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Return MyBase.GetPropertyValueByName(propertyName)
        End Function

        Public Shared Function CreateVirtualSourcePath(routerId As String, ioId As String) As PathIO

            ' Mirrors RoutingDestination.CreateVirtualDestinationPath with direction src instead:
            ' a loopback TCP path on the default SAP port with routerId as the Level and ioId as
            ' the HostIOID.
            Dim oOutPath As New SeltaVo.Pathfinder.Net.PathIO

            With oOutPath
                .ConnectionType = PathIO.ConnectionTypes.tcp
                .ControlPortHostIp = "127.0.0.1"
                .ControlPort = File.MasterSettings.DEFAULT_SAP_PORT
                .Direction = PathIO.PathIODirectionType.src
                .Level = routerId
                .HostIOID = ioId
                .IOType = Pathfinder.SystemIoTypes.Virtual
            End With

            Return oOutPath
        End Function
    End Class
End Namespace
