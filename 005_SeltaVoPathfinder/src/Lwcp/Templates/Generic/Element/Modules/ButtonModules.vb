' Turns ButtonPanel templates into element modules by adding an ElementModuleId, so they can sit
' in an Element's module list next to faders and the monitor. Each constructor lets the base build
' its buttons from moduleId first, then reuses the same string as the numeric id.
Namespace Lwcp.Templates.Generic.Element.Modules
Public Class ButtonAccess4
    Inherits ButtonPanel.ButtonAccess4
    Implements IElementModule

    Public Sub New(moduleId As String)
        MyBase.New(moduleId)
        Dim ElementId As Integer
        ' A non-numeric moduleId leaves the id at its default of 0; for example "3" gives 3 but
        ' "A3" gives 0.
        If Integer.TryParse(moduleId, ElementId) Then m_ElementModuleId = ElementId

    End Sub

    ''' <summary>
    ''' Declared below the constructor, but as a field it already holds 0 when the constructor runs.
    ''' </summary>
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

Public Class ButtonModule10
    Inherits ButtonPanel.ButtonModUser10
    Implements IElementModule

    Public Sub New(moduleId As String, addDisplay As Boolean)
        MyBase.new(moduleId, addDisplay)
        Dim ElementId As Integer
        ' Same parse as ButtonAccess4; addDisplay only decides whether the base adds a DISP child
        ' and has no effect on the id.
        If Integer.TryParse(moduleId, ElementId) Then m_ElementModuleId = ElementId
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

Public Class ButtonModule5
    Inherits ButtonPanel.ButtonModUser5
    Implements IElementModule

    Public Sub New(moduleId As String, addDisplay As Boolean)
        MyBase.new(moduleId, addDisplay)
        Dim ElementId As Integer
        If Integer.TryParse(moduleId, ElementId) Then m_ElementModuleId = ElementId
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
