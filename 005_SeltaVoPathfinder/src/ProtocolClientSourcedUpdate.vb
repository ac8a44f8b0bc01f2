' Pairs a bubbled property-changing update with the string protocol client that sourced it; the
' client may be left as Nothing.
Imports SeltaVo.ComponentModel

Public Class ProtocolClientSourcedUpdate

    Public Property ProtocolClient As IStringProtocolClient
    Public Property Update As IBubblePropertyChangingEventArgs
    Sub New(ByVal update As IBubblePropertyChangingEventArgs, _
            Optional ByVal client As IStringProtocolClient = Nothing)
        Me.Update = update
        Me.ProtocolClient = client
    End Sub
End Class
