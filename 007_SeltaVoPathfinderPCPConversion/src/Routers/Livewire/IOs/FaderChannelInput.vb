' Models an Element fader input as a mixing destination that adds the string values On_State and
' Asg_PGM1 to Asg_PGM4 to the inherited gain and routing data. Each of the five values lives in a
' private field guarded by the inherited m_ThreadLocker. Getters take the read lock. Setters take
' the write lock, compare and store, and then call OnRouterIoChanged after releasing it.
' SetPropertyValueByName and GetPropertyValueByName map incoming SAP property names onto these
' properties and hand every other name to MixingDestination.
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire.IOs

    ''' <summary>
    ''' Created from VMixChannel.  This is an Element Fader (VDF and FDR) type, with constructors and fields for Elements.
    ''' May have to be subclassed when Termination Panel object comes about.
    ''' </summary>
    <SapObject>
    Public Class FaderChannelInput
        Inherits MixingDestination

#Region " New "

        ''' <summary>
        ''' All constructors set the five strings to String.Empty under the write lock, asking with
        ''' -1 instead of m_ThreadLockerWaitTime. The empty value matters later, because
        ''' GetPropertyValueByName only falls back to the base when a value is Nothing.
        ''' </summary>
        Public Sub New()
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_On_State = String.Empty
                Me.m_Asg_PGM1 = String.Empty
                Me.m_Asg_PGM2 = String.Empty
                Me.m_Asg_PGM3 = String.Empty
                Me.m_Asg_PGM4 = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()

            End If

        End Sub

        ''' <summary>
        ''' Makes gain on this fader addressed under ELEMENT_FADER_GAIN rather than an inherited SAP
        ''' property name.
        ''' </summary>
        Public Overrides ReadOnly Property GainSapPropertyName As String
            Get
                Return ELEMENT_FADER_GAIN
            End Get
        End Property

        ''' <summary>
        ''' Same field setup as the parameterless constructor, after the base constructor has taken
        ''' id and name.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal name As String)
            MyBase.New(id, name)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_On_State = String.Empty
                Me.m_Asg_PGM1 = String.Empty
                Me.m_Asg_PGM2 = String.Empty
                Me.m_Asg_PGM3 = String.Empty
                Me.m_Asg_PGM4 = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()

            End If

        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal description As String)
            MyBase.New(id, name, description)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_On_State = String.Empty
                Me.m_Asg_PGM1 = String.Empty
                Me.m_Asg_PGM2 = String.Empty
                Me.m_Asg_PGM3 = String.Empty
                Me.m_Asg_PGM4 = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()

            End If

        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Event property name for On_State changes; the Asg_PGM setters instead report under the
        ''' ELEMENT_ASG_PGM constants, not their own sm_ fields.
        ''' </summary>
        Public Shared sm_On_State_PropertyName As String = "On_State"
        Private m_On_State As String
        Public Property On_State As String
            Get
                ' If the read lock is not obtained within m_ThreadLockerWaitTime, String.Empty is
                ' returned in place of the stored value.
                Dim value As String = String.Empty

                If Me.m_ThreadLocker.TryEnterReadLock(Me.m_ThreadLockerWaitTime) Then
                    value = Me.m_On_State
                    Me.m_ThreadLocker.ExitReadLock()

                End If

                Return value

            End Get
            Set(value As String)
                ' Compare and store happen under one write lock, so only a real change raises the
                ' event; setting the same string twice raises it once. The event fires after the
                ' lock is released, so handlers run outside it. If the write lock times out, the
                ' value is dropped and no event fires.
                Dim sendUpdate As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(Me.m_ThreadLockerWaitTime) Then

                    If Not String.Equals(Me.m_On_State, value) Then
                        Me.m_On_State = value
                        sendUpdate = True

                    End If

                    Me.m_ThreadLocker.ExitWriteLock()

                End If

                If sendUpdate Then
                    Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, sm_On_State_PropertyName))

                End If

            End Set
        End Property

        ''' <summary>
        ''' Asg_PGM1 follows the On_State pattern exactly, with its own field.
        ''' </summary>
        Public Shared sm_Asg_PGM1_PropertyName As String = "Asg_PGM1"
        Private m_Asg_PGM1 As String
        Public Property Asg_PGM1 As String
            Get
                Dim value As String = String.Empty

                If Me.m_ThreadLocker.TryEnterReadLock(Me.m_ThreadLockerWaitTime) Then
                    value = Me.m_Asg_PGM1
                    Me.m_ThreadLocker.ExitReadLock()

                End If

                Return value

            End Get
            Set(value As String)
                Dim sendUpdate As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(Me.m_ThreadLockerWaitTime) Then

                    If Not String.Equals(Me.m_Asg_PGM1, value) Then
                        Me.m_Asg_PGM1 = value
                        sendUpdate = True

                    End If

                    Me.m_ThreadLocker.ExitWriteLock()

                End If

                If sendUpdate Then
                    ' Changes are reported under ELEMENT_ASG_PGM_1, the same name
                    ' SetPropertyValueByName matches, so a SAP write and its change event carry
                    ' one name.
                    Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, ELEMENT_ASG_PGM_1))

                End If

            End Set
        End Property

        ''' <summary>
        ''' Asg_PGM2 through Asg_PGM4 repeat the Asg_PGM1 pattern, each with its own field and
        ''' ELEMENT_ASG_PGM constant.
        ''' </summary>
        Public Shared sm_Asg_PGM2_PropertyName As String = "Asg_PGM2"
        Private m_Asg_PGM2 As String
        Public Property Asg_PGM2 As String
            Get
                Dim value As String = String.Empty

                If Me.m_ThreadLocker.TryEnterReadLock(Me.m_ThreadLockerWaitTime) Then
                    value = Me.m_Asg_PGM2
                    Me.m_ThreadLocker.ExitReadLock()

                End If

                Return value

            End Get
            Set(value As String)
                Dim sendUpdate As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(Me.m_ThreadLockerWaitTime) Then

                    If Not String.Equals(Me.m_Asg_PGM2, value) Then
                        Me.m_Asg_PGM2 = value
                        sendUpdate = True

                    End If

                    Me.m_ThreadLocker.ExitWriteLock()

                End If

                If sendUpdate Then
                    Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, ELEMENT_ASG_PGM_2))

                End If

            End Set
        End Property

        Public Shared sm_Asg_PGM3_PropertyName As String = "Asg_PGM3"
        Private m_Asg_PGM3 As String
        Public Property Asg_PGM3 As String
            Get
                Dim value As String = String.Empty

                If Me.m_ThreadLocker.TryEnterReadLock(Me.m_ThreadLockerWaitTime) Then
                    value = Me.m_Asg_PGM3
                    Me.m_ThreadLocker.ExitReadLock()

                End If

                Return value

            End Get
            Set(value As String)
                Dim sendUpdate As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(Me.m_ThreadLockerWaitTime) Then

                    If Not String.Equals(Me.m_Asg_PGM3, value) Then
                        Me.m_Asg_PGM3 = value
                        sendUpdate = True

                    End If

                    Me.m_ThreadLocker.ExitWriteLock()

                End If

                If sendUpdate Then
                    Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, ELEMENT_ASG_PGM_3))

                End If

            End Set
        End Property

        Public Shared sm_Asg_PGM4_PropertyName As String = "Asg_PGM4"
        Private m_Asg_PGM4 As String
        Public Property Asg_PGM4 As String
            Get
                Dim value As String = String.Empty

                If Me.m_ThreadLocker.TryEnterReadLock(Me.m_ThreadLockerWaitTime) Then
                    value = Me.m_Asg_PGM4
                    Me.m_ThreadLocker.ExitReadLock()

                End If

                Return value

            End Get
            Set(value As String)
                Dim sendUpdate As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(Me.m_ThreadLockerWaitTime) Then

                    If Not String.Equals(Me.m_Asg_PGM4, value) Then
                        Me.m_Asg_PGM4 = value
                        sendUpdate = True

                    End If

                    Me.m_ThreadLocker.ExitWriteLock()

                End If

                If sendUpdate Then
                    Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, ELEMENT_ASG_PGM_4))

                End If

            End Set
        End Property

#End Region

#Region " Event Overrides "

        ''' <summary>
        ''' Reports the inherited Gain unchanged as the PCP gain value; no scaling or range check is
        ''' applied here.
        ''' </summary>
        Public Overrides Function GetPcpGainValue() As Single
            Dim value As Single = 0
            value = Me.Gain
            Return value

        End Function

#End Region

#Region " SAP : Receive Data "

        ''' <summary>
        ''' Names match without regard to case, so "on_state" sets On_State. Values are cleaned with
        ''' LwcpMessageProperty.CleanString before being compared and stored, but MixingDestination
        ''' receives the raw value.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changedProperties As New List(Of String)()
            Dim hasChanged As Boolean = False

            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "On_State", StringComparison.OrdinalIgnoreCase) Then
                ' Comparing through the getter avoids taking the write lock when nothing changed;
                ' the setter repeats the check under the lock before raising its event.
                If On_State <> cleanValue Then
                    On_State = cleanValue
                    hasChanged = True

                End If

            ElseIf String.Equals(PropertyName, ELEMENT_ASG_PGM_1, StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM1 <> cleanValue Then
                    Asg_PGM1 = cleanValue
                    hasChanged = True

                End If

            ElseIf String.Equals(PropertyName, ELEMENT_ASG_PGM_2, StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM2 <> cleanValue Then
                    Asg_PGM2 = cleanValue
                    hasChanged = True

                End If

            ElseIf String.Equals(PropertyName, ELEMENT_ASG_PGM_3, StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM3 <> cleanValue Then
                    Asg_PGM3 = cleanValue
                    hasChanged = True

                End If

            ElseIf String.Equals(PropertyName, ELEMENT_ASG_PGM_4, StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM4 <> cleanValue Then
                    Asg_PGM4 = cleanValue
                    hasChanged = True

                End If

            End If

            ' A changed value reports the name as received. A matched name with an unchanged value
            ' also falls through to MixingDestination. For example, On_State "1" written again as
            ' "1" yields whatever list the base returns for "On_State".
            If hasChanged Then
                changedProperties.Add(PropertyName)

            ElseIf changedProperties.Count = 0 Then
                changedProperties = MyBase.SetPropertyValueByName(PropertyName, value)

            End If

            Return changedProperties

        End Function

        ''' <summary>
        ''' Returns the local string for the five names. These fields start as String.Empty, and the
        ''' getters return String.Empty on a lock timeout. So the base is only asked for one of
        ''' these names if its field was set to Nothing.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim value As Object = Nothing

            If String.Equals(propertyName, "On_State", StringComparison.OrdinalIgnoreCase) Then
                value = Me.On_State
            ElseIf String.Equals(propertyName, ELEMENT_ASG_PGM_1, StringComparison.OrdinalIgnoreCase) Then
                value = Me.Asg_PGM1
            ElseIf String.Equals(propertyName, ELEMENT_ASG_PGM_2, StringComparison.OrdinalIgnoreCase) Then
                value = Me.Asg_PGM2
            ElseIf String.Equals(propertyName, ELEMENT_ASG_PGM_3, StringComparison.OrdinalIgnoreCase) Then
                value = Me.Asg_PGM3
            ElseIf String.Equals(propertyName, ELEMENT_ASG_PGM_4, StringComparison.OrdinalIgnoreCase) Then
                value = Me.Asg_PGM4
            End If

            If value Is Nothing Then
                value = MyBase.GetPropertyValueByName(propertyName)

            End If

            Return value

        End Function

#End Region

    End Class

End Namespace
