' Wraps single LWCP data objects as element modules: MonitorModule holds a mon object and
' SingleFader holds a FaCH fader channel, each built from the id string passed to the constructor.
' Their SeedUpdates forward that object's seeds into the target root, in the order GetSeeds
' returns them. Neither constructor sets ElementModuleId, so it stays 0 until assigned.
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic

Namespace Lwcp.Templates.Generic.Element.Modules
Public Class MonitorModule
    Implements IElementModule

    Public Sub New(ByVal moduleId As String)
        ' Element's constructor builds one of these with an empty id string.
        m_Monitor = New DataRoot.Generic.Element.mon(moduleId)
    End Sub

    Private WithEvents m_Monitor As DataRoot.Generic.Element.mon

    Public Property Monitor As DataRoot.Generic.Element.mon
        Get
            Return m_Monitor
        End Get
        Set(value As DataRoot.Generic.Element.mon)
            m_Monitor = value
        End Set
    End Property

    Public Sub SeedUpdates(ByRef target As ILwcpRoot) Implements IElementModule.SeedUpdates
        SeedUpdates(target, Me)
    End Sub

    Public Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ByVal MonitorModule As MonitorModule)
        ' Goes through the Monitor property, so a mon swapped in through the setter is what gets
        ' seeded.
        For Each seed As String In MonitorModule.Monitor.GetSeeds()
            target.SeedUpdate(seed)
        Next
    End Sub

    Private m_ElementModuleId As Integer

    Public Property ElementModuleId As Integer Implements IElementModule.ElementModuleId
        Get
            Return m_ElementModuleId
        End Get
        Set(value As Integer)
            m_ElementModuleId = value
        End Set
    End Property
End Class

Public Class SingleFader
    Implements IElementModule

    ''' <summary>
    ''' FaderModule4 and FaderModulePhone create these from numeric strings such as "1"; because it
    ''' implements IElementModule, a SingleFader can also be added to an Element by itself.
    ''' </summary>
    Public Sub New(ByVal faderId As String)
        m_Fader = New DataRoot.Generic.Element.FaCH(faderId)
    End Sub

    Private WithEvents m_Fader As DataRoot.Generic.Element.FaCH

    Public Property Fader As DataRoot.Generic.Element.FaCH
        Get
            Return m_Fader
        End Get
        Set(value As DataRoot.Generic.Element.FaCH)
            m_Fader = value
        End Set
    End Property

    Public Sub SeedUpdates(ByRef target As ILwcpRoot) Implements IElementModule.SeedUpdates
        SeedUpdates(target, Me)
    End Sub

    Public Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ByVal SingleFader As SingleFader)
        For Each seed As String In SingleFader.Fader.GetSeeds()
            target.SeedUpdate(seed)
        Next
    End Sub

    Private m_ElementModuleId As Integer
    Public Property ElementModuleId As Integer Implements IElementModule.ElementModuleId
        Get
            Return m_ElementModuleId
        End Get
        Set(value As Integer)
            m_ElementModuleId = value
        End Set
    End Property
End Class
End Namespace
