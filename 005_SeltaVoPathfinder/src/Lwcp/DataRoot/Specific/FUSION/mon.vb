' Specializes the generic element mon with pass-through constructors only, so every property read
' and write uses the inherited implementation unchanged.
Imports NLog

Imports SeltaVo.Pathfinder.Lwcp.DataRoot

Namespace Lwcp.DataRoot.Specific.FUSION
    <SeltaVo.Pathfinder.Sap2.SapObject>
    Public Class mon
        Inherits Generic.Element.mon
        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(mon).FullName)

#Region " Constructors "
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
#End Region

    End Class
End Namespace
