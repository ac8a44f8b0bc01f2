' Adds name lookups to Sap2 object lists of user panel properties and controls. Each lookup scans
' the list in order and compares names case-insensitively. It returns the first match, so the
' earliest item wins on duplicate names. It returns Nothing when nothing matches, including on an
' empty list.
Imports System.Runtime.CompilerServices
Imports SeltaVo.Pathfinder.PCPConversion.UserPanels.Controls

Namespace UserPanels
Module ListExtensions
    <Extension()> _
    Public Function GetProperty(target As Sap2.SapObjectList(Of UserPanelProperty), propertyName As String) As UserPanelProperty
        Dim foundProperty As UserPanelProperty = Nothing
        For Each item As UserPanelProperty In target
            If String.Equals(item.Name, propertyName, StringComparison.OrdinalIgnoreCase) Then
                foundProperty = item
                Exit For
            End If
        Next
        Return foundProperty
    End Function
    <Extension()> _
    Public Function GetControl(target As Sap2.SapObjectList(Of Controls.IUserControl), controlName As String) As Controls.IUserControl
        Dim control As Controls.IUserControl = Nothing
        For Each item As Controls.IUserControl In target
            If String.Equals(item.Name, controlName, StringComparison.OrdinalIgnoreCase) Then
                control = item
                Exit For
            End If
        Next
        Return control
    End Function
End Module
End Namespace
