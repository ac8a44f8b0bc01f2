' Typed wrappers over ICustomAttributeProvider: the single-attribute and list lookups funnel into
' the two-argument GetCustomAttributes, and IsDefined forwards to the provider. Overloads without
' an inherited flag pass False, so base members are not searched. None carries the Extension
' attribute, so they are called as module functions.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Reflection
Public Module AttributeExtensions


    <Diagnostics.DebuggerStepThrough()> _
    Public Function GetCustomAttribute(Of T As Attribute)(provider As ICustomAttributeProvider) As T
        Return AttributeExtensions.GetCustomAttribute(Of T)(provider, False)
    End Function


    <Diagnostics.DebuggerStepThrough()> _
    Public Function GetCustomAttribute(Of T As Attribute)(provider As ICustomAttributeProvider, inherited As Boolean) As T
        ' FirstOrDefault yields Nothing when no attribute of type T is applied, rather than
        ' throwing.
        Return AttributeExtensions.GetCustomAttributes(Of T)(provider, inherited).FirstOrDefault
    End Function

    <Diagnostics.DebuggerStepThrough()> _
    Public Function GetCustomAttributes(Of T As Attribute)(provider As ICustomAttributeProvider) As List(Of T)
        Return AttributeExtensions.GetCustomAttributes(Of T)(provider, False)
    End Function


    <Diagnostics.DebuggerStepThrough()> _
    Public Function GetCustomAttributes(Of T As Attribute)(provider As ICustomAttributeProvider, inherited As Boolean) As List(Of T)
        ' The provider returns only attributes assignable to T, so the Cast does not fail; when
        ' none are applied the result is an empty list.
        Return provider.GetCustomAttributes(GetType(T), inherited).Cast(Of T)().ToList
    End Function


    Public Function IsDefined(Of T As Attribute)(provider As ICustomAttributeProvider) As Boolean
        Return provider.IsDefined(GetType(T), False)
    End Function

    Public Function IsDefined(Of T As Attribute)(provider As ICustomAttributeProvider, inherited As Boolean) As Boolean
        Return provider.IsDefined(GetType(T), inherited)
    End Function
End Module
End Namespace
