' Models one mix output port of a device. It holds a list of mixer inputs indexed by input id, and
' a set of the ids of inputs that are currently active. Customize must run first: it names the mix
' from its port number and device type, and it fills the input list. Adding an input hooks its
' ActiveChanged event, which keeps the active-id set current. ProcessCommand applies incoming
' attribute/value pairs as gain and active-state changes, and ToString renders the active inputs
' back as text. m_ThreadLocker guards m_Name. The active-id set is a concurrent dictionary, so it
' has no lock of its own.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports SeltaVo.Collections
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp

Namespace Lwrp.Elements
    Public Class Mix
        Inherits LwrpIndexedElement
        Implements ILwrpCustomCommandProcessor
        Implements ICustomizeByDeviceType

        Public Class AttributeNames

        End Class

        ''' <summary>
        ''' Read-only because it is assigned only inside Customize. It is also returned as SapId, so
        ''' the object's identity is this friendly port name, not the raw port id.
        ''' </summary>
        <SapObjectId()>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")>
        Public ReadOnly Property Name As String
            Get
                Dim readValue As String = String.Empty

                ' A timeout of -1 waits without limit, so the read normally succeeds. If the lock
                ' is not entered, the getter returns String.Empty rather than the stored name.
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    readValue = m_Name

                    m_ThreadLocker.ExitReadLock()
                End If

                Return readValue
            End Get
        End Property

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below receive add, remove and
        ''' collection-change notifications from this list.
        ''' </summary>
        Private WithEvents m_MixerSources As SapObjectList(Of XNodeMixInput)
        <SapSubObjectList()>
        Public ReadOnly Property MixerSources As SapObjectList(Of XNodeMixInput)
            Get
                Return m_MixerSources
            End Get
        End Property

        ''' <summary>
        ''' Each call returns a new empty dictionary, so this element maps no attribute names to
        ''' property names, and callers cannot keep entries in it between calls.
        ''' </summary>
        Public Overrides ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String)
            Get
                Return New Dictionary(Of String, String)()
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)
            Get
                Return New Dictionary(Of String, String)()
            End Get
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Overrides ReadOnly Property FriendlyName As String
            Get
                Return Me.GetSapObjectNameWithId()
            End Get
        End Property

        Public Overrides ReadOnly Property SapId As String
            Get
                Return Name
            End Get
        End Property

        Private m_Name As String

        ''' <summary>
        ''' Used as a concurrent set of active input ids: each key and its value are the same
        ''' InputId. ProcessCommand and ToString read it in ascending id order.
        ''' </summary>
        Private m_ActiveSourceIds As ConcurrentDictionary(Of Integer, Integer)

        Public Sub New()
            MyBase.New()

            ' Initialisation runs under the write lock. The index on the input-id property is what
            ' lets TryFindXNodeMixSourceById look an input up by its number instead of scanning
            ' the list.
            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_Name = String.Empty
                m_MixerSources = New SapObjectList(Of XNodeMixInput)()
                m_MixerSources.AddIndex(XNodeMixInput.sm_InputId_PropertyName)
                m_ActiveSourceIds = New ConcurrentDictionary(Of Integer, Integer)()

                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Add and remove notifications are forwarded to the base handlers with False as the third
        ''' argument.
        ''' </summary>
        Private Sub m_MixerSources_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_MixerSources.SubObjectAdded
            _SubObjectAdded(sender, e, False)
        End Sub
        Private Sub m_MixerSources_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_MixerSources.SubObjectRemoved
            _SubObjectRemoved(sender, e, False)
        End Sub

        ''' <summary>
        ''' Only items that are XNodeMixInput are considered; other changes and Nothing items are
        ''' ignored.
        ''' </summary>
        Private Sub m_MixerSources_CollectionChanged(sender As Object, e As ISACollectionChangedEventArgs) Handles m_MixerSources.CollectionChanged
            If (e.ChangedItem IsNot Nothing) Then
                Dim MixOutputSource As XNodeMixInput = TryCast(e.ChangedItem, XNodeMixInput)

                If (MixOutputSource IsNot Nothing) Then
                    If (e.ListChangedType = ListChangedType.ItemAdded) Then
                        AddHandler MixOutputSource.ActiveChanged, AddressOf XNodeMixSource_ActiveChanged

                        ' An input that is already active when added raises no ActiveChanged
                        ' event. The handler is therefore called directly here, so the input's id
                        ' still lands in the active set.
                        If (MixOutputSource.InputActive = True) Then
                            XNodeMixSource_ActiveChanged(MixOutputSource, New EventArgs())
                        End If
                    ElseIf (e.ListChangedType = ListChangedType.ItemDeleted) Then
                        ' Only the event is unhooked on delete; the input's id is not taken out of
                        ' m_ActiveSourceIds here.
                        RemoveHandler MixOutputSource.ActiveChanged, AddressOf XNodeMixSource_ActiveChanged
                    End If
                End If
            End If
        End Sub

        Private Sub XNodeMixSource_ActiveChanged(sender As Object, e As EventArgs)
            Dim SenderMixOutputSource As XNodeMixInput = TryCast(sender, XNodeMixInput)

            If (SenderMixOutputSource IsNot Nothing) Then
                If (SenderMixOutputSource.InputActive = True) Then
                    ' TryAdd on an id that is already present returns False without changing
                    ' anything, so repeated activation notifications are harmless.
                    m_ActiveSourceIds.TryAdd(SenderMixOutputSource.InputId, SenderMixOutputSource.InputId)
                ElseIf (SenderMixOutputSource.InputActive = False) Then
                    Dim removedValue As Integer = SenderMixOutputSource.InputId
                    ' TryRemove on an id that is not present just returns False, so deactivating
                    ' an input that was never active is harmless.
                    m_ActiveSourceIds.TryRemove(SenderMixOutputSource.InputId, removedValue)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns False and leaves xNodeMixSource as it was when no input has this id or the found
        ''' item is not an XNodeMixInput.
        ''' </summary>
        Private Function TryFindXNodeMixSourceById(id As Integer, ByRef xNodeMixSource As XNodeMixInput) As Boolean
            Dim returnSuccessful As Boolean = False

            Dim foundInPorts As Object = MixerSources.FindItemByIndex(XNodeMixInput.sm_InputId_PropertyName, id)
            If (foundInPorts IsNot Nothing) Then
                Dim foundMixOutputSource As XNodeMixInput = TryCast(foundInPorts, XNodeMixInput)
                If (foundMixOutputSource IsNot Nothing) Then
                    xNodeMixSource = foundMixOutputSource
                    returnSuccessful = True
                End If
            End If

            Return returnSuccessful
        End Function

        Public Overrides Function GetLwrpName() As String
            Return LwrpRoot.ElementNames.Mix
        End Function
        Public Overrides Function ToString() As String
            Return Mix.ToString(Me)
        End Function
        ''' <summary>
        ''' When otherObject is not a Mix, no Return statement is reached, so the function yields
        ''' Boolean's default, False.
        ''' </summary>
        Public Overrides Function Equals(otherObject As ILwrpIndexedElement) As Boolean
            Dim otherMix As Mix = TryCast(otherObject, Mix)

            If (otherMix IsNot Nothing) Then
                Return Equals(Me, otherMix)
            End If
        End Function
        Public Overloads Function Equals(otherObject As Mix) As Boolean
            Return Equals(Me, otherObject)
        End Function
        ''' <summary>
        ''' MemberwiseClone copies field references. The copy therefore shares the lock, the input
        ''' list and the active-id set with the original, and changes made through one are seen by
        ''' the other.
        ''' </summary>
        Public Function ShallowCopy() As Mix
            Return CType(Me.MemberwiseClone(), Mix)
        End Function

        ''' <summary>
        ''' Runs in two passes and returns one change record per property it altered; an unchanged
        ''' command returns an empty list.
        ''' </summary>
        Public Function ProcessCommand(command As LwrpCommand) As List(Of SapObjectPropertyChangedEventArgs) Implements ILwrpCustomCommandProcessor.ProcessCommand
            Dim PropertyChangedList As New List(Of SapObjectPropertyChangedEventArgs)
            Dim setGain As Double
            Dim inputId As Integer = 0
            Dim gainValue As Integer
            Dim foundInputSource As XNodeMixInput = Nothing

            'determine which inputs are no longer active
            For Each activeSourceId As Integer In m_ActiveSourceIds.Values.OrderBy(Function(item) item).ToList
                ' The loop walks a sorted snapshot of the active ids, so the set can change while
                ' the loop runs. An active input whose id is not an attribute key in this command
                ' is set inactive. For example, if inputs 1 and 3 are active and the command holds
                ' only key "1", input 3 is switched off.
                If (command.Attributes.ContainsKey(activeSourceId.ToString()) = False) AndAlso (TryFindXNodeMixSourceById(activeSourceId, foundInputSource) = True) AndAlso (foundInputSource.InputActive = True) Then
                    'all active input sources that do not have a value are assumed to nulled
                    'when the value is null the source is inactive

                    foundInputSource.InputActive = False

                    'add to changed list
                    PropertyChangedList.Add(New SapObjectPropertyChangedEventArgs(foundInputSource, XNodeMixInput.sm_InputActive_PropertyName, Nothing))
                End If
            Next

            ' Each attribute key must parse as an input id and name an existing input, and its
            ' value must parse as an integer; any pair that fails one of these checks is skipped
            ' without error.
            For Each inputSourceAttribute In command.Attributes
                If (Int32.TryParse(inputSourceAttribute.Key, inputId) = True) AndAlso (TryFindXNodeMixSourceById(inputId, foundInputSource) = True) AndAlso (Int32.TryParse(inputSourceAttribute.Value, gainValue) = True) Then
                    ' Incoming gain is in tenths, so the value "-35" becomes -3.5 and is stored as
                    ' the text "-3.5". A change is recorded only when this text differs from the
                    ' stored Gain.
                    setGain = gainValue / 10.0
                    If (foundInputSource.Gain <> setGain.ToString) Then
                        foundInputSource.Gain = setGain.ToString()

                        'add to changed list
                        PropertyChangedList.Add(New SapObjectPropertyChangedEventArgs(foundInputSource, XNodeMixInput.sm_Gain_PropertyName, Nothing))
                    End If
                End If
            Next

            Return PropertyChangedList
        End Function

        Public Function GenerateSendToEquipmentCommand(ByVal propertyName As String, ByVal propertyValue As String) As LwrpCommand Implements ILwrpCustomCommandProcessor.GenerateSendToEquipmentCommand
            '' Mix elements cannot create a send to equipment command 
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets the mix name from the numeric PortId and the device type, then creates inputNum
        ''' inputs numbered from 1. If PortId is not numeric, or the device type leaves the name
        ''' empty, the name falls back to PortId.
        ''' </summary>
        Public Sub Customize(deviceTypeName As String) Implements ICustomizeByDeviceType.Customize
            Dim inputNum As Integer = 0
            Dim friendlyName As String = String.Empty
            Dim portNum As Integer
            Dim newInput As XNodeMixInput
            Dim k As Integer

            If (Int32.TryParse(Me.PortId, portNum) = True) Then
                Select Case deviceTypeName.ToLowerInvariant()
                    Case "axiaxnode.combo"
                        ' Combo ports up to 22 use the general SRC/LINE naming. Ports 23 and 24
                        ' are the AES pair, and higher ports get no name here. Every combo mix
                        ' gets 25 inputs.
                        If (portNum <= 22) Then
                            friendlyName = GetGeneralOutputId(portNum)
                        Else
                            Select Case portNum
                                Case 23
                                    friendlyName = "AES_L"
                                Case 24
                                    friendlyName = "AES_R"
                            End Select
                        End If

                        inputNum = 25
                    ' Router and GPIO devices set neither a name nor an input count, so the mix is
                    ' named after PortId and has no inputs.
                    Case "axiaxnode.router"
                    Case "axiaxnode.aes4x4"
                        If (portNum <= 16) Then
                            friendlyName = GetGeneralOutputId(portNum)
                        Else
                            ' Ports above 16 are numbered in AES pairs. Port 18 is even: (18 - 16)
                            ' / 2 = 1 gives AES_1_R. Port 19 is odd: (19 + 1 - 16) / 2 = 2 gives
                            ' AES_2_L.
                            If (portNum = 17) Then
                                friendlyName = "AES_1_L"
                            Else
                                If ((portNum Mod 2) = 0) Then
                                    friendlyName = "AES_" + (((portNum - 16) / 2.0).ToString()) + "_R"
                                Else
                                    friendlyName = "AES_" + (((portNum + 1 - 16) / 2.0).ToString()) + "_L"
                                End If
                            End If
                        End If

                        inputNum = 24
                    Case "axiaxnode.gpio"

                    Case "axiaxnode.analog4x4"
                        ' On analog4x4 devices, ports 1 and 2 are named RIV_1_L and RIV_1_R; all
                        ' other ports use the general naming.
                        If (portNum = 1) Then
                            friendlyName = "RIV_1_L"
                        ElseIf (portNum = 2) Then
                            friendlyName = "RIV_1_R"
                        Else
                            friendlyName = GetGeneralOutputId(portNum)
                        End If
                        inputNum = 24
                    Case "axiaxnode.mic"
                        friendlyName = GetGeneralOutputId(portNum)
                        inputNum = 20
                    ' Any device type not listed, compared in lower case, gets the general naming
                    ' and 24 inputs.
                    Case Else
                        friendlyName = GetGeneralOutputId(portNum)
                        inputNum = 24
                End Select
            End If

            If (friendlyName = String.Empty) Then
                friendlyName = Me.PortId
            End If

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_Name = friendlyName

                m_ThreadLocker.ExitWriteLock()
            End If

            ' Inputs are created with the device type, their 1-based number and this mix's PortId.
            ' Each Add goes through the list's events, which hooks the input's ActiveChanged
            ' handler.
            If (inputNum > 0) Then
                For k = 1 To inputNum
                    newInput = New XNodeMixInput(deviceTypeName, k, Me.PortId)

                    If (newInput IsNot Nothing) Then
                        MixerSources.Add(newInput)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Odd ports are left channels and even ports are right channels, paired in twos. Port 5
        ''' gives (5 + 1) / 2 = 3, so SRC_3_L, and port 6 gives SRC_3_R. Ports 17 to 24 become LINE
        ''' pairs, so port 19 gives LINE_2_L. Any other port, including zero or negative ones, is
        ''' returned as its plain number.
        ''' </summary>
        Private Shared Function GetGeneralOutputId(port As Integer) As String
            Dim sid As String = String.Empty

            If ((port = 1)) Then
                sid = "SRC_1_L"
            ElseIf (((port <= 16) AndAlso (port > 1))) Then
                If ((port Mod 2) = 0) Then
                    ' In VB, / is floating-point division, but the odd/even test keeps the
                    ' quotient whole, so it prints without a fraction, for example 3 rather than
                    ' 3.5.
                    sid = "SRC_" + (port / 2).ToString() + "_R"
                Else
                    sid = "SRC_" + ((port + 1) / 2).ToString() + "_L"
                End If
            ElseIf (((port <= 24) AndAlso (port > 16))) Then
                If ((port Mod 2) = 0) Then
                    sid = "LINE_" + ((port - 16) / 2).ToString() + "_R"
                Else
                    sid = "LINE_" + ((port + 1 - 16) / 2).ToString() + "_L"
                End If
            Else
                sid = port.ToString()
            End If

            Return sid
        End Function

        ''' <summary>
        ''' Adds this object's input list under the key "MixerSources" to the base dictionary.
        ''' Dictionary.Add throws if the base already holds that key.
        ''' </summary>
        Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
            Dim currentDictionary As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable) = MyBase.GetSapSubObjectLists()

            currentDictionary.Add("MixerSources", Me.MixerSources)

            Return currentDictionary
        End Function

        ''' <summary>
        ''' Builds the element name, then the port id, then id:gain pairs for the active inputs in
        ''' ascending id order. Inputs with an empty Gain are left out, so a mix with gains set on
        ''' inputs 1 and 3 yields the element name followed by " &lt;port&gt; 1:-3.5 3:0". Gain is
        ''' written as its stored text.
        ''' </summary>
        Public Shared Overloads Function ToString(mixOut As Mix) As String
            Dim returnString As String = LwrpRoot.ElementNames.Mix & " " & mixOut.PortId
            Dim mixOutputSource As XNodeMixInput = Nothing

            For Each inputId As Integer In mixOut.m_ActiveSourceIds.Values.OrderBy(Function(item) item).ToList
                If (mixOut.TryFindXNodeMixSourceById(inputId, mixOutputSource) = True) Then
                    If (mixOutputSource.Gain <> String.Empty) Then
                        returnString += " " + mixOutputSource.InputId.ToString() + ":" + mixOutputSource.Gain
                    End If
                End If
            Next

            Return returnString
        End Function

        ''' <summary>if the property with propertyName is a part of the sap object's real data model, then set the value on the real data model object that is stored
        ''' in this class or one of its children.  If the propertyName is not a property in the data model then get the property from the derived class and set it,
        ''' or throw an exception if the propertyName can't be found in either location.
        ''' It returns a list of the property name's that were changed.  i.e. A property may change after being set to a different value that was originally provided
        ''' The value may be modified because of bounds checking or other validations</summary>
        ''' <param name="PropertyName ">property name</param>
        ''' <param name="value">string value that can be interpreted into the correct value of the property.
        ''' EX string "5" can be interpreted as a property that is an integer</param>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Return MyBase.SetPropertyValueByName(PropertyName, value)
        End Function
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim propertyValue As Object = Nothing

            ' Only Name is resolved here, matched case-insensitively against the property's own
            ' name. Any other name, or a Name value of Nothing, is passed to the base class.
            If (String.Equals(propertyName, NameOf(Name), StringComparison.OrdinalIgnoreCase) = True) Then
                propertyValue = Me.Name
            End If

            If (propertyValue Is Nothing) Then
                propertyValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return propertyValue
        End Function
    End Class

    <SapObjectAttribute()>
    Public Class Mtr
        Inherits SapObject

        ''' <summary>
        ''' The instance form delegates to the shared overload. Both copy field references only
        ''' through MemberwiseClone.
        ''' </summary>
        Public Function ShallowCopy() As Mtr
            Return Mtr.ShallowCopy(Me)
        End Function
        Public Shared Function ShallowCopy(target As Mtr) As Mtr
            Dim tempMtr As Mtr = CType(target.MemberwiseClone(), Mtr)

            Return tempMtr
        End Function

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim valueChanged As Boolean = False

            Dim convertedValue As String = LwcpMessageProperty.CleanString(value)

            Dim changedPropertys As New List(Of String)
            If (valueChanged = True) Then
                changedPropertys.Add(PropertyName)
            End If

            Return changedPropertys
        End Function
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim propertyValue As Object = Nothing

            ' FriendlyName is matched case-insensitively against sm_FriendlyName. Every other
            ' name, or a Nothing result, falls through to GetBasePropertyValueByName.
            If (String.Equals(propertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) = True) Then
                propertyValue = Me.FriendlyName
            End If

            If (propertyValue Is Nothing) Then
                propertyValue = GetBasePropertyValueByName(propertyName)
            End If

            Return propertyValue
        End Function
    End Class
End Namespace
