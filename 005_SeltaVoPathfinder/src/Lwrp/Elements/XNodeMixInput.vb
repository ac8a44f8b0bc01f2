' Represents one input cross point of a mix, named from its device type and port number, with a
' gain string and an active flag that are kept in step with each other. All fields sit behind one
' ReaderWriterLockSlim, and each accessor holds it only for its own field, releasing it before it
' calls another property or raises events. Values arriving by name go through
' SetPropertyValueByName into the setters, which raise the change notifications. Outgoing changes
' become Mix commands that are addressed by the parent id and keyed by this input's port number.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements
    Public Class XNodeMixInput
        Inherits SapObject
        Implements ILwrpCustomCommandProcessor

#Region "Variables"

        Private m_InputName As String
        Private m_InputId As Integer
        Private m_Gain As String
        Private m_InputActive As Boolean
        ''' <summary>
        ''' Guards every m_ field; with the default recursion policy a thread holding it cannot
        ''' enter it again, which is why the setters release it before touching the other property.
        ''' </summary>
        Private m_ThreadLocker As New System.Threading.ReaderWriterLockSlim
        ''' <summary>
        ''' Numeric id of the owning mix, parsed from the constructor's parentId text; it has no
        ''' property and is used only as the Identifier of generated commands.
        ''' </summary>
        Private m_ParentId As Integer

#End Region

#Region "Properties"

        ''' <summary>
        ''' Names used for by-name lookups and change notifications; the by-name get and set methods
        ''' compare them ignoring case, but GenerateSendToEquipmentCommand compares them exactly.
        ''' </summary>
        Public Shared sm_InputId_PropertyName As String = "InputId"

        Public Shared sm_InputName_PropertyName As String = "InputName"

        Public Shared sm_InputActive_PropertyName As String = "InputActive"

        Public Shared sm_Gain_PropertyName As String = "Gain"

