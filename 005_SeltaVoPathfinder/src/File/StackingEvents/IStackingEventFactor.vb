' Defines a stacking event factor: an indexed, typed item with a role, a set of named string
' traits read and written by name, and two ways to change its type.
Namespace File.StackingEvents
    Public Interface IStackingEventFactor
        Inherits IStackingEventBase

        ReadOnly Property Index As Integer
        ReadOnly Property Type As String
        ReadOnly Property Role As StackingEventFactorBaseRole
        ''' <summary>
        ''' Unlike the read-only Role, FullRole is writable and uses the finer
        ''' StackingEventFactorFullRole values.
        ''' </summary>
        Property FullRole As StackingEventFactorFullRole

        Function GetTraits(Optional matchString As String = "*") As List(Of String)
        Function GetTrait(ByVal name As String) As String
        Function SetTrait(ByVal name As String, ByVal value As String) As Boolean

        ''' <summary>
        ''' The type can be given as a string or as a StackingEventFactorType; discardedProperties
        ''' is an optional string-to-string dictionary that defaults to Nothing.
        ''' </summary>
        Function RedefineFactorType(ByVal newType As String, Optional discardedProperties As Dictionary(Of String, String) = Nothing) As Boolean
        Function RedefineFactorType(ByVal newType As StackingEventFactorType, Optional discardedProperties As Dictionary(Of String, String) = Nothing) As Boolean

        ''' <summary>
        ''' CloneFactor returns the factor interface, whereas Clone from the base returns Object and
        ''' needs a cast.
        ''' </summary>
        Function CloneFactor() As IStackingEventFactor
    End Interface
End Namespace
