Imports System.Net
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Lwrp
Imports SeltaVo.Pathfinder.Net
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire.IOs

    ''' <summary>
    ''' Base for every source on a Livewire router. It can never be a destination. It keeps the
    ''' stream address behind m_ThreadLocker and raises RouterIoChanged when the address changes.
    ''' </summary>
    <SapObjectAttribute()>
    Public MustInherit Class LivewireSource
        Inherits LivewireIO
        Implements ISource
        ''' <summary>
        ''' Every constructor starts the address as an empty string, never Nothing, so the first
        ''' non-empty value assigned counts as a change and raises the event.
        ''' </summary>
        Sub New()


            ' A timeout of -1 waits for the lock indefinitely, so the assignment runs once the
            ' lock is free.
            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then

                m_LivewireStreamAddress = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Sub New(id As Integer, name As String)
            MyBase.New(id, name)

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then

                m_LivewireStreamAddress = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        Sub New(id As Integer, name As String, description As String)
            MyBase.New(id, name, description)

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then

                m_LivewireStreamAddress = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

#Region ".  Variable Declaration   ."


        ''' <summary>The ip address of the livewire stream this IO corresponds
        ''' to(case sensitive, if the specifics for a crucial component 
        ''' of the software, do not be sloppy)</summary>
        Private m_LivewireStreamAddress As String

#End Region

#Region ".  Properties   ."
        ''' <summary>The ip address of the livewire stream this IO corresponds
        ''' to(case sensitive, if the specifics for a crucial component 
        ''' of the software, do not be sloppy)</summary>
        Public Property LivewireStreamAddress As String
            Get
                ' Empty is returned when the read lock is not taken, so callers never see Nothing
                ' from that path.
                Dim returnValue As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    returnValue = m_LivewireStreamAddress
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(value As String)
                ' The change is noted under the lock, but the event is raised only after the lock
                ' is released, so handlers run without this object's write lock held.
                Dim wasChanged As Boolean = False
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    ' VB string comparison treats Nothing and "" as equal, so swapping one for the
                    ' other raises no event.
                    If (m_LivewireStreamAddress <> value) Then
                        m_LivewireStreamAddress = value
                        wasChanged = True
                    End If

                    m_ThreadLocker.ExitWriteLock()
                End If

                If (wasChanged) Then
                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "LivewireStreamAddress"))
                End If

            End Set
        End Property

        ''' <summary>Is this IO readonly as a destination</summary>
        <SapPropertyAttribute()>
        Public Overrides ReadOnly Property IsDestination As Boolean
            Get
                'As implementing code is not declared as can be used as a destination
                'this io is a source and only a source
                Return False
            End Get
        End Property


        ''' <summary>Is this IO readonly as a source</summary>
        <SapPropertyAttribute()>
        Public Overrides ReadOnly Property IsSource As Boolean
            Get
                'As implementing code is declared as can be used as a source
                'this io can always be used as a source
                Return True
            End Get
        End Property

#End Region

