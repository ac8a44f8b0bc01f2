Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements
    ''' <summary>
    ''' An element that holds sub-elements (CFG holds CFG GPO n, LVL holds the levels): it has no
    ''' attributes of its own, and prints the lists it holds.
    ''' </summary>
    <SapObjectAttribute()>
    Public MustInherit Class LwrpSurElement
        Inherits LwrpElement

        ''' <summary>
        ''' One shared, empty, case-insensitive map serves as both lookups for every subclass. A
        ''' surrounding element therefore maps no attribute to a property and no property to an
        ''' attribute, and anything added to this map would show up in all subclasses.
        ''' </summary>
        Private Shared ReadOnly sm_NoAttributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public MustOverride Function ContainsElement(element As Object) As Boolean

        ''' <summary>
        ''' Object.Equals calls this object's Equals(Object). Unless that method is overridden, this
        ''' is reference equality.
        ''' </summary>
        Public Overridable Overloads Function Equals(target As ILwrpIndexedElement) As Boolean
            Return Object.Equals(Me, target)
        End Function

        Public Overrides ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String)
            Get
                Return sm_NoAttributes
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)
            Get
                Return sm_NoAttributes
            End Get
        End Property

        Public Overrides Function GetLwrpName() As String
            ' The LWRP name is the class name in upper case, so a class named Cfg prints as CFG.
            Return Me.GetType.Name.ToUpperInvariant
        End Function

        Public Overrides Function ToString() As String
            Dim returnValue As String = String.Empty
            ' Only the sub-object lists that are ILwrpIndexedElementList are printed, one after
            ' another with nothing between them. With none, the result is empty text.
            For Each elementList In GetSapSubObjectLists().Values.OfType(Of ILwrpIndexedElementList)()
                returnValue &= elementList.ToString()
            Next
            Return returnValue
        End Function
    End Class
End Namespace
