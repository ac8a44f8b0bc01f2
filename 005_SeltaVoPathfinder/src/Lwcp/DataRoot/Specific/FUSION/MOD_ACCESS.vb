' Builds a button-panel object whose children are numbered BUT objects, and gives name-based
' access to its object-level members. The three-argument constructor fills ObjectChildren at
' creation time. SetPropertyValueByName can write only Name and Id, after cleaning the value with
' LwcpMessageProperty.CleanString, and reports the caller's name in a new list when something
' changed. GetPropertyValueByName returns the identity and collection members and hands every
' other name to the base type.
Imports NLog

Imports SeltaVo.Pathfinder.Lwcp.DataRoot
Imports SeltaVo.Collections.Concurrent.Generic

Namespace Lwcp.DataRoot.Specific.FUSION
    <SeltaVo.Pathfinder.Sap2.SapObject>
    Public Class MOD_ACCESS
        Inherits Generic.ButtonPanel.MOD_ACCESS
        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(MOD_ACCESS).FullName)

#Region " Constructors "

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
        ''' <summary>
        ''' After the base constructor runs, adds btnCount BUT children, each identified by its
        ''' 1-based number as text: btnCount 3 gives "1", "2" and "3" in that order. A count of zero
        ''' or less adds none, because a For loop from 1 to 0 never executes its body.
        ''' </summary>
        Public Sub New(ByVal identifier As String, ByVal btnCount As Int16)
            MyBase.New(identifier)
            For buttonNumber As Integer = 1 To btnCount
                ObjectChildren.Add(New BUT(buttonNumber.ToString))
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Any name other than ObjectName or ObjectId, including ObjectFullName, leaves the object
        ''' untouched and returns an empty list; the base setter is never consulted.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changedProperties As List(Of String)
            Dim hasChanged As Boolean = False
            Dim cleanedValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Name <> cleanedValue Then
                    Name = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> cleanedValue Then
                    Id = cleanedValue
                    hasChanged = True
                End If
            End If

            changedProperties = New List(Of String)
            If hasChanged Then
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing

            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Id

            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Children

            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ObjectProperties
            End If

            ' This is reached for every unmatched name, and also when a matched member such as
            ' Name currently holds Nothing.
            If returnValue Is Nothing Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnValue
        End Function
    End Class
End Namespace