#Region ".  Methods   ."

        ''' <summary>Livewire input stream channel associated with this source.</summary>
        ''' <returns>0 - 255</returns>
        ''' <remarks>
        ''' </remarks>
        Public Overridable Function GetLivewireChannel() As Integer
            ' The channel is derived from the current stream address. The documented range is 0 to
            ' 255.
            Return GetLivewireChannel(Me.LivewireStreamAddress)
        End Function

        ''' <summary>Process response to a sap message</summary>
        ''' <param name="message">A sap message that had been sent and this is the response</param>
        ''' <remarks></remarks>
        Public Overrides Sub ProcessSapIoMessage(message As SapMessage)

            ' Both values are reused for every "path" property in the message.
            Dim temp As New PathIO()
            Dim tempIp As IPAddress = IPAddress.Any

            ' A message for any other object path is ignored. The path comparison ignores case.
            If (String.Equals(message.ObjectPath, Me.SapPath.ObjectPath, StringComparison.OrdinalIgnoreCase)) Then
                'Could be sending this source the command to update its self
                Try
                    'Iterating through the collection is way faster than getting
                    'individual objects from the collection by name and is more
                    'reliable
                    For Each prop As SapMessageProperty In message.GetPropertyList.Values
                        ' Names are matched in lower case. "address" and "internaladdress" both
                        ' set the stream address, so whichever comes later in the list wins.
                        Select Case prop.Name.ToLower
                            Case "address", "internaladdress"
                                Me.LivewireStreamAddress = prop.Value
                            Case "name"
                                Me.Name = prop.Value
                            Case "description"
                                Me.Description = prop.Value
                            Case "lastcontact"
                                'Ignoring this
                            Case "path"
                                ' A path that does not parse leaves Path, ControlIp and HostIo as
                                ' they were. ControlIp is replaced only when the cleaned host IP
                                ' also parses; otherwise it keeps its earlier value while Path and
                                ' HostIo move on.
                                If (PathIO.TryParse(prop.Value, temp)) Then
                                    Me.Path = temp
                                    If (IPAddress.TryParse(Me.Path.ControlPortHostIp.CleanIpString, tempIp)) Then
                                        Me.ControlIp = tempIp
                                    End If
                                    Me.HostIo = Me.Path.HostIoId
                                End If
                            Case "routerlevel"
                                'Ignoring this
                            Case "routeriotype"
                                'Ignoring this
                            Case "alias"
                                'Ignoring this
                            Case "hidden"
                                'Ignoring this
                            Case "classicid"
                                Dim i As Integer
                                ' A non-numeric classicid leaves Id unchanged.
                                If (Integer.TryParse(prop.Value, i)) Then
                                    Me.Id = i
                                End If
                            Case "sapdeviceiopath"
                                ' A blank value keeps the existing SapDeviceIoPath rather than
                                ' clearing it.
                                If (Not (String.IsNullOrWhiteSpace(prop.Value))) Then
                                    Me.SapDeviceIoPath = New SapMessageAsSapObject(SapMessage.Operations.Indi, prop.Value, Nothing, Nothing)
                                End If
                            Case Else
                                'Unknown property
                        End Select
                    Next
                Finally
                    'Nothing to do
                End Try

            End If
        End Sub

#Region "Functions to determine parts of livewire addressing"
        ''' <summary>Figures out the livewire channel given a livewire network address</summary>
        ''' <param name="streamAddress">A livewire network address</param>
        ''' <returns>0 - 255</returns>
        ''' <remarks></remarks>
        Public Shared Function GetLivewireChannel(streamAddress As String) As Integer

            ' Shared so a channel can be worked out from any address string without an IO
            ' instance.
            Return LivewireStream.GetChannel(streamAddress)

        End Function

#End Region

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

            ' Only LivewireStreamAddress is handled here, compared after
            ' LwcpMessageProperty.CleanString. An unchanged address or any other name goes to the
            ' base class with the raw, uncleaned value.
            Dim returnValue As New List(Of String)
            Dim wasChanged As Boolean = False
            Dim incomingValue As String = LwcpMessageProperty.CleanString(value)

            If (String.Equals(PropertyName, "LivewireStreamAddress", StringComparison.OrdinalIgnoreCase)) Then
                If (LivewireStreamAddress <> incomingValue) Then
                    Me.LivewireStreamAddress = incomingValue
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

        ''' <summary>
        ''' Only a Nothing result falls through to the base class. The two Boolean answers are never
        ''' Nothing, so those names are always answered here.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            If (String.Equals(propertyName, "LivewireStreamAddress", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.LivewireStreamAddress
            ElseIf (String.Equals(propertyName, "IsDestination", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.IsDestination
            ElseIf (String.Equals(propertyName, "IsSource", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.IsSource
            End If
            If (returnValue Is Nothing) Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function

#End Region

    End Class
End Namespace
