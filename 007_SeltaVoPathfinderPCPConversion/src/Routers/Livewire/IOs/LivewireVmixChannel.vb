Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire.IOs
    ''' <summary>Represents the IO on a virtual mixing console typically named derivitives(delayed variations) of Router.vmix.1.s.In001
    ''' They will be attached to the various siutions on the console and are not the physical location where the SID, PC, AP, etc
    ''' record rather they are the logical locations.</summary>
    ''' <remarks></remarks>
    <SapObjectAttribute()>
    Public Class LivewireVmixChannel
        Inherits MixingDestination

        ''' <summary>
        ''' Input on a virtual mixing console. It adds a State string and reports fader gain under
        ''' VMIX_FADER_GAIN. Every constructor sets State to empty so a later real state counts as a
        ''' change.
        ''' </summary>
        Sub New()

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_State = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Sub New(id As Integer, name As String)
            MyBase.New(id, name)
            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_State = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        Sub New(id As Integer, name As String, description As String)
            MyBase.New(id, name, description)
            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_State = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

#Region ".  Variable Declaration   ."
        ''' <summary>The state of the object. Valid values: Running (Stereo), Running (Mono), Waiting, Disarmed.</summary>
        Private m_State As String

        ''' <summary>Name of the SAP property this class uses to expose the state oif the console</summary>
        Public Shared sm_State_PropertyName As String = "State"
#End Region

#Region ".  Properties   ."


        ''' <summary>The state of the object. Valid values: Running (Stereo), Running (Mono), Waiting, Disarmed.</summary>
        Public Property State As String
            Get
                Dim returnValue As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then

                    returnValue = m_State
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(value As String)
                Dim wasChanged As Boolean = False
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    ' VB string comparison treats Nothing and "" as equal, so clearing an empty
                    ' state raises no event.
                    If (m_State <> value) Then
                        m_State = value
                        wasChanged = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If (wasChanged) Then
                    ' The event is raised outside the lock and is named by VMIX_STATE, not by
                    ' sm_State_PropertyName.
                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, VMIX_STATE))
                End If

            End Set
        End Property

        ''' <summary>Name of the SAP 2 property used for fade gain.</summary>
        Public Overrides ReadOnly Property GainSapPropertyName As String
            Get
                Return VMIX_FADER_GAIN
            End Get
        End Property
#End Region

#Region ".  Methods   ."

        ''' <summary>
        ''' Sets a property value by the name of a property.
        ''' Message Format sent  MESSAGE value
        '''                      GAIN:LEVEL value
        '''                      GAIN:MUTE value
        '''                      KEY:KEYPRESSED value
        ''' </summary>
        ''' <param name="PropertyName">Name of property to set.</param>
        ''' <param name="value">New value for property.  May be empty string but not nothing (null).</param>
        ''' <returns>A list of properties that where changed as a result of this action.</returns>
        ''' <remarks>
        ''' A property that is not mapable to a property will cause the most derived class's (most
        ''' descendant) ApplyPropertiesImplementation method to be invoked with no properties changes. 
        ''' Failure to call his method will result in the retained value to not be set into place and 
        ''' lost once GC claims the object.
        ''' </remarks>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            ' Only the name in VMIX_STATE is handled here, matched without regard to case and
            ' compared after cleaning. Anything else, or an unchanged state, goes to
            ' MixingDestination with the raw value.
            Dim returnValue As New List(Of String)
            Dim wasChanged As Boolean = False
            Dim incomingValue As String = LwcpMessageProperty.CleanString(value)

            If (String.Equals(PropertyName, VMIX_STATE, StringComparison.OrdinalIgnoreCase)) Then
                If (Me.State <> incomingValue) Then
                    Me.State = incomingValue
                    wasChanged = True
                End If
            End If
            If (wasChanged) Then
                returnValue.Add(PropertyName)
            Else
                If (returnValue.Count = 0) Then
                    returnValue = MyBase.SetPropertyValueByName(PropertyName, value)
                End If
            End If

            Return returnValue
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' State is Nothing only if Nothing was assigned to it. In that case, and for names not
            ' matched here, the base class answers.
            If (String.Equals(propertyName, VMIX_STATE, StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.State
            ElseIf (String.Equals(propertyName, "GainSapPropertyName", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.GainSapPropertyName
            End If
            If (returnValue Is Nothing) Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function
#End Region

    End Class
End Namespace
