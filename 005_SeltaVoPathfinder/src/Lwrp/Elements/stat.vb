' Defines a SAP object for a status element that holds two sub-element slots, typed by empty
' nested classes, with their wire tags in SubElements. SetPropertyValueByName never sets a field,
' so it always returns an empty list. GetPropertyValueByName answers only the shared friendly-name
' key itself and hands every other name to the base lookup.
Option Explicit On
Option Strict On
Option Infer Off


Imports System.Xml.Serialization

Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwrp.Elements

Namespace Lwrp.Elements
<SapObjectAttribute>
Public Class Stat
    Inherits SeltaVo.Pathfinder.Sap2.SapObject

#Region "Sub Elements"
    Public Property InputChannel As Ich

    Public Property Destination As Dst

    Public Class SubElements
        ''' <summary>
        ''' These are the wire tags matching the two sub-element properties above.
        ''' </summary>
        Public Shared Property InputChannel As String = "ICH"
        Public Shared Property Destination As String = "DST"
    End Class

    Public Class Ich
    End Class

    Public Class Dst
    End Class
#End Region

#Region "Constructor"
    Public Sub New()

    End Sub
#End Region

#Region "Methods"
    Public Overloads Function ShallowCopy() As Stat
        Return ShallowCopy(Me)
    End Function

    ''' <summary>
    ''' A Nothing target throws here; the clone shares the InputChannel and Destination instances
    ''' with the original.
    ''' </summary>
    Public Overloads Shared Function ShallowCopy(ByVal target As Stat) As Stat
        ' Create new instance
        Return DirectCast(target.MemberwiseClone(), Stat)
    End Function

#End Region


#Region "ISapObject"
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
        Dim PropertyChanged As Boolean = False
        Dim DataItem As String = Lwcp.LwcpMessageProperty.CleanString(value)

        Dim SetMessageList As List(Of String) = New List(Of String)
        ' PropertyChanged stays False, so callers always receive an empty list.
        If (PropertyChanged = True) Then SetMessageList.Add(PropertyName)
        Return SetMessageList
    End Function

    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        Dim RetObj As Object = Nothing

        If (String.Equals(propertyName, SeltaVo.Pathfinder.Sap2.SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase)) Then
            RetObj = Me.FriendlyName
        End If

        If (RetObj Is Nothing) Then
            ' Unmatched names go to the base helper GetBasePropertyValueByName, not to an
            ' override.
            RetObj = MyBase.GetBasePropertyValueByName(propertyName)
        End If

        Return RetObj
    End Function
#End Region
End Class
End Namespace
