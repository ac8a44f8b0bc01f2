' Records a virtual router creation that is awaiting its reply. It pairs the transaction id with
' the router.
Imports System.Runtime.CompilerServices
Imports SeltaVo.Pathfinder.PCPConversion.Routers
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Virtual
Imports SeltaVo.Pathfinder.Sap2

Public NotInheritable Class PendingVRouterCreate

    Public Sub New(trxi As String, router As IVirtualRouter)
        Me.Trxi = trxi
        Me.Router = router
        ' Stamped at construction, so the age of an unanswered create can be measured from here.
        Me.CreateAttemptDateTime = DateTimeOffset.Now
    End Sub

    Public Property Trxi As String

    Public Property Router As IVirtualRouter

    Public Property CreateAttemptDateTime As DateTimeOffset

End Class
