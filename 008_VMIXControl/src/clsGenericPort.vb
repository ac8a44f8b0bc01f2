''' <summary>
''' Serves as a base port that implements DataMod.IPort with do-nothing defaults for derived port
''' types to override. Assigning PortInfo stores the new settings first and then passes the previous
''' ones to PortInfoChanged. The Trip methods let derived classes raise the interface events, which
''' Visual Basic allows only from the declaring class.
''' </summary>
Class clsGenericPort
    Implements DataMod.IPort

    Friend Event DataReceived As DataMod.IPort.DataReceivedEventHandler Implements DataMod.IPort.DataReceived
    Friend Event PortStateChanged As DataMod.IPort.PortStateChangedEventHandler Implements DataMod.IPort.PortStateChanged
    Friend Property PortInfo() As clsPortInfo
        Get
            Return prvtPortInfo
        End Get
        Set(ByVal value As clsPortInfo)
            Try
                Dim oldInfo As clsPortInfo = prvtPortInfo
                prvtPortInfo = value
                ' This runs after the new value is stored, so an override sees the new settings
                ' through PortInfo and the old ones in its argument.
                PortInfoChanged(oldInfo)
            Catch ex As Exception
                Throw New Exception("Generic Port Set PortIfno Error - " & Err.Description)
            End Try
        End Set
    End Property
    Private prvtPortInfo As New clsPortInfo
    ''' <summary>
    ''' The accessors are empty, so the base getter returns False and the setter ignores the value
    ''' until a derived port overrides them.
    ''' </summary>
    Friend Overridable Property PortOpen() As Boolean
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Friend Overridable ReadOnly Property PortState() As String
        Get
            Return "Generic Unknown State"
        End Get
    End Property
    Friend Overridable Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1) Implements DataMod.IPort.SendData

    End Sub
    Friend Overridable Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        'Called when Port Info is changed
    End Sub
    Friend Sub TripDataReceived(ByRef strData As String, ByVal lngPortID As Long, Optional ByVal lngSubID As Long = -1)
        RaiseEvent DataReceived(strData, lngPortID, lngSubID)
    End Sub
    Friend Sub TripPortStateChanged(ByRef strState As String, ByVal lngPortID As Long)
        RaiseEvent PortStateChanged(strState, lngPortID)
    End Sub

End Class
