' Holds an indexed list of Gpo sub-elements and makes it reachable by name through the base type's
' lookup methods. Add and remove notifications from that list are handed straight to the base
' class's _SubObjectAdded and _SubObjectRemoved, so changes to the list surface as this element's
' own sub-object events.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements
    <SapObjectAttribute()> Public Class Cfg
        Inherits LwrpSurElement

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below receive this list's add and remove
        ''' notifications; it is assigned in the constructor and exposed only through a read-only
        ''' property.
        ''' </summary>
        Private WithEvents m_Gpo As LwrpIndexedElementList(Of SubElements.Cfg.Gpo)

#Region "Properties"

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", ""), SapSubObjectList(New Type() {GetType(SubElements.Cfg.Gpo)})> Public ReadOnly Property Gpo As LwrpIndexedElementList(Of SubElements.Cfg.Gpo)
            Get
                Return m_Gpo
            End Get
        End Property

#End Region 'Properties

        Public Sub New()
            m_Gpo = New LwrpIndexedElementList(Of SubElements.Cfg.Gpo)
        End Sub

        ''' <summary>
        ''' True only when element is a Gpo instance already in the list; any other type, including
        ''' Nothing, fails the TryCast, and AndAlso then skips the Contains call and returns False.
        ''' </summary>
        Public Overrides Function ContainsElement(ByVal element As Object) As Boolean
            Dim returnValue As Boolean = True
            Dim target As SubElements.Cfg.Gpo = TryCast(element, SubElements.Cfg.Gpo)
            returnValue = returnValue AndAlso target IsNot Nothing
            returnValue = returnValue AndAlso Gpo.Contains(target)
            Return returnValue
        End Function

        Private Sub m_Gpo_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Gpo.SubObjectAdded
            _SubObjectAdded(sender, e)
        End Sub

        Private Sub m_Gpo_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Gpo.SubObjectRemoved
            _SubObjectRemoved(sender, e)
        End Sub

        Public Function ShallowCopy() As Cfg
            Return ShallowCopy(Me)
        End Function

        Public Overrides Function Equals(target As ILwrpIndexedElement) As Boolean
            Return Object.Equals(Me, target)
        End Function

        ''' <summary>
        ''' Extends the base map with the Gpo list under the key "Gpo", the same name
        ''' GetPropertyValueByName matches.
        ''' </summary>
        Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, System.Collections.IEnumerable)
            Dim returnValue As Dictionary(Of String, System.Collections.IEnumerable) = MyBase.GetSapSubObjectLists()
            returnValue.Add("Gpo", Me.Gpo)
            Return returnValue
        End Function

        ''' <summary>
        ''' MemberwiseClone copies field references, so the copy shares the same Gpo list instance
        ''' with the original, and an item added to one list shows in both.
        ''' </summary>
        Public Shared Function ShallowCopy(target As Cfg) As Cfg
            Dim returnValue As Cfg = CType(target.MemberwiseClone(), Cfg)
            Return returnValue
        End Function

        Public Overrides Function GetSapObjectName() As String
            Return Me.GetType.Name
        End Function

        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim returnValue As Boolean = False
            Dim stringValue As String = Lwcp.LwcpMessageProperty.CleanString(value)
            Dim returnProperties As New List(Of String)
            If returnValue Then
                returnProperties.Add(PropertyName)
            End If
            Return returnProperties
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' The match ignores case, and because the constructor always creates the list, a "Gpo"
            ' request never falls through to the base lookup.
            If String.Equals(propertyName, "Gpo", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Gpo
            End If
            If returnValue Is Nothing Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function

#Region "Class ElementNames"

        Public Class ElementNames

#Region "Properties"

            ''' <summary>
            ''' Holds the upper-case text "GPO", which differs in case from the "Gpo" key used by
            ''' the lookup methods above.
            ''' </summary>
            Public Shared Property Gpo As String = "GPO"

#End Region 'Properties

        End Class

#End Region 'Class ElementNames


    End Class
End Namespace
