' A local loop client, published as a SAP object, that passes messages from a service root to
' subscribers of RedirectMessageRx. RedirectMessageFromServiceRoot is the entry point and raises
' that event with this client as sender. Property reads answer the client's own connection-related
' names first and defer everything else to the base class.
Imports SeltaVo.Pathfinder.Lwcp

Namespace Sap2
    <SeltaVo.Pathfinder.Sap2.SapObjectAttribute()>
    Public Class SapRedirectorClient
        Inherits Internal.LocalLoopClient
        Implements ISapRedirectorClient


        Public Event RedirectMessageRx(sender As Object, e As SapRedirectMessageRxEventArgs) Implements ISapRedirectorClient.RedirectMessageRx
        Private Sub OnRedirectMessageRx(ByVal e As SapRedirectMessageRxEventArgs)

            RaiseEvent RedirectMessageRx(Me, e)
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' The event is raised synchronously on the caller's thread, so this returns only after
        ''' every RedirectMessageRx handler has run.
        ''' </summary>
        Public Sub RedirectMessageFromServiceRoot(ByVal e As SapRedirectMessageRxEventArgs)
            OnRedirectMessageRx(e)
        End Sub

        ''' <summary>
        ''' Returns the names of properties that were not set. PropertyName is added only when re is
        ''' True, and nothing here sets re, so the list comes back empty.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim re As Boolean = False
            Dim ProcessedValueString As String
            ProcessedValueString = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "ReceiveBuffer", StringComparison.OrdinalIgnoreCase) Then
            End If
            Dim propertiesNotSet As New List(Of String)

            If re Then
                propertiesNotSet.Add(PropertyName)
            End If
            Return propertiesNotSet
        End Function


        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim re As Object = Nothing
            ' Names are compared case-insensitively, and the first matching branch supplies the
            ' value.
            If String.Equals(propertyName, "Settings", StringComparison.OrdinalIgnoreCase) Then
                re = Me.Settings
            ElseIf String.Equals(propertyName, "Connected", StringComparison.OrdinalIgnoreCase) Then
                re = Me.Connected
            ElseIf String.Equals(propertyName, "Id", StringComparison.OrdinalIgnoreCase) Then
                re = Me.Id
            ElseIf String.Equals(propertyName, "Connection", StringComparison.OrdinalIgnoreCase) Then
                re = Me.Connection
            ElseIf String.Equals(propertyName, "Direction", StringComparison.OrdinalIgnoreCase) Then
                re = Me.Direction
            ElseIf String.Equals(propertyName, "Login_Required", StringComparison.OrdinalIgnoreCase) Then
                re = Me.Login_Required
            ElseIf String.Equals(propertyName, "Login_Submitted", StringComparison.OrdinalIgnoreCase) Then
                re = Me.Login_Submitted
            ElseIf String.Equals(propertyName, "Encoding", StringComparison.OrdinalIgnoreCase) Then
                re = Me.Encoding
            End If
            ' The base lookup also runs when a matched property's own value is Nothing, for
            ' example a Connection that is not assigned, so the base class may answer for that
            ' name instead.
            If re Is Nothing Then
                re = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return re
        End Function

    End Class
End Namespace
