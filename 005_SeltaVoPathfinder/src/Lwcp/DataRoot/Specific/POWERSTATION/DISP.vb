' Gives a display element one settable text property, along with name and id, accessed by property
' name over the generic button-panel DISP. Writes are cleaned, stored only on a real change and
' reported back as a list holding the name. Reads resolve local names first and otherwise ask the
' base class.
Imports SeltaVo.Pathfinder.Sap2
Imports NLog

Namespace Lwcp.DataRoot.Specific.POWERSTATION

    <SapObject()>
    Public Class DISP
        Inherits DataRoot.Generic.ButtonPanel.DISP

        ''' <summary>
        ''' Logger named after this type's full name, shared by every instance of the class.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(DISP).FullName)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Only TEXT, ObjectName and ObjectId can change state here. Every other name,
        ''' ObjectFullName included, returns an empty list without calling the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim SendMsg As Boolean = False

            value = LwcpMessageProperty.CleanString(value)


            If String.Equals(PropertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                ' Example: if TEXT is "ON AIR", setting the same text returns an empty list, while
                ' setting "OFF" stores it and returns {"TEXT"}, using the caller's spelling of the
                ' name.
                If TEXT <> value Then
                    TEXT = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectName writes Name; the ObjectFullName branch above matches but stores
                ' nothing.
                If Name <> value Then
                    Name = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> value Then
                    Id = value
                    SendMsg = True
                End If
            End If


            Dim result As New List(Of String)
            ' The returned list is the only signal of a change, so callers that send updates rely
            ' on it being empty when nothing changed.
            If SendMsg = True Then
                result.Add(PropertyName)
            End If
            Return result
        End Function


        ''' <summary>
        ''' The first case-insensitive match wins. Collection names such as ILwcpObject_Properties
        ''' can be read but not set.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing

            If String.Equals(propertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                result = TEXT
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                result = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                result = FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                result = Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                result = Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                result = Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                result = Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                result = ObjectProperties
            End If

            ' Unmatched names, and matched properties currently holding Nothing, are answered by
            ' the base getter.
            If result Is Nothing Then
                result = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return result
        End Function
    End Class
End Namespace
