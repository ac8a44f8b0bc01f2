' Describes a mount point by its path, with the ISapObject starting as Nothing and a flag that
' defaults to False. SapMountPointList is a SapObjectList of ISapObject that only forwards its
' constructors.
Namespace Sap2
    Public Class SapMountPoint
        Public Property MountPoint As ISapObject
        Public Property MountPointPath As String
        Public Property SetRequiresSapMessage As Boolean

        Public Sub New(mountPointPath As String)
            Me.MountPoint = Nothing
            Me.MountPointPath = mountPointPath
            Me.SetRequiresSapMessage = False
        End Sub

        Public Sub New(mountPointPath As String, setRequiresSapMessage As Boolean)
            ' Chaining sets MountPoint to Nothing and the flag to False first. The next line then
            ' overwrites the flag.
            Me.new(mountPointPath)
            Me.SetRequiresSapMessage = setRequiresSapMessage
        End Sub

    End Class


    Public Class SapMountPointList
        Inherits SapObjectList(Of ISapObject)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' appendSelf is passed to the base list unchanged.
        ''' </summary>
        Public Sub New(appendSelf As Boolean)
            MyBase.New(appendSelf)
        End Sub


    End Class
End Namespace
