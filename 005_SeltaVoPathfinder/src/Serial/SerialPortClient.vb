Imports System.IO.Ports
Imports System.Threading
Imports System.Runtime.CompilerServices
Imports System.Text
Imports NLog
Imports SeltaVo.Pathfinder.Core.Common
Imports SeltaVo.Pathfinder.Core.ConnectionContainers
Imports SeltaVo.Pathfinder.Core.IOInterfaces
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp
Imports System.Collections.Concurrent
Imports Newtonsoft.Json.Linq

Namespace Serial
	<SapObjectAttribute()>
	Public Class SerialPortClient
		Inherits System.IO.Ports.SerialPort
		Implements Core.ConnectionContainers.IConnection
		Implements Sap2.ISapObject

#Region "Private Member Variables"
		''' <summary>
		''' The lock is created with the default no-recursion policy, so a thread holding it must
		''' not enter it again. The connection state, the receive flag and the port name reads all
		''' go through it.
		''' </summary>
		Private m_ThreadLocker As ReaderWriterLockSlim
		Private m_LastReceiveBuffer() As Byte
		Private m_ConnectMethod As System.Action
		Private m_Direction As ConnectionDirection
		Private m_LastConnectionState As ConnectionStates
		Private m_CurrentBeginReceive As System.Func(Of Integer)
		Private m_Receiving As Boolean
		Private m_TempData() As Byte
		Private m_ReadResetEvent As ManualResetEvent
#End Region

		''' <summary>
		''' The logger is named after the full type name, so log filters can target this class.
		''' </summary>
		Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(SerialPortClient).FullName)

		Public Event BytesRx(sender As Object, e As ReceivedBytesEventArgs) Implements IConnection.BytesRx
		Public Event LastConnectionStateChanged(sender As Object, e As LastConnectionStateChangedEventArgs) Implements IConnection.LastConnectionStateChanged
		Public Event SapObjectPropertyChanged(sender As Object, e As SapObjectPropertyChangedEventArgs) Implements Sap2.ISapObject.SapObjectPropertyChanged
		Public Event NeedSapObjectForMounting(sender As Object, e As Sap2.NeedSapObjectForMountingEventArgs) Implements Sap2.ISapObject.NeedSapObjectForMounting
        Public Event BeingRemoved(sender As Object, e As EventArgs) Implements ISapObject.BeingRemoved
        Public Event SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Implements ISapObject.SubObjectAdded
        Public Event SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Implements ISapObject.SubObjectRemoved

		Protected Sub OnBytesRx(e As ReceivedBytesEventArgs)
			RaiseEvent BytesRx(Me, e)
		End Sub

		Private Sub OnLastConnectionStateChanged(e As LastConnectionStateChangedEventArgs)
			RaiseEvent LastConnectionStateChanged(Me, e)
		End Sub

		Protected Sub OnBeingRemoved()
			RaiseEvent BeingRemoved(Me, New EventArgs())
		End Sub

		Protected Sub OnSapObjectPropertyChanged(propertyName As String, Optional originatingMessage As SapMessage = Nothing)
			RaiseEvent SapObjectPropertyChanged(Me, New SapObjectPropertyChangedEventArgs(Me, propertyName, originatingMessage))
		End Sub

		Protected Sub OnNeedSapObjectForMounting(e As NeedSapObjectForMountingEventArgs)
			RaiseEvent NeedSapObjectForMounting(Me, e)
		End Sub

		''' <summary>
		''' Initializes a new instance of the <see cref="SerialPortClient"/> class.
		''' </summary>
		Public Sub New(settings As SerialPortSettings)
			' The port is only configured here. Opening happens in ConnectBlocking.
			MyBase.New(settings.ComPortName, settings.BaudRate, settings.ParityBit, CType(settings.DataBits, Int32), settings.StopBit)
			m_ThreadLocker = New System.Threading.ReaderWriterLockSlim()
			' With an infinite timeout the call waits until the lock is granted, so the
			' initialisation runs before the constructor returns.
			If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
				m_LastReceiveBuffer = {}
				' SubVersion starts at DateTimeOffset.MinValue until something sets it.
				m_SubVersion = DateTimeOffset.MinValue
				m_ConnectMethod = AddressOf ConnectBlocking
				m_ReadResetEvent = New ManualResetEvent(False)
				m_Receiving = False
				' Sap2.ISapObject
				m_PrimaryObjectPath = String.Empty
				' The mount path map starts empty, and the mounting members below never add to it.
				cm_MountedAtPaths = New ConcurrentDictionary(Of String, String)
				m_ThreadLocker.ExitWriteLock()
			End If
		End Sub

		''' <summary>
		''' Handles the DataReceived event of the SerialPortClient control.
		''' </summary>
		''' <param name="sender">The source of the event.</param>
		''' <param name="e">The <see cref="SerialDataReceivedEventArgs"/> instance containing the event data.</param>
		Private Sub SerialPortClient_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles Me.DataReceived
			Dim numBytes As Integer
			Dim readBuff() As Byte

			Dim receiving As Boolean
			' The receive flag is copied under the read lock and then released, so the read loop
			' and the BytesRx handlers run without holding the lock. That lets handlers read
			' Connected or LastConnectionState.
			If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
				' Test if started to receive
				receiving = m_Receiving
				m_ThreadLocker.ExitReadLock()
			End If

			' Until StartReceiving is called, or once StopReceiving has been called, incoming
			' bytes are discarded rather than queued. Data that arrives before listening starts is
			' lost.
			If receiving AndAlso IsOpen Then
				' While we have data to read from the Serial Port
				While BytesToRead <> 0
					' Determine how much data to read.
                    numBytes = Me.BytesToRead
					' The count is sampled again here. Only a positive count allocates a buffer
					' and raises BytesRx, so listeners never get an empty array. Each chunk is a
					' fresh array, and chunk sizes vary with how the driver delivers the data.
					If numBytes > 0 Then
						' Create an array to receive data from the port with.
						ReDim readBuff(numBytes - 1)
						' Read the data from the port.
						Me.Read(readBuff, 0, numBytes)
						' Inform listeners that data has been received.
						OnBytesRx(New ReceivedBytesEventArgs(readBuff))
						' Now read again, as there might be more data to read.
					End If
				End While
			Else
				' Discard In Buffer
				Me.DiscardInBuffer()
			End If

		End Sub

		''' <summary>
		''' Begins the connection to the device.
		''' </summary>
		Sub ConnectBlocking() Implements IConnection.ConnectBlocking
			sm_Logger.Log(LogLevel.Trace, ".Connect: Calling Open Method.")
			' The state becomes Connecting before Open, and Established or Disconnected after it,
			' so listeners see the attempt begin and end.
			Me.LastConnectionState = ConnectionStates.Connecting
			Me.Open()

			' Established is reported only if the port really opened.
			If Me.Connected Then
				Me.LastConnectionState = ConnectionStates.Established
			Else
				Me.LastConnectionState = ConnectionStates.Disconnected
			End If
			sm_Logger.Log(LogLevel.Trace, ".Connect: Called Open Method. Connected: {0}", Me.Connected)
		End Sub

		Sub StartConnect() Implements Core.ConnectionContainers.IConnection.StartConnect
			' Despite its name, this runs the whole open attempt on the caller's thread and
			' returns only after it finishes.
			ConnectBlocking()
		End Sub

		''' <summary>
		''' Disconnects from the device
		''' </summary>
		Sub DisconnectBlocking() Implements Core.ConnectionContainers.IConnection.DisconnectBlocking
			' The state is set to Disconnected only when the port reports closed after Close.
			Me.Close()
			If Not Me.Connected Then
				Me.LastConnectionState = ConnectionStates.Disconnected
			End If
		End Sub

		''' <summary>
		''' Transmit the specified buffer.
		''' </summary>
		''' <param name="buffer">The buffer.</param>
		Sub Transmit(buffer() As Byte) Implements Core.ConnectionContainers.IConnection.Transmit
			' While the port is closed, the bytes are dropped without an error. Write blocks until
			' the bytes are queued or WriteTimeout elapses.
			If Me.Connected Then
				Me.Write(buffer, 0, buffer.Length)
			End If
		End Sub

		''' <summary>
		''' Starts the listening for data.
		''' </summary>
		Sub StartReceiving() Implements Core.ConnectionContainers.IConnection.StartReceiving
			' Set Receive Flag
			If (m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite)) Then
				' Once set, DataReceived passes bytes on through BytesRx instead of discarding
				' them.
				m_Receiving = True
                m_ThreadLocker.ExitWriteLock()
			End If

		End Sub

        Sub StopReceiving() Implements IConnection.StopReceiving
            ' Reset Receive Flag
            If (m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite)) Then
                ' Bytes arriving after this are discarded in DataReceived.
                m_Receiving = False
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

		''' <summary>
		''' Receives the specified buffer.
		''' </summary>
		''' <param name="buffer">The buffer.</param>
		Function Receive(buffer() As Byte) As Integer
            Return Read(buffer, 0, Math.Min(buffer.Length, BytesToRead))

		End Function


        Public Function GetLocalEndpointUri() As Uri Implements IConnection.GetLocalEndpointUri
            Return GetLocalEndpointUri(Me)
        End Function

        Public Function GetRemoteEndpointUri() As Uri Implements IConnection.GetRemoteEndpointUri
            Return GetLocalEndpointUri(Me)
        End Function

		''' <summary>
		''' Converts a property value before it is passed on to the device.
		''' </summary>
		''' <param name="propertyName">Name of the property.</param>
		''' <param name="value">The value.</param>
		''' <returns>The value unchanged.</returns>
		Public Overridable Function ConvertPropertyValueBeforeDivertToDevice(propertyName As String, value As String) As String Implements ISapObject.ConvertPropertyValueBeforeDivertToDevice
			' The value is passed on unchanged. Derived classes may override this.
			Return value
		End Function

		''' <summary>
		''' Gets the local endpoint URI.
		''' </summary>
		''' <returns>Uri.</returns>
		Public Shared Function GetLocalEndpointUri(source As SerialPortClient) As Uri
			' Synopsis: Return the Local Endpoint Uri of the source connection.
			Dim uri As System.Uri = Nothing
			Dim comPortName As String = String.Empty
			' The port name is read under the lock so it is not taken while another thread changes
			' it.
			If source.m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
				' Get Com Port Name
				comPortName = source.PortName
				source.m_ThreadLocker.ExitReadLock()
			End If
			' An empty port name yields Nothing instead of a Uri.
			If Not StringExtensions.IsNullOrEmpty(comPortName) Then
				' Build COM URI
				Dim uribuilder As System.UriBuilder = New System.UriBuilder("com", comPortName)
				uri = uribuilder.Uri
			End If
			Return uri
		End Function

#Region "ISapObject"

		''' <summary>
		''' Gets the type of the object.
		''' </summary>
		''' <returns>The unique type of the object.  SerialPortClient for this class</returns>
		Public Function GetSapObjectName() As String Implements ISapObject.GetSapObjectName
			' This uses the runtime type, so a derived class reports its own name.
			Return Me.GetType.Name
		End Function

		''' <summary>
		''' Gets a list of all the sub objects collections in this object.
		''' </summary>
		''' <returns>A dictionary using the name of the property as the Key and the list of ISapObjects as the Value</returns>
		Public Function GetSapSubObjectLists() As Dictionary(Of String, IEnumerable) Implements ISapObject.GetSapSubObjectLists
			Return New Dictionary(Of String, IEnumerable)
		End Function

		''' <summary>
		''' Gets a list of all the direct ISapObject properties sub objects.
		''' </summary>
		''' <returns>A collection of objects whose type inherits from both object and ISapObject</returns>
		Public Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As System.Collections.Generic.List(Of Sap2.ISapObject) Implements Sap2.ISapObject.GetSapSubObjects
			Return New List(Of Sap2.ISapObject)
		End Function

		''' <summary>
		''' Gets a list of all the properties names and values
		''' </summary>
		''' <param name="excludeList">The properties to exclude or properties already collected</param>
		''' <returns>A list of properties</returns>
		Public Function GetSapProperties(Optional ByVal excludeList As Dictionary(Of String, SapMessageProperty) = Nothing) As List(Of SapMessageProperty) Implements ISapObject.GetSapProperties
			Return SapObject.GetSapProperties(DirectCast(Me, ISapObject), excludeList)
		End Function

		''' <summary>
		''' Gets the property names.
		''' </summary>
		''' <returns>A list of the unique names of property for the object</returns>
		Function GetPropertyNames() As List(Of String) Implements ISapObject.GetPropertyNames
			Return SapObject.GetPropertyNames(Me.GetType)
		End Function

		''' <summary>
		''' Gets the SAP object name with a SAP ID in order to create a new unique instance of a SAP object of this type.
		''' </summary>
		''' <returns>Unique SAP Object Name with SAP Id</returns>
		''' <remarks>Default unique instance of SAP Object</remarks>
		Public Function GetSapObjectNameWithId() As String Implements ISapObject.GetSapObjectNameWithId
			Return SapObject.GetSapObjectNameWithId(Me)
		End Function

		''' <summary>
		''' Execute all necessary removal operations for this instance. Raise its 
        ''' BeingRemoved event
		''' </summary>
		Public Overridable Sub ExecuteRemoval() Implements ISapObject.ExecuteRemoval
			' Removal only raises BeingRemoved. It does not close the port.
			OnBeingRemoved()
		End Sub

		''' <summary>
		''' Fire a property changed event to express that a property value has changed.
		''' </summary>
		''' <param name="propertyName">Name of the property.</param>
		Public Overridable Sub RaiseSapPropertyChanged(propertyName As String, Optional ByVal originatingMessage As SapMessage = Nothing) Implements Sap2.ISapObject.RaiseSapPropertyChanged
			OnSapObjectPropertyChanged(propertyName, originatingMessage)
		End Sub

		''' <summary>
		''' Discovered a mounted object. Process it.
		''' </summary>
		''' <param name="discoveredObject">The discovered object.</param>
		''' <param name="objectPath">The object path.</param>
		Public Sub DiscoveredSapObjectForMounting(discoveredObject As ISapObject, objectPath As String) Implements ISapObjectMounting.DiscoveredSapObjectForMounting

		End Sub

		''' <summary>
		''' Removes the mounted sap object.
		''' </summary>
		''' <param name="removeObject">The object to remove.</param>
		Public Sub RemoveMountedSapObject(removeObject As ISapObject) Implements ISapObjectMounting.RemoveMountedSapObject

		End Sub

		''' <summary>
		''' Requests to mount objects.
		''' </summary>
		''' <param name="OnlyAddToPending">if set to <c>true</c> [only add to pending].</param>
		Public Sub RequestMountObjects(Optional OnlyAddToPending As Boolean = False) Implements ISapObjectMounting.RequestMountObjects
		End Sub

		''' <summary>
		''' Adds the mounted by record.
		''' </summary>
		''' <param name="mountingObject">The mounting object.</param>
		Public Overridable Sub AddMountedBy(mountingObject As ISapObject) Implements ISapObjectMounting.AddMountedBy
		End Sub

		''' <summary>
		''' Removes the mounted by record.
		''' </summary>
		''' <param name="mountingObject">The mounting object.</param>
		Public Overridable Sub RemoveMountedBy(mountingObject As ISapObject) Implements ISapObjectMounting.RemoveMountedBy
		End Sub

		''' <summary>
		''' Determines whether path is the source of a mounted object.
		''' </summary>
		''' <param name="objectPath">The object path.</param>
		Function IsPathMounted(objectPath As String) As Boolean Implements ISapObjectMounting.IsPathMounted
			' This object hosts no mounts, so no path or object is ever reported as mounted.
			Return False
		End Function

		''' <summary>
		''' Determines whether object is mounted in the MountedAtPaths or pending in the PendingMounts.
		''' </summary>
		''' <param name="subObject">The sub object.</param>
		Function IsObjectMounted(subObject As ISapObject) As Boolean Implements ISapObjectMounting.IsObjectMounted
			Return False
		End Function

		''' <summary>
		''' Sets the property value by name.  Return a list of properties that need to be updated.
		''' </summary>
		''' <param name="PropertyName">Name of the property.</param>
		''' <param name="value">The value.</param>
		''' <returns>List(Of System.String).</returns>
		Public Overridable Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String) Implements Sap2.ISapObject.SetPropertyValueByName
            ' Synopsis: Sets the property value by name.  Return a list of properties that need to be updated.
            Dim propertyValueChanged As Boolean = False
            ' Every branch below works on the cleaned value, not the raw one.
            Dim newValue As String = LwcpMessageProperty.CleanString(value)

            ' Names are matched ignoring case. Read-only names and unknown names change nothing
            ' and yield an empty result list.
            If String.Equals(PropertyName, "LastConnectionState", StringComparison.OrdinalIgnoreCase) Then
                ' Read only
            ElseIf String.Equals(PropertyName, "BaudRate", StringComparison.OrdinalIgnoreCase) Then
                Dim ivalue As Int32
                ' Text that is not an integer is ignored. SerialPort itself throws for values it
                ' rejects, such as a baud rate of zero or less, and that exception reaches the
                ' caller.
                If Int32.TryParse(newValue, ivalue) Then
                    If Not BaudRate = ivalue Then
                        BaudRate = ivalue
                        propertyValueChanged = True

                    End If
                End If
            ElseIf String.Equals(PropertyName, "BreakState", StringComparison.OrdinalIgnoreCase) Then
                ' Booleans accept t, true or 1 and f, false or 0 in any case. Any other text
                ' leaves the setting unchanged.
                Select Case newValue.ToLower()
                    Case "t", "true", "1"
                        If Not BreakState Then
                            BreakState = True
                            propertyValueChanged = True
                        End If
                    Case "f", "false", "0"
                        If BreakState Then
                            BreakState = False
                            propertyValueChanged = True
                        End If
                End Select

            ElseIf String.Equals(PropertyName, "DataBits", StringComparison.OrdinalIgnoreCase) Then
                Dim ivalue As Int32
                If Int32.TryParse(newValue, ivalue) Then
                    ' SerialPort accepts only 5 to 8 data bits and throws for other numbers.
                    If Not Me.DataBits = ivalue Then
                        Me.DataBits = ivalue
                        propertyValueChanged = True
                    End If
                End If

            ElseIf String.Equals(PropertyName, "DiscardNull", StringComparison.OrdinalIgnoreCase) Then
                Select Case newValue.ToLower()
                    Case "t", "true", "1"
                        If Not DiscardNull Then
                            DiscardNull = True
                            propertyValueChanged = True
                        End If
                    Case "f", "false", "0"
                        If DiscardNull Then
                            DiscardNull = False
                            propertyValueChanged = True
                        End If
                End Select

            ElseIf String.Equals(PropertyName, "DtrEnable", StringComparison.OrdinalIgnoreCase) Then
                Select Case newValue.ToLower()
                    Case "t", "true", "1"
                        If Not DtrEnable Then
                            DtrEnable = True
                            propertyValueChanged = True
                        End If
                    Case "f", "false", "0"
                        If DtrEnable Then
                            DtrEnable = False
                            propertyValueChanged = True
                        End If
                End Select

            ElseIf String.Equals(PropertyName, "Encoding", StringComparison.OrdinalIgnoreCase) Then
                ' Read only
            ElseIf String.Equals(PropertyName, "Handshake", StringComparison.OrdinalIgnoreCase) Then
                ' Read only
            ElseIf String.Equals(PropertyName, "NewLine", StringComparison.OrdinalIgnoreCase) Then
                ' SerialPort rejects an empty NewLine with an ArgumentException.
                If NewLine <> newValue Then
                    NewLine = newValue
                    propertyValueChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Parity", StringComparison.OrdinalIgnoreCase) Then
                ' Read only
            ElseIf String.Equals(PropertyName, "ParityReplace", StringComparison.OrdinalIgnoreCase) Then
                ' Read only
            ElseIf String.Equals(PropertyName, "PortName", StringComparison.OrdinalIgnoreCase) Then
                ' SapId and FriendlyName both derive from PortName, so renaming the port also
                ' changes the object's identity. SerialPort refuses a new PortName while the port
                ' is open.
                If Not PortName = newValue Then
                    PortName = newValue
                    propertyValueChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ReadBufferSize", StringComparison.OrdinalIgnoreCase) Then
                Dim ivalue As Int32
                If Int32.TryParse(newValue, ivalue) Then
                    ' SerialPort refuses to change the read buffer size while the port is open.
                    If Not ReadBufferSize = ivalue Then
                        ReadBufferSize = ivalue
                        propertyValueChanged = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "ReadTimeout", StringComparison.OrdinalIgnoreCase) Then
                Dim ivalue As Int32
                If Int32.TryParse(newValue, ivalue) Then
                    If Not ReadTimeout = ivalue Then
                        ReadTimeout = ivalue
                        propertyValueChanged = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "ReceivedBytesThreshold", StringComparison.OrdinalIgnoreCase) Then
                Dim ivalue As Int32
                If Int32.TryParse(newValue, ivalue) Then
                    If Not ReceivedBytesThreshold = ivalue Then
                        ReceivedBytesThreshold = ivalue
                        propertyValueChanged = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "RtsEnable", StringComparison.OrdinalIgnoreCase) Then
                Select Case newValue.ToLower()
                    Case "t", "true", "1"
                        If Not RtsEnable Then
                            RtsEnable = True
                            propertyValueChanged = True
                        End If
                    Case "f", "false", "0"
                        If RtsEnable Then
                            RtsEnable = False
                            propertyValueChanged = True
                        End If
                End Select

            ElseIf String.Equals(PropertyName, "StopBits", StringComparison.OrdinalIgnoreCase) Then
                ' Read only
            ElseIf String.Equals(PropertyName, "WriteBufferSize", StringComparison.OrdinalIgnoreCase) Then
                Dim ivalue As Int32
                If Int32.TryParse(newValue, ivalue) Then
                    ' SerialPort refuses to change the write buffer size while the port is open.
                    If Not WriteBufferSize = ivalue Then
                        WriteBufferSize = ivalue
                        propertyValueChanged = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "WriteTimeout", StringComparison.OrdinalIgnoreCase) Then
                Dim ivalue As Int32
                If Int32.TryParse(newValue, ivalue) Then
                    If Not WriteTimeout = ivalue Then
                        WriteTimeout = ivalue
                        propertyValueChanged = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "Site", StringComparison.OrdinalIgnoreCase) Then
                ' Read only

            End If


			' The result holds the name as the caller spelled it, and only when a value actually
			' changed. For example, setting "baudrate" to "9600" on a port already at 9600 returns
			' an empty list.
			Dim resultProperties As New List(Of String)
            If propertyValueChanged Then
                resultProperties.Add(PropertyName)
            End If

			Return resultProperties

		End Function

		''' <summary>
		''' Gets the property value by name.
		''' </summary>
		''' <param name="propertyName">Name of the property.</param>
		Public Overridable Function GetPropertyValueByName(propertyName As String) As Object Implements ISapObject.GetPropertyValueByName
			' Names that match nothing below return Nothing.
			Dim value = Nothing

            If String.Equals(propertyName, "LastConnectionState", StringComparison.OrdinalIgnoreCase) Then
                value = Me.LastConnectionState

            ElseIf String.Equals(propertyName, "Connected", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Connected

            ElseIf String.Equals(propertyName, "Direction", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Direction

            ElseIf String.Equals(propertyName, "BaseStream", StringComparison.OrdinalIgnoreCase) Then
                ' BaseStream, BytesToWrite, BytesToRead, CDHolding, CtsHolding and DsrHolding
                ' throw from SerialPort when the port is closed. Asking for them by name on a
                ' closed port raises an exception to the caller instead of returning Nothing.
                value = Me.BaseStream

            ElseIf String.Equals(propertyName, "BaudRate", StringComparison.OrdinalIgnoreCase) Then
                value = Me.BaudRate

            ElseIf String.Equals(propertyName, "BreakState", StringComparison.OrdinalIgnoreCase) Then
                value = Me.BreakState

            ElseIf String.Equals(propertyName, "BytesToWrite", StringComparison.OrdinalIgnoreCase) Then
                value = Me.BytesToWrite

            ElseIf String.Equals(propertyName, "BytesToRead", StringComparison.OrdinalIgnoreCase) Then
                value = Me.BytesToRead

            ElseIf String.Equals(propertyName, "CDHolding", StringComparison.OrdinalIgnoreCase) Then
                value = Me.CDHolding

            ElseIf String.Equals(propertyName, "CtsHolding", StringComparison.OrdinalIgnoreCase) Then
                value = Me.CtsHolding

            ElseIf String.Equals(propertyName, "DataBits", StringComparison.OrdinalIgnoreCase) Then
                value = Me.DataBits

            ElseIf String.Equals(propertyName, "DiscardNull", StringComparison.OrdinalIgnoreCase) Then
                value = Me.DiscardNull

            ElseIf String.Equals(propertyName, "DsrHolding", StringComparison.OrdinalIgnoreCase) Then
                value = Me.DsrHolding

            ElseIf String.Equals(propertyName, "DtrEnable", StringComparison.OrdinalIgnoreCase) Then
                value = Me.DtrEnable

            ElseIf String.Equals(propertyName, "Encoding", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Encoding

            ElseIf String.Equals(propertyName, "Handshake", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Handshake

            ElseIf String.Equals(propertyName, "IsOpen", StringComparison.OrdinalIgnoreCase) Then
                value = Me.IsOpen

            ElseIf String.Equals(propertyName, "NewLine", StringComparison.OrdinalIgnoreCase) Then
                value = Me.NewLine

            ElseIf String.Equals(propertyName, "Parity", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Parity

            ElseIf String.Equals(propertyName, "ParityReplace", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ParityReplace

            ElseIf String.Equals(propertyName, "PortName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.PortName

            ElseIf String.Equals(propertyName, "ReadBufferSize", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ReadBufferSize

            ElseIf String.Equals(propertyName, "ReadTimeout", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ReadTimeout

            ElseIf String.Equals(propertyName, "ReceivedBytesThreshold", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ReceivedBytesThreshold

            ElseIf String.Equals(propertyName, "RtsEnable", StringComparison.OrdinalIgnoreCase) Then
                value = Me.RtsEnable

            ElseIf String.Equals(propertyName, "StopBits", StringComparison.OrdinalIgnoreCase) Then
                value = Me.StopBits

            ElseIf String.Equals(propertyName, "WriteBufferSize", StringComparison.OrdinalIgnoreCase) Then
                value = Me.WriteBufferSize

            ElseIf String.Equals(propertyName, "WriteTimeout", StringComparison.OrdinalIgnoreCase) Then
                value = Me.WriteTimeout

            ElseIf String.Equals(propertyName, "Site", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Site

            ElseIf String.Equals(propertyName, "Container", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Container

			ElseIf String.Equals(propertyName, SapObject.sm_SapId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
				' The SAP id property and "Id" both return SapId, which is the port name.
				value = Me.SapId

			ElseIf String.Equals(propertyName, "Id", StringComparison.OrdinalIgnoreCase) Then
				value = Me.SapId

			ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
				value = Me.FriendlyName

			ElseIf String.Equals(propertyName, SapObject.sm_SapObjectType_PropertyName, StringComparison.OrdinalIgnoreCase) Then
				value = Me.SapObjectType

			ElseIf String.Equals(propertyName, SapObject.sm_SubVersion_PropertyName, StringComparison.OrdinalIgnoreCase) Then
				value = Me.SubVersion

			End If


			Return value
		End Function

#End Region

#Region "Private Member Variables"
        Dim m_SubVersion As DateTimeOffset

        Protected m_PrimaryObjectPath As String
        Protected cm_MountedAtPaths As ConcurrentDictionary(Of String, String)
#End Region

#Region "Properties"
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property LastConnectionState As ConnectionStates Implements IConnection.LastConnectionState
            Get
                ' Disconnected is the fallback returned if the read lock is not entered.
                Dim result As ConnectionStates = ConnectionStates.Disconnected
                If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                    result = m_LastConnectionState
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get

            Set(ByVal value As ConnectionStates)
                Dim valueChanged As Boolean = False
                ' Compare and store happen under one write lock, so two threads setting the same
                ' state raise only one event.
                If m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                    If Not m_LastConnectionState = value Then
                        m_LastConnectionState = value
                        valueChanged = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                ' The event is raised after the write lock is released. A handler that reads
                ' LastConnectionState on the same thread would otherwise hit a lock recursion
                ' error. The event fires only when the stored value actually changes.
                If valueChanged Then
                    OnLastConnectionStateChanged(New LastConnectionStateChangedEventArgs(Me, value))
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL, False, False, "", False, "", "")>
        Public ReadOnly Property Connected As Boolean Implements IConnection.Connected
            Get
                Dim result As Boolean
                If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                    ' Connected reflects whether the port is open, not whether a device answers.
                    result = Me.IsOpen
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public ReadOnly Property Direction As ConnectionDirection Implements IConnection.Direction
            Get
                Dim result As ConnectionDirection
                If m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                    result = m_Direction
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
        End Property

#End Region

#Region "ISapObject Properties and Methods"

        ''' <summary>
        ''' Gets the unique identifier of this SAP object.
        ''' </summary>
        ''' <value>The SAP object identifier.</value>
        Public ReadOnly Property SapId As String Implements Sap2.ISapObject.SapId
            Get
                ' The port name doubles as the unique id. Two clients on the same port would share
                ' an id.
                Return PortName
            End Get
        End Property

        ''' <summary>
        ''' A display friendly name for the object. This is what other members of the collective see as the 
        ''' displayed name associated with the SAP ID of the object.
        ''' </summary>
        ''' <value>The name of the friendly.</value>
        Public ReadOnly Property FriendlyName As String Implements Sap2.ISapObject.FriendlyName
            Get
                ' For a port named COM3 this gives "SerialPortClient#COM3".
                Return String.Concat("SerialPortClient#", SapId)
            End Get
        End Property

        ''' <summary>
        ''' SendOnly always reads False, and the setter ignores its value.
        ''' </summary>
        Public Property SendOnly As Boolean Implements IConnection.SendOnly
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Public ReadOnly Property SapObjectType As String Implements ISapObject.SapObjectType
            Get
                Return Lwcp.LwcpSapObjects.SAP_STR_SerialPortClient
            End Get
        End Property


        Public ReadOnly Property HostsMountPoints As Boolean Implements ISapObject.HostsMountPoints
            Get
                ' With this False, the mounting members above stay empty.
                Return False
            End Get
        End Property


        Public Property PrimaryObjectPath As String Implements ISapObject.PrimaryObjectPath
            Get
                Return m_PrimaryObjectPath
            End Get
            Set(ByVal value As String)
                m_PrimaryObjectPath = value
            End Set
        End Property

        Public Overridable Property SubVersion As DateTimeOffset Implements ISapObject.SubVersion
            Get
                Return m_SubVersion
            End Get
            Set(ByVal value As DateTimeOffset)
                m_SubVersion = value
            End Set
        End Property

        ''' <summary>
        ''' If a path is mapped to the object then it is stored her. Either the local path 
        ''' mapped to the object managed by this object or a object path of an object mounted
        ''' by this object. If this object path is directt that is it prepended with ' . ' then
        ''' the object at the specified path is mounted by this object and the direct path shall 
        ''' be able to be used to find and access the mounted object. If the path is not prepended 
        ''' with '.' then the path is the path to the mounter relative to the mounted object.
        ''' </summary>
        ''' <value>
        ''' The mounted at paths.
        ''' </value>
        Public ReadOnly Property MountedAtPaths As ConcurrentDictionary(Of String, String) Implements Sap2.ISapObject.MountedAtPaths
            Get
                Return cm_MountedAtPaths
            End Get
        End Property

#End Region

#Region "Connection Interface"
        Public ReadOnly Property SendBufferEmpty As Boolean Implements IConnection.SendBufferEmpty
            Get
                ' This always reports True, whatever is waiting in the port's output buffer.
                Return True
            End Get
        End Property

#End Region

    End Class
End Namespace
