' Base port for DataMod.IPort whose open, send and state members do nothing or return fixed
' defaults until a subclass overrides them. Subclasses report incoming data and state changes
' through TripDataReceived and TripPortStateChanged, because a derived class cannot raise this
' class's events itself. Assigning PortInfo stores the new settings first and then passes the
' previous ones to the overridable PortInfoChanged, so an override can compare old and new.
' RaiseEventSafe calls each handler of a delegate, marshalling to the owning thread where the
' target requires it.
Imports System.ComponentModel

Class clsGenericPort
    Implements DataMod.IPort

#Region " ***** EVENTS ***** "

    'event that this class fires when data is received
    Friend Event DataReceived(ByRef strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long) Implements DataMod.IPort.DataReceived
    ' event that this class fires when the port state changes
    Friend Event PortStateChanged(ByRef strState As String, ByVal lngPortID As Long) Implements DataMod.IPort.PortStateChanged

#End Region

    Public Sub New()
        ' Starts with an empty clsPortInfo so PortInfo returns an object before any assignment.
        prvtPortInfo = New clsPortInfo
    End Sub

    Friend Overridable Property PortOpen() As Boolean
        Get
            Dim dummy As Boolean
            ' An unassigned Boolean, so the base port always reports False and ignores
            ' assignments.
            Return dummy
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Friend Overridable Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1) Implements DataMod.IPort.SendData

    End Sub

    Friend Overridable ReadOnly Property PortState() As String Implements DataMod.IPort.PortState
        Get
            Return "Generic Unknown State"
        End Get
    End Property

    Friend Property PortInfo() As clsPortInfo Implements DataMod.IPort.PortInfo
        Get
            Return prvtPortInfo
        End Get
        Set(ByVal value As clsPortInfo)
            Try
                Dim prevInfo As clsPortInfo
                prevInfo = prvtPortInfo
                'set private property to the new value
                prvtPortInfo = value
                'call PortInfoChanged event
                PortInfoChanged(prevInfo)
            Catch
                ' Rethrows with only the caught error's message text; the original exception is
                ' not attached.
                Throw New Exception("Generic Port Set PortIfno Error - " & Err.Description)
            End Try
        End Set
    End Property

    Friend Overridable Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)

    End Sub

    Friend Sub TripDataReceived(ByRef strData As String, ByVal lngPortID As Long, Optional ByVal lngSubID As Long = -1)
        RaiseEvent DataReceived(strData, lngPortID, lngSubID)
    End Sub

    Friend Sub TripPortStateChanged(ByRef strState As String, ByVal lngPortID As Long)
        RaiseEvent PortStateChanged(strState, lngPortID)
    End Sub

    Private Sub RaiseEventSafe(ByVal ev As [Delegate], ByRef args() As Object)
        If Not ev Is Nothing Then
            For Each d As [Delegate] In ev.GetInvocationList()
                ' Used to see if the invoke was actually called.
                Dim eventWasCalled As Boolean = False
                Try
                    Dim obj As ISynchronizeInvoke = _
                      CType(d.Target, ISynchronizeInvoke)
                    ' Handlers whose target is a synchronizing object needing a cross-thread call
                    ' go through Invoke; all others run directly on this thread.
                    If (obj IsNot Nothing) AndAlso _
                      obj.InvokeRequired Then
                        eventWasCalled = True
                        'The use of dynamic invoke allows for an optional parameter array 
                        'for when there not much need to use specific types. 
                        obj.Invoke(d, args)
                    Else
                        eventWasCalled = True
                        d.DynamicInvoke(args)
                    End If
                Catch ex As Exception
                    ' Only a failure before invocation, such as a target that cannot be cast to
                    ' ISynchronizeInvoke, leads to a direct call here; exceptions thrown by a
                    ' handler itself are swallowed.
                    If Not eventWasCalled Then
                        d.DynamicInvoke(args)
                    End If
                End Try
            Next
        End If
    End Sub

    Private prvtPortInfo As clsPortInfo

End Class
