' Holds the gain range and bus flags of one component, with a Gain value that is stored only when
' the range marks gain as controllable.
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire.IOs
    ''' <summary>
    ''' Record the abilities to control gain of each component.
    ''' </summary>
    <SapObject()>
    Public Class GainAbilities

#Region " Properties "

        Public Property HasGainAbilities As Boolean
        Public Property MinGain As Single
        Public Property MaxGain As Single
        Public Property HasOnOff As Boolean
        Public Property PgmBuss1 As Boolean
        Public Property PgmBuss2 As Boolean
        Public Property PgmBuss3 As Boolean
        Public Property PgmBuss4 As Boolean
        Public Property SubscribePath As SapMessage

        Private m_Gain As Single
        Public Property Gain As Single
            Get
                ' Without gain abilities the getter returns -1001 and the setter ignores writes,
                ' so Gain reads -1001 whatever is assigned.
                Dim value As Single = -1001

                If Me.HasGainAbilities Then
                    value = m_Gain

                End If

                Return value

            End Get
            Set(value As Single)
                If Me.HasGainAbilities Then
                    m_Gain = value

                End If

            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' HasGainAbilities is set only when maxGain exceeds -1000. For example, (-80, 10) enables
        ''' it and starts Gain at -80, while (-1001, -1001) leaves it off. The on/off and bus flags
        ''' start False, and SubscribePath starts as a new SapMessage.
        ''' </summary>
        Public Sub New(ByVal minGain As Single, ByVal maxGain As Single)
            Me.HasGainAbilities = False

            If maxGain > -1000 Then
                Me.HasGainAbilities = True

            End If

            Me.MinGain = minGain
            Me.MaxGain = maxGain
            m_Gain = minGain

            Me.HasOnOff = False
            Me.PgmBuss1 = False
            Me.PgmBuss2 = False
            Me.PgmBuss3 = False
            Me.PgmBuss4 = False

            Me.SubscribePath = New SapMessage

        End Sub

#End Region

    End Class

End Namespace
