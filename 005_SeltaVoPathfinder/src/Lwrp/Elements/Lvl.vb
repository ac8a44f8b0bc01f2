' Holds a Lvl element whose behaviour comes from LwrpSurElement. It adds the OCH and ICH element
' names, a shallow copy, and overrides that defer to the base.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements
    ''' <summary>
    ''' Class which holds the principal information of a Lvl for a device. 
    ''' </summary>
    <SapObjectAttribute()>
    Public Class Lvl
        Inherits LwrpSurElement

        Public Sub New()
            MyBase.New()
        End Sub

#Region "Data Members"

        Public Class ElementNames
            Public Shared Property OutputChannels As String = "OCH"
            Public Shared Property InputChannels As String = "ICH"
        End Class

#End Region

#Region "Equals"
        ''' <summary>
        ''' Defines whether the Type has the childTypeAsString
        ''' </summary>
        ''' <param name="element"></param>
        ''' <returns></returns>
        Public Overrides Function ContainsElement(element As Object) As Boolean
            ' Returns True for any argument, Nothing included.
            Return True
        End Function

        Public Overloads Function ShallowCopy() As Lvl
            Return ShallowCopy(Me)
        End Function
        Public Overloads Overrides Function Equals(target As ILwrpIndexedElement) As Boolean
            Return Equals(Me, target)
        End Function

        ''' <summary>
        ''' MemberwiseClone copies each field by reference, so target must not be Nothing.
        ''' </summary>
        Public Overloads Shared Function ShallowCopy(target As Lvl) As Lvl
            Dim returnValue = DirectCast(target.MemberwiseClone(), Lvl)
            Return returnValue
        End Function

        ''' <summary>
        ''' Both accessors only defer to LwrpSurElement.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Return MyBase.SetPropertyValueByName(PropertyName, value)
        End Function
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Return MyBase.GetPropertyValueByName(propertyName)
        End Function
#End Region
    End Class
End Namespace
