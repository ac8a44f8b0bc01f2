Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire
    ''' <summary>
    ''' Livewire GPIO router. It reports GPIO that is not addressed by pin, has no meters, and marks
    ''' its IOs as LivewireGpio.
    ''' </summary>
    <SapObject>
    Public Class GpioRouter
        Inherits LivewireRouter

#Region "Constructors"

        ''' <summary>
        ''' Each constructor passes its arguments unchanged to the matching LivewireRouter
        ''' constructor and adds no state of its own, so any setup happens in the base.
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
        ''' Exposed to SAP as a read-only Bool, so a client can query this flag but cannot set it.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.Read, SapPropertyAttribute.SyntaxTypes.Bool, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property HasGpio As Boolean
            Get
                ' Fixed at True for every instance, whatever the router id, name or SAP path given
                ' at construction.
                Return True
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.Read, SapPropertyAttribute.SyntaxTypes.Bool, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property HasMeters As Boolean
            Get
                ' Fixed at False, so this router reports no meters.
                Return False
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.Read, SapPropertyAttribute.SyntaxTypes.Bool, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property IsGpioByPin As Boolean
            Get
                ' Fixed at False: GPIO on this router is not addressed by pin.
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property SystemIoType As SystemIoTypes
            Get
                ' Classifies this router's IOs as Livewire GPIO, whatever values the base holds.
                Return SystemIoTypes.LivewireGpio
            End Get
        End Property

#Region " SAP : Receive Data "

        ''' <summary>
        ''' This router has no writable settings of its own, so every write is handled by the base.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            ' No name is intercepted here, so the base decides both whether a write applies and
            ' which strings come back.
            Return MyBase.SetPropertyValueByName(PropertyName, value)

        End Function

        ''' <summary>
        ''' The five names matched here are answered from this router's flags. Every other name is
        ''' resolved by the base.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            ' Nothing is the "not matched here" marker; the check after the matching chain relies
            ' on it.
            Dim value As Object = Nothing

            ' Matching ignores case, so "canlock" and "CANLOCK" both resolve here rather than in
            ' the base.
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

            ' A matched Boolean flag arrives as a boxed value, never Nothing, so only unmatched
            ' names such as "HasMeters" reach the base; for example, "hasgpio" returns True
            ' without calling it.
            If value Is Nothing Then
                value = MyBase.GetPropertyValueByName(propertyName)

            End If

            Return value

        End Function

#End Region

    End Class

End Namespace
