' Holds a list of VMODE data roots named "1" up to the requested count and pushes every seed
' string each one reports into the target, vmode by vmode in list order. The instance SeedUpdates
' forwards to the shared overload, which reads the list through VModes.
Namespace Lwcp.Templates.Generic.Engine.Vmode
    Public Class VmodeEngine : Implements ILwcpTemplate

#Region "Constructors"
        Sub New(vmodeCount As Integer)
            For x As Integer = 1 To vmodeCount
                m_VModes.Add(New DataRoot.Specific.ENGINE.VMODE(x.ToString))
            Next x
        End Sub
#End Region

#Region "Methods"
        Shared Sub SeedUpdates(ByRef target As ILwcpRoot, vmodes As VmodeEngine)
            For Each vmode As DataRoot.Specific.ENGINE.VMODE In vmodes.VModes
                For Each seed In vmode.GetSeeds
                    target.SeedUpdate(seed)
                Next
            Next
        End Sub

        Sub SeedUpdates(ByRef target As ILwcpRoot) Implements ILwcpTemplate.SeedUpdates
            SeedUpdates(target, Me)
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' VModes hands out this same list, so entries callers add or remove change what
        ''' SeedUpdates sends.
        ''' </summary>
        Private m_VModes As New List(Of DataRoot.Specific.ENGINE.VMODE)
        ReadOnly Property VModes As List(Of DataRoot.Specific.ENGINE.VMODE)
            Get
                Return m_VModes
            End Get
        End Property
#End Region

    End Class
End Namespace
