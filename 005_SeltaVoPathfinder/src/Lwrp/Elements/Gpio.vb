Imports SeltaVo.Pathfinder.Sap2
Namespace Lwrp.Elements

<SapObject()>
Public MustInherit Class Gpio
    Inherits LwrpIndexedElement
    Implements IGpio

    Protected m_PinStates As String = String.Empty
    Private Shared m_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(Gpio).FullName)

#Disable Warning BC40000 ' Type or member is obsolete
    Public Sub New()  ' needed for reflection in server load sap objects
#Enable Warning BC40000 ' Type or member is obsolete
        ' Because m_Pins is declared WithEvents, assigning it here hooks the SubObjectAdded and
        ' SubObjectRemoved handlers.
        m_Pins = New SapObjectList(Of GpioPinState)
    End Sub

    Public MustOverride Overrides Function Equals(target As ILwrpIndexedElement) As Boolean
    Public MustOverride Overrides Function ToString() As String

    Private WithEvents m_Pins As SapObjectList(Of GpioPinState)
    Private Sub m_Pins_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Pins.SubObjectAdded
        _SubObjectAdded(sender, e, False)
    End Sub
    Private Sub m_Pins_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Pins.SubObjectRemoved
        _SubObjectRemoved(sender, e, False)
    End Sub

    Public Event NeedGpioName As EventHandler(Of NeedGpioNameEventArgs)

    Private Sub OnNeedGpioName(e As NeedGpioNameEventArgs)
        RaiseEvent NeedGpioName(Me, e)
    End Sub

    ''' <summary>
    ''' Produces seed, a space, PortId, a space, PinStates and then CRLF. For example, seed "", port
    ''' "1" and state "hl" give " 1 hl" followed by CRLF.
    ''' </summary>
    Public Shared Overloads Function ToString(ByVal source As IGpio, Optional seed As String = "") As String
        Dim s As String = seed
        s &= " " : s &= source.PortId
        s &= " " : s &= source.PinStates
        s &= vbCrLf

        Return s
    End Function

    ''' <summary>
    ''' Compare to see if they are equal
    ''' </summary>
    ''' <returns>False not equal, True equal</returns>
    Public Shared Function Equals_PinStates(ByVal pinStateOne As String, ByVal pinStateTwo As String,
                                            Optional ignoreCase As Boolean = True) As Boolean

        Dim retValue As Boolean

        ' For single characters, an x on either side counts as a match. The Integer result from If
        ' converts to Boolean, with 1 meaning True.
        If pinStateOne.Length = 1 AndAlso pinStateTwo.Length = 1 Then
            Dim type As StringComparison = CType(If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal), StringComparison)
            retValue = If(String.Equals(pinStateOne, pinStateTwo, type) OrElse
                          String.Equals(pinStateOne, "x", StringComparison.OrdinalIgnoreCase) OrElse
                          String.Equals(pinStateTwo, "x", StringComparison.OrdinalIgnoreCase), 1, 0)

        ElseIf pinStateOne.IsNullOrEmpty OrElse pinStateTwo.IsNullOrEmpty Then
            Return False
        ElseIf pinStateOne.Length > 1 OrElse pinStateTwo.Length > 1 Then
            retValue = True
            Dim maxLength As Integer = If(pinStateOne.Length > pinStateTwo.Length, pinStateOne.Length, pinStateTwo.Length)
            maxLength -= 1
            For ix As Integer = 0 To maxLength
                Dim stringOne As String
                If ix >= pinStateOne.Length Then
                    stringOne = "x"
                Else
                    stringOne = pinStateOne.Substring(ix, 1)
                End If

                Dim stringTwo As String
                If ix >= pinStateTwo.Length Then
                    stringTwo = "x"
                Else
                    stringTwo = pinStateTwo.Substring(ix, 1)
                End If

                retValue = If(retValue AndAlso Equals_PinStates(stringOne, stringTwo, ignoreCase), 1, 0)
                If Not retValue Then Exit For
            Next
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Computes pin state
    ''' </summary>
    ''' <remarks>
    ''' <para>If currentPinState.Length = 1 And proposedPinState.Length = 1
    ''' <list type="bullet">
    ''' <item>If they are the same then current</item>
    ''' <item>If one is unknown x then the one that is not unknown</item>
    ''' <item>If both are unknown then proposed</item>
    ''' </list>
    ''' </para>
    ''' <para>If either current or proposed state is greater the 1 </para>
    ''' <para>If they don't equal each other</para>
    ''' <code>
    ''' if current = "h" then proposed = "l", then  new state is "hl"
    ''' </code>
    ''' </remarks>
    Protected Shared Function Combine_PinStates(ByVal currentPinState As String, ByVal proposedPinState As String,
                                                Optional ignoreCase As Boolean = True) As String
        Dim rv As String = String.Empty

        ' Two single characters: if they are equal the current one is kept, an x on one side
        ' yields the other side, and otherwise the proposed one wins. Two x values give x.
        If currentPinState.Length = 1 AndAlso proposedPinState.Length = 1 Then
            Dim type As StringComparison = CType(If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal), StringComparison)
            If String.Equals(currentPinState, proposedPinState, type) Then
                rv = currentPinState
            ElseIf String.Equals(currentPinState, "x", StringComparison.OrdinalIgnoreCase) Then
                rv = proposedPinState
            ElseIf String.Equals(proposedPinState, "x", StringComparison.OrdinalIgnoreCase) Then
                rv = currentPinState
            Else
                rv = proposedPinState
            End If
        Else
            ' Position by position, a missing character counting as x, so a write to an empty
            ' state is taken whole.
            Dim maxLength As Integer = If(currentPinState.Length > proposedPinState.Length, currentPinState.Length, proposedPinState.Length)
            maxLength -= 1
            For ix As Integer = 0 To maxLength
                Dim stringOne As String
                If ix >= currentPinState.Length Then
                    stringOne = "x"
                Else
                    stringOne = currentPinState.Substring(ix, 1)
                End If

                Dim stringTwo As String
                If ix >= proposedPinState.Length Then
                    stringTwo = "x"
                Else
                    stringTwo = proposedPinState.Substring(ix, 1)
                End If

                rv &= Combine_PinStates(currentPinState:=stringOne, proposedPinState:=stringTwo, ignoreCase:=ignoreCase)
            Next
        End If

        Return rv
    End Function

    ''' <summary>
    ''' Friendly name for the Gpio (asks the NeedGpioName handlers, defaults to the lwrp name and port id)
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
    <FriendlyName>
    Public Overrides ReadOnly Property FriendlyName As String
        Get
            ' Handlers may fill ReturnName, and the last value written wins. If it is left empty,
            ' the name falls back to the lwrp name followed by PortId.
            Dim e As NeedGpioNameEventArgs
            Dim rv As String = String.Empty
            e = New NeedGpioNameEventArgs
            OnNeedGpioName(e)
            If e.ReturnName = String.Empty Then
                rv = GetLwrpName() & " " & PortId
            Else
                rv = e.ReturnName
            End If
            Return rv
        End Get
    End Property

    ''' <summary>
    ''' The pin state
    ''' <remarks>l low, h high, x unknown(passthru current value)
    ''' </remarks>
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
    Public Property PinStates As String Implements IGpio.PinStates
        Get
            Dim rp As String = String.Empty
            ' A timeout of -1 waits without limit. If the lock is not taken, an empty string is
            ' returned.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                rp = m_PinStates
                m_ThreadLocker.ExitReadLock()
            End If
            Return rp
        End Get
        Set(value As String)
            ' Quotes are stripped first, so a quoted value such as "hl" with its quote marks
            ' compares and merges the same as hl.
            value = value.Replace("""", String.Empty)
            Dim currentPinState As String = PinStates

            ' Equality treats x as matching anything, so a write that only adds x positions
            ' returns here and changes nothing.
            If Equals_PinStates(value, currentPinState, True) Then Return ' nothing happens, no raising the event changed then we are done
            Dim oldPinStates As String = currentPinState

            ' Merge rather than replace: an x in the write keeps the stored pin, and a shorter
            ' write is padded with x. For example, stored "hl" written "xh" gives "hh".
            value = Combine_PinStates(currentPinState, value, True)

            ' Listeners up the tree may cancel the write.
            Dim changing As New SeltaVo.ComponentModel.BubblePropertyChangingEventArgs(Of String)(Me, NameOf(PinStates), oldPinStates, value)
            OnBubblePropertyChanging(changing)
            If changing.Cancelled Then Return

            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_PinStates = value
                m_ThreadLocker.ExitWriteLock()
            End If
            OnBubblePropertyChanged(New SeltaVo.ComponentModel.BubblePropertyChangedEventArgs(Of String)(Me, NameOf(PinStates), oldPinStates, value))

            ' Pins only ever grow. Ids are 1-based strings matching positions in the state string,
            ' so a shorter state leaves the extra pins untouched.
            If Pins.Count < value.Length Then
                'add additional pins
                For ix As Integer = Pins.Count + 1 To value.Length
                    ' New pins start at "h". The loop below then sets each one to the character at
                    ' its position.
                    Pins.TryAdd(New GpioPinState(ix.ToString, "h"), Nothing)
                Next
            End If

            ' Pins are looked up by Id, not by list order, so position ix is applied to the pin
            ' whose Id is ix.
            For ix As Integer = 1 To value.Length
                For Each pin As GpioPinState In m_Pins
                    If pin.Id = ix.ToString Then
                        ' This is an ordinal, case-sensitive match. SetPin, which raises the
                        ' change event, is only called when the character differs.
                        If String.Equals(pin.PinState, value.Substring(ix - 1, 1)) Then
                            Exit For
                        Else
                            pin.SetPin(value.Substring(ix - 1, 1))
                        End If
                        Exit For
                    End If
                Next
            Next
        End Set
    End Property

    ''' <summary>
    ''' Each gpio pin
    ''' </summary>
    <SapSubObjectList()>
    Public ReadOnly Property Pins As SapObjectList(Of GpioPinState)
        Get
            Return m_Pins
        End Get
    End Property

    Public Overrides ReadOnly Property SapId As String
        Get
            Return PortId
        End Get
    End Property

