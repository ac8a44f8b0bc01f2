''' <summary>
''' Event data for a removed item, set when the object is built and replaceable later through the
''' writable Item property.
''' </summary>
Public Class RemovedItemEventArgs(Of T)
    Inherits EventArgs
    Private m_Item As T
    Public Property Item As T
        Get
            Return m_Item
        End Get
        Set(ByVal value As T)
            m_Item = value
        End Set
    End Property
    Public Sub New(ByVal item As T)
        m_Item = item
    End Sub
End Class
