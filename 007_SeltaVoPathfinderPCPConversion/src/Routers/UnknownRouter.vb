' Stands in for a router whose type is not recognised. Construction and property writes go
' straight to BaseRouter, the capability flags all report False and SystemIoType reports Unknown.
' GetPropertyValueByName answers a few capability names from these overrides and hands every other
' name to the base lookup.
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Virtual.IOs

Namespace Routers

    ''' <summary>
    ''' An implementation of IRouter used for a router of an unknown type.
    ''' </summary>
    <SapObject()> Public Class UnknownRouter
        Inherits BaseRouter

#Region "Construction"

        ''' <summary>
        ''' Each constructor only forwards its arguments to the matching BaseRouter constructor and
        ''' adds no state of its own.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(routerId As Integer)
            MyBase.New(routerId)
        End Sub

        Public Sub New(routerId As Integer, routerName As String)
            MyBase.New(routerId, routerName)
        End Sub

        Public Sub New(routerId As Integer, routerName As String, sapPath As SapMessage)
            MyBase.New(routerId, routerName, sapPath)
        End Sub

        Public Sub New(routerId As Integer, sapPath As SapMessage)
            MyBase.New(routerId, sapPath)
        End Sub

#End Region

        ''' <summary>
        ''' Adds nothing to the base behaviour, so the returned list of changed property names comes
        ''' entirely from BaseRouter.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Return MyBase.SetPropertyValueByName(PropertyName, value)
        End Function

        ''' <summary>
        ''' Names are matched case-insensitively. A matched flag is boxed as a Boolean, which is
        ''' never Nothing, so the base lookup runs only for names not listed here, such as
        ''' HasMeters.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim retVal As Object = Nothing

            If String.Equals(propertyName, "CanLock", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.CanLock
            ElseIf String.Equals(propertyName, "HasGpio", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.HasGpio
            ElseIf String.Equals(propertyName, "HasGpio", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.HasGpio
            ElseIf String.Equals(propertyName, "IsGpioByPin", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.IsGpioByPin
            ElseIf String.Equals(propertyName, "IsVirtual", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.IsVirtual
            End If

            If retVal Is Nothing Then

                retVal = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return retVal
        End Function

#Region "IRouter Implementation"


        ''' <summary>
        ''' Gets the subsystem-I\o type that a IRouter knows how to manage.
        ''' </summary>
        Public Overrides ReadOnly Property SystemIoType As SystemIoTypes
            Get

                ' Unknown is the fixed answer, because no concrete I/O type applies to this
                ' router.
                Return SystemIoTypes.Unknown
            End Get
        End Property

        ''' <summary>
        ''' Every capability flag from here on is a constant False, so an unknown router reports
        ''' that it cannot lock, has no GPIO or meters, and is not virtual.
        ''' </summary>
        Public Overrides ReadOnly Property CanLock As Boolean
            Get

                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property HasGpio As Boolean
            Get

                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property HasMeters As Boolean
            Get

                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsGpioByPin As Boolean
            Get

                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsVirtual As Boolean
            Get

                Return False
            End Get
        End Property

#End Region

    End Class
End Namespace
