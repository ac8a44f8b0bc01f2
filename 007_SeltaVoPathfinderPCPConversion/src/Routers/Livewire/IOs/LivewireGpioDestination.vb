' Defines the GPIO variant of a Livewire destination. It adds no state of its own and relies on
' LivewireDestination for routing, lock and property handling.
Imports SeltaVo.Pathfinder.Sap2
Namespace Routers.Livewire.IOs
    ''' <summary>
    ''' Represents a Livewire GPIO Destination.
    ''' </summary>
    <SapObject()>
    Public Class LivewireGpioDestination
        Inherits LivewireDestination

#Region "Constructor"
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String)
            MyBase.New(id, name)
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal description As String)
            MyBase.New(id, name, description)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' The base processes the message first. "address" is matched here, but nothing is stored
        ''' from it, so the loop changes no state.
        ''' </summary>
        Public Overrides Sub ProcessSapIoMessage(ByVal message As SapMessage)
            MyBase.ProcessSapIoMessage(message)

            If String.Equals(message.ObjectPath, SapPath.ObjectPath, StringComparison.OrdinalIgnoreCase) Then
                For Each prop As SapMessageProperty In message.GetPropertyList.Values
                    Select Case prop.Name.ToLower
                        Case "address"
                    End Select
                Next
            End If

        End Sub
#End Region


    End Class
End Namespace