#End Region


        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", ""), SapObjectId, FriendlyName()> Public Property InputName As String
            Get
                Dim returnvalue As String = String.Empty
                ' A timeout of -1 waits without limit for the lock rather than giving up after a
                ' delay.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnvalue = m_InputName
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnvalue
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_InputName = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")>
        Public ReadOnly Property InputId As Integer
            Get
                Dim returnValue As Integer = 0
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = m_InputId
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SapPropertyAttribute.SyntaxTypes.NUM, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="-72.0,26.0,.1", IsSimpleUi:=True, UiDescription:="Mix cross point gain.  Setting this will also cause InputActive to be set to true.")> Public Property Gain As String
            Get
                Dim returnvalue As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnvalue = m_Gain
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnvalue
            End Get
            Set(value As String)
                Dim raiseGainPropertyChanged As Boolean
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' The comparison is on the raw text, so "0" and "0.0" count as different
                    ' gains.
                    If m_Gain <> value Then
                        m_Gain = value
                        raiseGainPropertyChanged = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                ' After the lock is released, a changed non-empty gain switches an inactive input
                ' on: setting "-6" on an inactive input sets InputActive True, whose setter raises
                ' ActiveChanged but leaves the gain alone because the new value is True.
                If raiseGainPropertyChanged AndAlso value <> String.Empty AndAlso Not InputActive Then
                    InputActive = True
                    OnSapObjectPropertyChanged(sm_InputActive_PropertyName, Nothing)
                End If

            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SapPropertyAttribute.SyntaxTypes.BOL, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="", IsSimpleUi:=True, UiDescription:="Mix cross point.  Setting to False will also clear Gain property.  Setting the Gain property to a value will force this true.  Setting this to true will set Gain to 0.")> Public Property InputActive As Boolean
            Get
                Dim returnvalue As Boolean = False
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnvalue = m_InputActive
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnvalue
            End Get
            Set(value As Boolean)
                Dim raiseEvents As Boolean
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_InputActive <> value Then
                        m_InputActive = value
                        raiseEvents = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                ' Events are raised only after the write lock is released, so handlers can read
                ' this object's properties without waiting on the lock.
                If raiseEvents Then
                    OnActiveChanged()
                    ' Turning the input off clears the gain and reports Gain as changed; the
                    ' nested Gain setter sees an empty value and so does not turn the input back
                    ' on, which keeps the two setters from calling each other in a loop.
                    If value = False Then
                        Me.Gain = String.Empty
                        OnSapObjectPropertyChanged(sm_Gain_PropertyName, Nothing)
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' The generated input name serves as the object's identity.
        ''' </summary>
        Public Overrides ReadOnly Property SapId As String
            Get
                Return Me.InputName
            End Get
        End Property

        Public Event ActiveChanged As EventHandler(Of EventArgs)

        Private Sub OnActiveChanged()
            RaiseEvent ActiveChanged(Me, New EventArgs)
        End Sub

        Public Sub New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_InputName = String.Empty
                m_InputId = 0
                m_Gain = String.Empty
                m_InputActive = False
                m_ParentId = 0
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Runs the parameterless constructor first to set the defaults; a parentId that does not
        ''' parse as an Integer leaves the parent id at 0.
        ''' </summary>
        Public Sub New(ByVal deviceType As String, ByVal portid As Integer, ByVal parentId As String)
            MyClass.New()
            Dim parsedParentId As Integer = 0
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_InputId = portid
                m_InputName = GenerateName(deviceType, portid)
                m_Gain = String.Empty
                If Integer.TryParse(parentId, parsedParentId) Then
                    m_ParentId = parsedParentId
                End If
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Maps a device type, matched ignoring case, and a port number to a label; ports or types
        ''' not covered by a rule fall back to the plain number, so port 30 on an unlisted type
        ''' gives "30".
        ''' </summary>
        Public Shared Function GenerateName(ByVal deviceTypeName As String, ByVal portId As Integer) As String
            Dim returnString As String = portId.ToString
            Select Case deviceTypeName.ToLowerInvariant
                Case "axiaxnode.combo"
                    Select Case portId
                        ' On a combo node, ports 23 and 24 are named as the AES pair instead of
                        ' LINE_4_L and LINE_4_R, which the general scheme would give.
                        Case 23
                            returnString = "AES_L"
                        Case 24
                            returnString = "AES_R"
                        Case Else
                            returnString = GetGeneralInputId(portId)
                    End Select
                ' An empty Case does not fall through in Visual Basic, so the router and gpio
                ' types keep the bare port number.
                Case "axiaxnode.router"
                Case "axiaxnode.aes4x4"
                    ' Above port 16, ports pair up as AES channels: 17 gives AES_1_L, 18 gives
                    ' AES_1_R, 19 gives (19+1-16)/2 = 2, so AES_2_L, and 20 gives AES_2_R.
                    If portId <= 16 Then
                        returnString = GetGeneralInputId(portId)
                    Else
                        If portId = 17 Then
                            returnString = "AES_1_L"
                        ElseIf portId Mod 2 = 0 Then
                            ' The / operator yields a Double, but the operands always divide
                            ' evenly here, so ToString prints a whole number such as 2.
                            returnString = "AES_" & ((portId - 16) / 2).ToString & "_R"
                        Else
                            returnString = "AES_" & ((portId + 1 - 16) / 2).ToString & "_L"
                        End If
                    End If
                Case "axiaxnode.gpio"
                Case "axiaxnode.analog4x4"
                    returnString = GetGeneralInputId(portId)
                Case "axiaxnode.mic"
                    ' Ports 17 to 20 become Mic_1 to Mic_4; ports above 20 keep the number text.
                    If portId <= 16 Then
                        returnString = GetGeneralInputId(portId)
                    Else
                        If portId >= 17 AndAlso portId <= 20 Then
                            returnString = "Mic_" & (portId - 16).ToString
                        End If
                    End If
                Case Else
                    returnString = GetGeneralInputId(portId)
            End Select
            Return returnString
        End Function

        ''' <summary>
        ''' Port 1 is DST_1_L; ports 2 to 16 take R on even and L on odd numbers (5 gives DST_3_L, 6
        ''' gives DST_3_R); 17 to 24 follow the same pattern as LINE_1 to LINE_4; 25 is MIC; any
        ''' other value, including 0 or a negative, stays a number.
        ''' </summary>
        Private Shared Function GetGeneralInputId(ByVal port As Integer) As String
            Dim returnValue As String = String.Empty
            If port = 1 Then
                returnValue = "DST_1_L"
            ElseIf port <= 16 AndAlso port > 1 Then
                If port Mod 2 = 0 Then
                    returnValue = "DST_" & (port / 2).ToString & "_R"
                Else
                    returnValue = "DST_" & ((port + 1) / 2).ToString & "_L"
                End If
            ElseIf port <= 24 AndAlso port > 16 Then
                If port Mod 2 = 0 Then
                    returnValue = "LINE_" & ((port - 16) / 2).ToString & "_R"
                Else
                    returnValue = "LINE_" & ((port + 1 - 16) / 2).ToString & "_L"
                End If
            ElseIf port = 25 Then
                returnValue = "MIC"
            Else
                returnValue = port.ToString
            End If
            Return returnValue
        End Function


        Public Function ProcessCommand(ByVal command As LwrpCommand) As System.Collections.Generic.List(Of SapObjectPropertyChangedEventArgs) Implements ILwrpCustomCommandProcessor.ProcessCommand
            Dim returnValue As New List(Of SapObjectPropertyChangedEventArgs)
            Return returnValue
        End Function

        ''' <summary>
        ''' Builds a Mix command for the parent id with one attribute keyed by this input's port
        ''' number; the name must match exactly, and an unknown name or an unparseable value gives
        ''' Nothing.
        ''' </summary>
        Public Function GenerateSendToEquipmentCommand(ByVal propertyName As String, ByVal propertyValue As String) As LwrpCommand Implements ILwrpCustomCommandProcessor.GenerateSendToEquipmentCommand
            Dim returnValue As LwrpCommand = Nothing
            If String.Equals(propertyName, sm_InputActive_PropertyName) Then
                Dim boolValue As Boolean
                If Boolean.TryParse(propertyValue, boolValue) Then
                    returnValue = New LwrpCommand
                    returnValue.Command = LwrpRoot.ElementNames.Mix
                    returnValue.Identifier = m_ParentId.ToString
                    ' An active input is sent with gain "0" and an inactive one with "-".
                    If boolValue Then
                        returnValue.Attributes.Add(m_InputId.ToString, "0")
                    Else
                        returnValue.Attributes.Add(m_InputId.ToString, "-")
                    End If
                End If
            ElseIf String.Equals(propertyName, sm_Gain_PropertyName) Then
                Dim dblValue As Double
                If Double.TryParse(propertyValue, dblValue) Then
                    ' Gain is parsed with the current culture and sent in tenths as a whole
                    ' number, so "-12.5" becomes -125; Convert.ToInt32 rounds halves to even, so
                    ' "3.25" gives 32.5 and is sent as 32.
                    Dim gainValue As Integer = Convert.ToInt32(dblValue * 10)
                    returnValue = New LwrpCommand
                    returnValue.Command = LwrpRoot.ElementNames.Mix
                    returnValue.Identifier = m_ParentId.ToString
                    returnValue.Attributes.Add(m_InputId.ToString, gainValue.ToString)
                End If
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Applies a value received by name and returns that name, in the casing given, when the
        ''' stored value changed, or an empty list otherwise; a knock-on change to the other
        ''' property is reported by the setters' property-changed events, not in this list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim returnValue As New List(Of String)
            Dim propertyChanged As Boolean = False
            Dim stringValue As String = Lwcp.LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, sm_Gain_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                If Gain <> stringValue Then
                    Me.Gain = stringValue
                    propertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, sm_InputActive_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                Dim boolValue As Boolean = False
                ' Text that Boolean.TryParse rejects is ignored, leaving the flag unchanged.
                If Boolean.TryParse(stringValue, boolValue) Then
                    If Me.InputActive <> boolValue Then
                        Me.InputActive = boolValue
                        propertyChanged = True
                    End If
                End If
            End If
            If propertyChanged Then
                returnValue.Add(PropertyName)
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' An unknown name returns Nothing without consulting the base class; InputId comes back as
        ''' a boxed Integer.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            If String.Equals(propertyName, sm_InputName_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.InputName
            ElseIf String.Equals(propertyName, sm_InputId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.InputId
            ElseIf String.Equals(propertyName, sm_Gain_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Gain
            ElseIf String.Equals(propertyName, sm_InputActive_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.InputActive
            End If
            Return returnValue
        End Function
    End Class
End Namespace
