' An Lwrp element exposed as a Sap2 object, with its Lwrp name, two dictionaries translating
' between attribute names and property names in each direction, and a builder for the change
' command string.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp
    Public Interface ILwrpElement
        Inherits ISapObject

        Function GetLwrpName() As String

        ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String)
        ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)

        Function GenerateLwrpChangeCommand(ByVal propertyName As String, ByVal propertyValue As String) As String

    End Interface
End Namespace
