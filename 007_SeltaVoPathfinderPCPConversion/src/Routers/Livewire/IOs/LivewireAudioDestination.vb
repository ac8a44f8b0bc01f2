' Extends a Livewire destination with a lock-guarded GainControlPath string and the SAP property
' name used for its gain, and formats its PCP status line. Writes by name handle GainControlPath
' locally. All other names, and GainControlPath writes that change nothing, go to
' LivewireDestination.
Imports SeltaVo.Pathfinder.Core.Extensions
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire.IOs
    <SapObject>
    Public Class LivewireAudioDestination
        Inherits LivewireDestination

#Region " Constructors "

        ''' <summary>
        ''' Every constructor sets GainControlPath to String.Empty under the write lock, asking with
        ''' -1, so the getter yields an empty string rather than Nothing until something else is
        ''' assigned.
        ''' </summary>
        Public Sub New()
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_GainControlPath = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String)
            MyBase.New(id, name)

            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_GainControlPath = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal description As String)
            MyBase.New(id, name, description)

            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_GainControlPath = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

#End Region

#Region " Properties "

        Private m_GainControlPath As String
        Public Property GainControlPath As String
            Get
                Dim value As String = String.Empty

                If Me.m_ThreadLocker.TryEnterReadLock(Me.m_ThreadLockerWaitTime) Then
                    value = Me.m_GainControlPath
                    Me.m_ThreadLocker.ExitReadLock()

                End If

                Return value

            End Get
            Set(value As String)
                ' Compare and store happen under the write lock, and RouterIoChanged named
                ' "GainControlPath" is raised only after release. A write-lock timeout drops the
                ' value without an event.
                Dim sendUpdate As Boolean = False

                If Me.m_ThreadLocker.TryEnterWriteLock(Me.m_ThreadLockerWaitTime) Then
                    If Not String.Equals(Me.m_GainControlPath, value) Then
                        Me.m_GainControlPath = value

                        sendUpdate = True

                    End If

                    Me.m_ThreadLocker.ExitWriteLock()

                End If

                If sendUpdate Then
                    Me.OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "GainControlPath"))

                End If

            End Set
        End Property

        ''' <summary>
        ''' Overridable so a derived destination can name a different SAP gain property; this class
        ''' answers IO_OUTPUT_GAIN, and GetPropertyValueByName reports whichever name the instance
        ''' uses.
        ''' </summary>
        Public Overridable ReadOnly Property GainSapPropertyName As String
            Get
                Return IO_OUTPUT_GAIN
            End Get
        End Property

#End Region

#Region " Functions "

        ''' <summary>
        ''' Builds the PCP status text with PcpCommand.sm_End255 as the field separator. It writes
        ''' the current source id, its own id and the locked flag from GetTorF, then gain and origin
        ''' joined by colons, then a mux id. Gain, origin and mux are fixed here. With
        ''' CurrentSourceId 12 and Id 5, the result is 12, 5, the flag, "0:0:0:0:" and "0", each
        ''' followed by the separator, then a trailing space.
        ''' </summary>
        Public Overrides Function GetStatString(ByVal source As ISource) As String
            Dim statString As String = String.Empty

            Dim fromWhere As String = "0:0"

            Dim gainValue As String = "0:0"
            Dim muxId As String = "0"

            If Not String.Equals(gainValue, String.Empty) Then
                statString = "{1}{0}{2}{0}{3}{0}{4}:{5}:{0}{6}{0} ".Fmt(PcpCommand.sm_End255, Me.CurrentSourceId, Me.Id, PcpCommand.GetTorF(Me.Locked), gainValue, fromWhere, muxId)

            Else
                statString = "{1}{0}{2}{0}{3}{0} ".Fmt(PcpCommand.sm_End255, Me.CurrentSourceId, Me.Id, PcpCommand.GetTorF(Me.Locked))

            End If

            Return statString

        End Function

#End Region

#Region " SAP : Receive Data "

        Public Overrides Sub ProcessSapIoMessage(ByVal message As Sap2.SapMessage)
            MyBase.ProcessSapIoMessage(message)

        End Sub

        ''' <summary>
        ''' Only GainControlPath is handled here, compared after CleanString. Any other name, and a
        ''' GainControlPath write equal to the current value, goes to LivewireDestination with the
        ''' uncleaned value, and that result is returned.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changedProperties As New List(Of String)()
            Dim hasChanged As Boolean = False

            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "GainControlPath", StringComparison.OrdinalIgnoreCase) Then
                If Me.GainControlPath <> cleanValue Then
                    Me.GainControlPath = cleanValue

                    hasChanged = True

                End If

            End If

            If hasChanged Then
                changedProperties.Add(PropertyName)

            Else
                changedProperties = MyBase.SetPropertyValueByName(PropertyName, value)

            End If

            Return changedProperties

        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim value As Object = Nothing

            ' GainSapPropertyName is read through the overridable property, so a derived type's
            ' name is the one reported.
            If String.Equals(propertyName, "GainControlPath", StringComparison.OrdinalIgnoreCase) Then
                value = Me.GainControlPath
            ElseIf String.Equals(propertyName, "GainSapPropertyName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.GainSapPropertyName
            End If

            If value Is Nothing Then
                value = MyBase.GetPropertyValueByName(propertyName)

            End If

            Return value

        End Function

#End Region

    End Class

End Namespace
