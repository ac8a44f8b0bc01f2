' Groups SingleFader modules into fixed-size element modules: FaderModule4 holds up to four faders
' and FaderModulePhone up to two. Each constructor fills the Faders list either from a run of
' consecutive numbers or from the first entries of a caller's id list, then stores moduleId as
' ElementModuleId. SeedUpdates walks the list in order and pushes each fader's FaCH seeds into the
' target root, so list order is seed order.
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Specific

Namespace Lwcp.Templates.Generic.Element.Modules
Public Class FaderModule4
    Implements IElementModule
    Private m_Faders As List(Of SingleFader)
    Public Property Faders() As List(Of SingleFader)
        Get
            Return m_Faders
        End Get
        Set(value As List(Of SingleFader))
            m_Faders = value
        End Set
    End Property

    Public Sub New(moduleId As Integer)
        ' Chains with a start of 1, which gives faders "1" through "4".
        Me.New(moduleId, 1)
        m_ElementModuleId = moduleId
    End Sub

    Public Sub New(moduleId As Integer, faderIdStart As Integer)
        MyBase.new()
        m_Faders = New List(Of SingleFader)
        ' The range is inclusive and covers four ids: a start of 5 yields "5", "6", "7" and "8".
        For value As Integer = faderIdStart To faderIdStart + 3
            m_Faders.Add(New SingleFader(value.ToString))
        Next
        m_ElementModuleId = moduleId
    End Sub

    Public Sub New(moduleId As Integer, faderIdList As List(Of String))
        MyBase.new()
        m_Faders = New List(Of SingleFader)
        ' Takes at most the first four ids; a shorter list gives fewer faders, an empty list gives
        ' none, and extra entries are ignored.
        For index As Integer = 0 To 3
            ' Comparing against Count - 1 ends the loop before the index runs past the end of the
            ' list.
            If index > (faderIdList.Count - 1) Then
                Exit For
            Else
                m_Faders.Add(New SingleFader(faderIdList.Item(index)))
            End If
        Next
        m_ElementModuleId = moduleId
    End Sub

    Public Sub SeedUpdates(ByRef target As ILwcpRoot) Implements IElementModule.SeedUpdates
        SeedUpdates(target, Me)
    End Sub

    ''' <summary>
    ''' Reads each fader's FaCH at call time, so a list swapped in through Faders, or a channel
    ''' swapped in through a fader's setter, is what gets seeded.
    ''' </summary>
    Public Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ByVal faderModule As FaderModule4)
        For Each singleFader As SingleFader In faderModule.Faders
            For Each seed As String In singleFader.Fader.GetSeeds()
                target.SeedUpdate(seed)
            Next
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

Public Class FaderModulePhone
    Implements IElementModule
    Private m_Faders As List(Of SingleFader)
    Public Property Faders() As List(Of SingleFader)
        Get
            Return m_Faders
        End Get
        Set(value As List(Of SingleFader))
            m_Faders = value
        End Set
    End Property

    Public Sub New(moduleId As Integer)
        ' A start of 1 gives faders "1" and "2".
        Me.New(moduleId, 1)
        m_ElementModuleId = moduleId
    End Sub

    Public Sub New(moduleId As Integer, faderIdStart As Integer)
        MyBase.new()
        m_Faders = New List(Of SingleFader)
        ' The range is inclusive and covers two ids: a start of 3 yields "3" and "4".
        For value As Integer = faderIdStart To faderIdStart + 1
            m_Faders.Add(New SingleFader(value.ToString))
        Next
        m_ElementModuleId = moduleId
    End Sub

    Public Sub New(moduleId As Integer, faderIdList As List(Of String))
        MyBase.new()
        m_Faders = New List(Of SingleFader)
        ' Same capping as FaderModule4 but at two ids; for example, a list of three keeps only the
        ' first two.
        For index As Integer = 0 To 1
            If index > (faderIdList.Count - 1) Then
                Exit For
            Else
                m_Faders.Add(New SingleFader(faderIdList.Item(index)))
            End If
        Next
        m_ElementModuleId = moduleId
    End Sub

    Public Sub SeedUpdates(ByRef target As ILwcpRoot) Implements IElementModule.SeedUpdates
        SeedUpdates(target, Me)
    End Sub

    ''' <summary>
    ''' Same order-preserving walk as FaderModule4.SeedUpdates.
    ''' </summary>
    Public Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ByVal faderModule As FaderModulePhone)
        For Each singleFader As SingleFader In faderModule.Faders
            For Each seed As String In singleFader.Fader.GetSeeds()
                target.SeedUpdate(seed)
            Next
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