#Disable Warning BC40000 ' Type or member is obsolete
    Public Overrides Function GetSapSubObjectLists() As Generic.Dictionary(Of String, IEnumerable)
#Enable Warning BC40000 ' Type or member is obsolete
        Dim rv = MyBase.GetSapSubObjectLists()
        ' The key comes from NameOf, so it follows any rename of Pins.
        rv.Add(NameOf(Pins), Pins)
        Return rv
    End Function

#Disable Warning BC40000 ' Type or member is obsolete
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
#Enable Warning BC40000 ' Type or member is obsolete
        Dim retMessages As New List(Of String),
            hasChange As Boolean = False
        ' make sure that value is clean
        Dim cleanValue As String = Lwcp.LwcpMessageProperty.CleanString(value)
        ' PropertyName is only reported when the cleaned value differs from the current one. The
        ' stored value can still differ from cleanValue, because PinStates merges what it is
        ' given.
        If String.Equals(PropertyName, NameOf(PinStates), StringComparison.OrdinalIgnoreCase) Then
            If PinStates <> cleanValue Then
                PinStates = cleanValue
                hasChange = True
            End If
        ElseIf String.Equals(PropertyName, NameOf(PortId), StringComparison.OrdinalIgnoreCase) Then
            If PortId <> cleanValue Then
                PortId = cleanValue
                hasChange = True
            End If
        End If
        If hasChange Then retMessages.Add(PropertyName)
        Return retMessages
    End Function

#Disable Warning BC40000 ' Type or member is obsolete
    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
#Enable Warning BC40000 ' Type or member is obsolete
        Dim retValue As Object = Nothing
        If String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            retValue = Me.FriendlyName
        ElseIf String.Equals(propertyName, NameOf(PinStates), StringComparison.OrdinalIgnoreCase) Then
            retValue = Me.PinStates
        ElseIf String.Equals(propertyName, NameOf(Pins), StringComparison.OrdinalIgnoreCase) Then
            retValue = Me.Pins
        ElseIf String.Equals(propertyName, NameOf(PortId), StringComparison.OrdinalIgnoreCase) Then
            retValue = Me.PortId
        End If
        ' The base class is asked when no name matched, and also when the matched property
        ' returned Nothing.
        If retValue Is Nothing Then retValue = MyBase.GetPropertyValueByName(propertyName)
        Return retValue
    End Function
End Class
End Namespace
