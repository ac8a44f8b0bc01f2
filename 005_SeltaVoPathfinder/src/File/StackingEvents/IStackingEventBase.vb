' Shared contract for stacking events: a description, a last-modified setter, XML and string
' export, and an untyped clone.
Imports System.Xml.Linq

Namespace File.StackingEvents
    Public Interface IStackingEventBase
        Property Description As String
        ''' <summary>
        ''' Omitting the argument passes Nothing, which for a DateTimeOffset is its structure
        ''' default, not a null.
        ''' </summary>
        Sub Set_LastModified(Optional value As DateTimeOffset = Nothing)
        Function ToXML() As XElement
        Function ToCopy() As String
        Function Clone() As Object

    End Interface
End Namespace
