' An interpreter that also carries a settable Reconnector.
Imports SeltaVo.Pathfinder.Drivers

Public Interface IReconnectingInterpreter
    Inherits IInterpreter

    Property Reconnector As Reconnector

End Interface
