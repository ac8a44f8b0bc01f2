' Holds the multicast GPIO ports as the data root of a SAP object tree, and relays change notices
' from the port collection upward with this root appended to each object path. Adding or removing
' a port reports a sub-object change to the tree, and a port whose PortId parses as a Short also
' raises PortAdded. The root refuses a second port with a PortId that is already present.
' PrepareUpdate turns an incoming MulticastGpioMessage into pending PinStates change notices
' without applying them, using FindPort to match each pin change to a port by channel number.
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.ComponentModel
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Collections.Concurrent.Generic
Imports System.ComponentModel
Imports System.Threading

Namespace MulticastGpio

<SapObject("data", False, False)> _
Public Class MulticastGpioDataRoot
    Inherits SapObject
    Implements IThreadsafeBubblingNotifier
    Implements IDataRoot

    ''' <summary>
    ''' Exposed through ThreadLocker so that callers can coordinate reads and writes on this root.
    ''' </summary>
    Private m_ThreadLocker As New ReaderWriterLockSlim
    ''' <summary>
    ''' Declared WithEvents so that the handlers below receive the collection's change and bubbling
    ''' notices.
    ''' </summary>
    Private WithEvents m_Ports As BubblingNotifyingCollection(Of MulticastGpioPort)

    Public Event BubblePropertyChanged As ComponentModel.BubblePropertyChangedEventHandler Implements IThreadsafeBubblingNotifier.BubblePropertyChanged
    Public Event BubblePropertyChanging As ComponentModel.BubblePropertyChangingEventHandler Implements IThreadsafeBubblingNotifier.BubblePropertyChanging
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements IThreadsafeBubblingNotifier.PropertyChanged
    Public Event PropertyChanging As ComponentModel.PropertyChangingEventHandler Implements IThreadsafeBubblingNotifier.PropertyChanging
    Public Event PortAdded(ByVal sender As Object, ByVal e As PortAddedEventArgs)

    Private Sub OnPropertyChanging(ByVal e As ComponentModel.IPropertyChangingEventArgs)
        RaiseEvent PropertyChanging(Me, e)
    End Sub

    Private Sub OnPropertyChanged(ByVal e As ComponentModel.IPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    Private Sub OnBubblePropertyChanging(ByVal e As ComponentModel.IBubblePropertyChangingEventArgs)
        RaiseEvent BubblePropertyChanging(Me, e)
    End Sub

    Private Sub OnBubblePropertyChanged(ByVal e As ComponentModel.IBubblePropertyChangedEventArgs)
        RaiseEvent BubblePropertyChanged(Me, e)
    End Sub

    Private Sub OnPortAdded(ByVal e As PortAddedEventArgs)
        RaiseEvent PortAdded(Me, e)
    End Sub

    Public Sub New()

        ' The collection is created under the write lock. Assigning it to the WithEvents field
        ' connects the handlers.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_Ports = New BubblingNotifyingCollection(Of MulticastGpioPort)
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub
    Public ReadOnly Property ThreadLocker As ReaderWriterLockSlim Implements IThreadsafeNotifier.ThreadLocker
        Get
            Return m_ThreadLocker
        End Get
    End Property
    <SapSubObjectList(GetType(MulticastGpioPort))> _
    Public ReadOnly Property Ports As BubblingNotifyingCollection(Of MulticastGpioPort)
        Get
            Return m_Ports
        End Get
    End Property

    Private Sub m_Ports_BubblePropertyChanged(ByVal sender As Object, ByVal e As SeltaVo.ComponentModel.IBubblePropertyChangedEventArgs) Handles m_Ports.BubblePropertyChanged
        ' Adds this root to the object path before forwarding the notice, so listeners see the
        ' full path from the root down.
        Dim newE As IBubblePropertyChangedEventArgs = e.CopyAndAppendObjectPath(Me)
        OnBubblePropertyChanged(newE)

    End Sub

    Private Sub m_Ports_BubblePropertyChanging(ByVal sender As Object, ByVal e As SeltaVo.ComponentModel.IBubblePropertyChangingEventArgs) Handles m_Ports.BubblePropertyChanging
        Dim newE As IBubblePropertyChangingEventArgs = e.AppendObjectPath(Me)
        OnBubblePropertyChanging(newE)
        'use return information to alter state
        If newE.Cancelled Then
            e.Cancel()
        End If
    End Sub

    Private Sub m_Ports_CollectionChanged(ByVal sender As Object, ByVal e As Collections.Concurrent.IConcurrentCollectionChangedEventArgs) Handles m_Ports.CollectionChanged

        ' Add and delete notices are handled. Any other change type is ignored.
        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
            Dim addedPort As MulticastGpioPort = TryCast(e.ChangedItem, MulticastGpioPort)
            Dim portnum As Short
            ' A PortId that is not numeric, or that is outside the Short range, raises no
            ' PortAdded. The port is still reported to the tree below.
            If addedPort IsNot Nothing AndAlso Short.TryParse(addedPort.PortId, portnum) Then
                OnPortAdded(New PortAddedEventArgs(portnum))
            End If
            ' The SAP tree learns of the port, and of its Gpi and Gpo, through this notice.
            If addedPort IsNot Nothing Then _SubObjectAdded(Me, New SubObjectAddRemoveEventArgs(addedPort, New List(Of ISapObject), Nothing, Nothing))
        ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
            Dim removedPort As MulticastGpioPort = TryCast(e.ChangedItem, MulticastGpioPort)
            ' Removals are reported to the tree only. No event here mirrors PortAdded.
            If removedPort IsNot Nothing Then _SubObjectRemoved(Me, New SubObjectAddRemoveEventArgs(removedPort, New List(Of ISapObject), Nothing, Nothing))
        End If
    End Sub

    ''' <summary>
    ''' Builds one PinStates changing notice for each usable pin change in the message. Nothing is
    ''' raised or applied here. Pin changes whose channel has no port, and pins outside 1 to the
    ''' current PinStates length, are skipped. For any type other than MulticastGpioMessage the list
    ''' comes back empty.
    ''' </summary>
    Public Function PrepareUpdate(Of T)(ByVal update As T) As System.Collections.Generic.IList(Of ComponentModel.IBubblePropertyChangingEventArgs)
        Dim returnalue As New List(Of IBubblePropertyChangingEventArgs)
        Dim parentList As New List(Of Object)
        Dim finalPropertyNewvalue As Object = Nothing
        Dim finalPropertyContainingObject As Object = Nothing
        Dim newChildPropertyChanging As IBubblePropertyChangingEventArgs = Nothing
        Dim oldChildPropertyvalue As Object = Nothing
        If GetType(T) Is GetType(MulticastGpioMessage) Then
            Dim msg As MulticastGpioMessage = TryCast(update, MulticastGpioMessage)
            For Each PinChange In msg.PinChanges
                ' Starts the path over for each pin change: the root, then the matched port.
                parentList = New List(Of Object) From {Me}
                Dim portForChange As MulticastGpioPort = FindPort(PinChange.LivewireChannel)
                Dim expectedMinimumsize As Integer
                If portForChange IsNot Nothing Then
                    parentList.Add(portForChange)
                    If PinChange.GpioType = PinChange.Gpio_Type.GPI_Type Then
                        expectedMinimumsize = portForChange.Gpi.PinStates.Length
                        oldChildPropertyvalue = portForChange.Gpi.PinStates
                        finalPropertyContainingObject = portForChange.Gpi
                    ElseIf PinChange.GpioType = PinChange.Gpio_Type.GPO_Type Then
                        expectedMinimumsize = portForChange.Gpo.PinStates.Length
                        oldChildPropertyvalue = portForChange.Gpo.PinStates
                        finalPropertyContainingObject = portForChange.Gpo
                    End If
                    ' Pins are 1-based. Pin 0, or a pin beyond the current length, would produce a
                    ' string that does not line up with the existing states.
                    If PinChange.Pin >= 1 AndAlso PinChange.Pin <= expectedMinimumsize Then
                        ' The mask marks every other pin with "x" and places the new state at its
                        ' own position. For example, Pin 3 with state "1" and a length of 5 gives
                        ' "xx" + "1" + "xx", which is "xx1xx".
                        Dim newpinSateString As String = String.Join(String.Empty, Enumerable.Repeat("x", PinChange.Pin - 1))
                        newpinSateString = newpinSateString + PinChange.PinState
                        ' This pads the string back to the full length, so it always has as many
                        ' characters as the old PinStates. For the last pin, nothing is added.
                        If expectedMinimumsize > newpinSateString.Length Then
                            newpinSateString += String.Join(String.Empty, Enumerable.Repeat("x", expectedMinimumsize - newpinSateString.Length))
                        End If
                        If finalPropertyContainingObject IsNot Nothing AndAlso oldChildPropertyvalue IsNot Nothing Then
                            ' reverse the parent list order since the last element is actually the top level element and will actually be the first
                            ' element added since this ends up working back up the chain
                            parentList.Reverse()
                            newChildPropertyChanging = New BubblePropertyChangingEventArgs(Of String)(finalPropertyContainingObject, "PinStates", oldChildPropertyvalue, newpinSateString)
                            ' After the reverse, the port is appended first and the root last, so
                            ' the path grows from the Gpi or Gpo outward, just as it would when
                            ' bubbling up.
                            For Each parent In parentList
                                newChildPropertyChanging = newChildPropertyChanging.AppendObjectPath(parent)
                            Next
                            'add to the return list
                            returnalue.Add(newChildPropertyChanging)
                        End If
                    End If
                End If
            Next
        End If
        Return returnalue
    End Function
    ''' <summary>
    ''' searches for the first gpio port with the matching pinstate channel
    ''' </summary>
    Public Function FindPort(ByVal lwChannelNumber As Integer) As MulticastGpioPort
        Dim returnValue As MulticastGpioPort = Nothing
        Dim channelstring As String = lwChannelNumber.ToString
        For Each gpioPort As MulticastGpioPort In Me.Ports
            If gpioPort.PortId = channelstring Then
                returnValue = gpioPort
                Exit For
            End If
        Next
        Return returnValue
    End Function

    Public Function Serialize() As String Implements IDataRoot.Serialize

    End Function

    Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, IEnumerable)
        Dim lists As Dictionary(Of String, IEnumerable) = MyBase.GetSapSubObjectLists()
        ' Publishes the port collection under the key "Ports". The base result must not already
        ' hold that key, because Dictionary.Add throws on a duplicate.
        lists.Add(NameOf(Ports), Ports)
        Return lists
    End Function

    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        ' Every lookup goes to the base implementation; this class adds no properties of its own.
        Return GetBasePropertyValueByName(propertyName)
    End Function

    Public Overrides Function SetPropertyValueByName(ByVal propertyName As String, ByVal value As String) As List(Of String)
        Return New List(Of String)
    End Function

    Private Sub m_Ports_CollectionChanging(ByVal sender As Object, ByVal e As Collections.Concurrent.IConcurrentCollectionChangingEventArgs) Handles m_Ports.CollectionChanging
        'if adding a port that exists already cancel add
        If e.ListChangingType = ListChangingType.ItemAdded Then
            Dim addedPort As MulticastGpioPort = TryCast(e.ChangingItem, MulticastGpioPort)
            For Each gpioPort As MulticastGpioPort In Me.Ports
                ' Skips the item itself in case it already appears during enumeration, so a port
                ' is never rejected as a duplicate of itself.
                If e.ChangingItem IsNot gpioPort AndAlso gpioPort.PortId = addedPort.PortId Then
                    e.Cancel()
                    Exit For
                End If
            Next
        End If
    End Sub
End Class
End Namespace
