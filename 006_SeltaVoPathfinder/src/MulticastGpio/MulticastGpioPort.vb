' Exposes a GPIO port as the SAP object "mgpioport", holding one Gpi and one Gpo child whose five
' pins all start High. A change raised by either child is re-raised from the port with the port
' added to the object path, and a cancel from listeners above is passed back to the child. Reads
' of the children and of Silent go through the inherited read lock. The port reports no LWRP name
' and has no attributes.
Imports System.Threading
Imports SeltaVo
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwrp
Imports SeltaVo.Pathfinder.Lwrp.Elements
Imports SeltaVo.ComponentModel
Imports SeltaVo.Threading

Namespace MulticastGpio
<SapObject("mgpioport")>
Public Class MulticastGpioPort
    Inherits LwrpIndexedElement

    Private m_Silent As Boolean
    Private WithEvents m_Gpi As New Gpi
    Private WithEvents m_Gpo As New Gpo

    ''' <summary>
    ''' Five 'h' characters mean five pins, each High according to PinStates below. Silent defaults
    ''' to True.
    ''' </summary>
    Public Sub New()
        Me.m_Gpi.PinStates = "hhhhh"
        Me.m_Gpo.PinStates = "hhhhh"
        Me.PortId = ""
        Me.m_Silent = True
    End Sub

    ''' <summary>
    ''' Runs New() first, then gives the port and both children the same id.
    ''' </summary>
    Public Sub New(ByVal id As String)
        Me.New()
        Me.PortId = id
        Me.m_Gpi.PortId = id
        Me.m_Gpo.PortId = id
    End Sub

    ''' <summary>
    ''' Only this overload can set Silent to False.
    ''' </summary>
    Public Sub New(ByVal id As String, ByVal silent As Boolean)
        Me.New(id)
        m_Silent = silent
    End Sub

    ''' <summary>
    ''' Always returns False, so no two ports compare equal through this override.
    ''' </summary>
    Public Overrides Function Equals(target As ILwrpIndexedElement) As Boolean
        Return False
    End Function

    Public Overrides Function GetLwrpName() As String
        Return Nothing
    End Function

    Public Overrides ReadOnly Property SapId As String
        Get
            Return PortId
        End Get
    End Property

    Public Overrides Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean, ByVal includeMounts As Boolean) As List(Of ISapObject)
        Dim subObjects As List(Of ISapObject) = MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts)
        subObjects.Add(Gpi)
        subObjects.Add(Gpo)
        Return subObjects
    End Function

    ''' <summary>
    ''' One empty dictionary, shared by every port and used for both lookups, so no attribute maps
    ''' to a property.
    ''' </summary>
    Private Shared ReadOnly sm_NoAttributes As New Dictionary(Of String, String)

    Public Overrides ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String)
        Get
            Return sm_NoAttributes
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)
        Get
            Return sm_NoAttributes
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Nothing
    End Function

#Region "Bubble Properties Events"
    ''' <summary>
    ''' Handles events from both children. The appended path tells higher listeners which port the
    ''' change came through, and a cancel set up there is applied to the child's args so the change
    ''' is refused.
    ''' </summary>
    Private Sub m_Gpio_BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs) Handles m_Gpi.BubblePropertyChanging, m_Gpo.BubblePropertyChanging
        Dim m_EventArgs1 = e.AppendObjectPath(Me)
        OnBubblePropertyChanging(m_EventArgs1)
        If m_EventArgs1.Cancelled Then
            e.Cancel()
        End If
    End Sub

    ''' <summary>
    ''' Appends the path to a copy, so the child's args stay unchanged.
    ''' </summary>
    Private Sub m_Gpio_BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs) Handles m_Gpi.BubblePropertyChanged, m_Gpo.BubblePropertyChanged
        Dim m_EventArgs1 = e.CopyAndAppendObjectPath(Me)
        OnBubblePropertyChanged(m_EventArgs1)
    End Sub

#End Region
#Region "Public Properties"

    <SapSubObject>
    Public ReadOnly Property Gpi As Gpi
        Get
            Dim m_Result As Gpi = Nothing
            ' Waits with no timeout for the read lock before reading the child.
            m_ThreadLocker.TryDuringReadLock(Function() m_Gpi, m_Result, Timeout.Infinite)
            Return m_Result
        End Get
    End Property

    <SapSubObject>
    Public ReadOnly Property Gpo As Gpo
        Get
            Dim m_Result As Gpo = Nothing
            m_ThreadLocker.TryDuringReadLock(Function() m_Gpo, m_Result, Timeout.Infinite)
            Return m_Result
        End Get
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO)>
    Public Property Silent As Boolean
        Get
            Dim Result As Boolean
            m_ThreadLocker.TryDuringReadLock(Function() m_Silent, Result, Timeout.Infinite)
            Return Result
        End Get
        Set(value As Boolean)
            Me.SetProperty(Function() Me.Silent, Function() Me.m_Silent, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' One-letter pin state codes. ToCMessage2 compares PinChange states against these
    ''' case-insensitively.
    ''' </summary>
    Public Class PinStates
        Public Shared Property Low As String = "l"
        Public Shared Property High As String = "h"
    End Class

End Class
End Namespace
