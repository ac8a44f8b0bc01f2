' Tracks timed GPIO pulses keyed by Livewire channel, pin and GPIO type, and reports when each one
' is created and when it runs out. AddPulse and RemovePulse change the Pulses collection. Its
' CollectionChanged handler raises PulseCreated for additions, and switches one timer between a
' slow idle interval and a fast tick while any pulse is pending. On each Elapsed, the timer
' removes pulses whose completion time has passed and raises PinPulse. Property-change notices
' from the items are passed upward with this object added to their path.
Imports System.Collections.Concurrent
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.ComponentModel
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Collections.Concurrent.Generic
Imports System.Threading
Imports NLog

Namespace MulticastGpio
	<SapObjectAttribute()> _
	Public Class PulseTimer
		Implements IThreadsafeBubblingNotifier

		''' <summary>
		''' Taken for writing in the constructor while the collection and timer are built; other
		''' code reaches it through ThreadLocker.
		''' </summary>
		Private m_ThreadLocker As ReaderWriterLockSlim = New ReaderWriterLockSlim

		Public ReadOnly Property ThreadLocker() As ReaderWriterLockSlim Implements IThreadsafeNotifier.ThreadLocker
		Get
			Return m_ThreadLocker
		End Get
		End Property

		<SapSubObjectList(GetType(PulseTimerItem))> _
		Public ReadOnly Property Pulses() As BubblingNotifyingCollection(Of PulseTimerItem)
			Get
				Return m_Pulses
			End Get
		End Property
		Private WithEvents m_Pulses As BubblingNotifyingCollection(Of PulseTimerItem)
		''' <summary>
		''' WithEvents lets the Handles clauses below attach to whatever instance is assigned here,
		''' so the constructor's assignments wire up the handlers.
		''' </summary>
		Private WithEvents m_PulseTimer As Timers.Timer

		''' <summary>
		''' Intervals are in milliseconds, and the timer fires at the first tick on or after a
		''' pulse's completion time. Example: a pulse completing 10 ms after a 25 ms tick is caught
		''' by the next tick, 15 ms later.
		''' </summary>
		Private Const SANITYCHECKTIME As Integer = 1000
		Private Const TICKTIME As Integer = 25
		Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(ByteProtocolClient).FullName)

		Public Event BubblePropertyChanged As BubblePropertyChangedEventHandler Implements IBubbleNotifyPropertyChanged.BubblePropertyChanged
		Public Event BubblePropertyChanging As BubblePropertyChangingEventHandler Implements IBubbleNotifyPropertyChanging.BubblePropertyChanging
		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
		Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

		Protected Sub OnPropertyChanging(ByVal e As IPropertyChangingEventArgs)
			RaiseEvent PropertyChanging(Me, e)
		End Sub

		Protected Sub OnPropertyChanged(ByVal e As IPropertyChangedEventArgs)
			RaiseEvent PropertyChanged(Me, e)
		End Sub

		Protected Sub OnBubblePropertyChanging(ByVal e As IBubblePropertyChangingEventArgs)
			RaiseEvent BubblePropertyChanging(Me, e)
		End Sub

		Protected Sub OnBubblePropertyChanged(ByVal e As IBubblePropertyChangedEventArgs)
			RaiseEvent BubblePropertyChanged(Me, e)
		End Sub

		' Away we go!
		Public Sub New()
			' A timeout of -1 waits without limit, so the lock is always obtained; the timer
			' starts at the idle interval.
			If m_ThreadLocker.TryEnterWriteLock(-1) Then
				m_Pulses = New BubblingNotifyingCollection(Of PulseTimerItem)

				m_PulseTimer = New Timers.Timer
				m_PulseTimer.Interval = SANITYCHECKTIME
				m_PulseTimer.Enabled = True
				m_ThreadLocker.ExitWriteLock()
			End If
		End Sub

		' pass the message freely
		Private Sub m_Pulses_BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs) Handles m_Pulses.BubblePropertyChanging
			' bubble the message we recieved out to our parent, indicating that this object is going to see a property change
			Dim appendedArgs As IBubblePropertyChangingEventArgs = e.AppendObjectPath(Me)
			OnBubblePropertyChanging(appendedArgs)
			' If a listener above cancelled the extended args, the cancel is passed back to the
			' original args so the item's change can be vetoed.
			If appendedArgs.Cancelled Then
				e.Cancel()
			End If
		End Sub

		Private Sub m_Pulses_BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs) Handles m_Pulses.BubblePropertyChanged
			' bubble the message we recieved out to our parent, indicating that this object has seen a property change
			OnBubblePropertyChanged(e.CopyAndAppendObjectPath(Me))
		End Sub

		''' <summary>
		''' Expired pulses are gathered first and removed in a second pass, so Pulses is not changed
		''' while it is being enumerated.
		''' </summary>
		Private Sub m_PulseTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_PulseTimer.Elapsed
			Dim expiredPulse As PulseTimerItem, removedPulse As PulseTimerItem

			Dim expiredPulses As New List(Of PulseTimerItem)
			Dim tickTime As DateTimeOffset = DateTimeOffset.Now

			For Each expiredPulse In Pulses
				With expiredPulse
					' CompareTo against Nothing compares with the default DateTimeOffset, and a
					' non-zero result converts to True, so only pulses whose InitTime has been set
					' are checked.
					If .InitTime.CompareTo(Nothing) Then
						' A completion time equal to or before the tick counts as expired.
						If tickTime.CompareTo(.CompletionTime) >= 0 Then
							expiredPulses.Add(expiredPulse)
						End If
					End If
				End With
			Next

			' Each removal also fires CollectionChanged, which puts the timer back on the idle
			' interval once the last pulse is gone.
			For Each removedPulse In expiredPulses
				' A failed removal is only logged; PinPulse is not raised for that pulse.
				If Not Pulses.TryRemove(removedPulse) Then
					sm_Logger.Log(LogLevel.[Error], String.Format("Could not remove completed pulse on Livewire Channel {0} at " & "pin {1}", removedPulse.LwChannel, removedPulse.Pin))
					Continue For
				End If

				' since it's completed
				OnPinPulse(New PinPulseEventArgs(removedPulse))
			Next
		End Sub

		''' <summary>
		''' Runs for additions and removals alike: only additions raise PulseCreated, but every
		''' change re-evaluates the timer interval.
		''' </summary>
		Private Sub m_Pulses_CollectionChanged(sender As Object, e As IConcurrentCollectionChangedEventArgs) Handles m_Pulses.CollectionChanged
			If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
				Dim pulse As PulseTimerItem = TryCast(e.ChangedItem, PulseTimerItem)
				If pulse IsNot Nothing Then
					OnPulseCreated(New PinPulseEventArgs(pulse))
				End If
			End If

			If Pulses.Count > 0 Then
				' The interval is touched only when it differs, so later additions do not restart
				' the countdown. Toggling Enabled restarts the timer at the new rate. Example: the
				' first add sees 1000 and switches to 25.
				If m_PulseTimer.Interval <> TICKTIME Then
					m_PulseTimer.Enabled = False
					m_PulseTimer.Interval = TICKTIME
					m_PulseTimer.Enabled = True
				End If
			ElseIf m_PulseTimer.Interval <> SANITYCHECKTIME Then
				m_PulseTimer.Enabled = False
				m_PulseTimer.Interval = SANITYCHECKTIME
				m_PulseTimer.Enabled = True
			End If
		End Sub

		''' <summary>
		''' Linear scan that returns the first pulse matching all three keys, or Nothing; AddPulse
		''' relies on it to keep one pulse per key.
		''' </summary>
		Public Function FindPulse(ByVal lwChannel As Int16, ByVal pin As Int32, ByVal gpioType As PinChange.Gpio_Type) As PulseTimerItem
			Dim pulse As PulseTimerItem
			Dim currentPulse As PulseTimerItem = Nothing

			For Each pulse In Pulses
				If pulse.LwChannel = lwChannel AndAlso pulse.Pin = pin AndAlso pulse.GpioType = gpioType Then
					currentPulse = pulse
					Exit For
				End If
			Next

			Return currentPulse
		End Function

		'-/
		'An important thing to note, the authority of the action is given at the time of the initial request
		'Otherwise, we wind up setting the pin active/inactive multiple times.
		'-/
		Public Function AddPulse(ByVal lwChannel As Int16, ByVal pin As Int32, ByVal duration As Int64, ByVal pinState As String, ByVal gpioType As PinChange.Gpio_Type, ByVal authoritative As Boolean) As Boolean
			Dim result As Boolean = False
			Dim currentPulse As PulseTimerItem

			currentPulse = FindPulse(lwChannel, pin, gpioType)

			' A new pulse's result is whatever TryAdd reports, and a successful add raises
			' PulseCreated through CollectionChanged.
			If currentPulse Is Nothing Then
				currentPulse = New PulseTimerItem(lwChannel, pin, duration, pinState, gpioType, authoritative)
				result = Pulses.TryAdd(currentPulse)
			Else
				' theoretically the original entity and nothing changed.
				' reset the time
				With currentPulse
					' The existing pulse is updated in place and its InitTime restamped; the
					' collection does not change, so no PulseCreated is raised.
					.Pin = pin
					.Duration = duration
					.PinState = pinState
					.InitTime = DateTimeOffset.Now
					.Authoritative = authoritative
				End With
				result = True
			End If

			Return result
		End Function

		''' <summary>
		''' Only pin changes with a positive PulseLength are added. One failed add makes the result
		''' False, but the loop still handles every change, and an empty message returns True.
		''' </summary>
		Public Function AddPulse(ByVal msg As MulticastGpioMessage, ByVal authoritative As Boolean) As Boolean
			Dim result As Boolean = True

			Dim change As PinChange
			For Each change In msg.PinChanges
				With change
					If .PulseLength > 0 Then
						If Not AddPulse(.LivewireChannel, .Pin, .PulseLength, .PinState, .GpioType, authoritative) Then
							result = False
						End If
					End If
				End With
			Next

			Return result
		End Function

		''' <summary>
		''' A missing pulse counts as removed, so repeated calls return True; this path never raises
		''' PinPulse.
		''' </summary>
		Public Function RemovePulse(ByVal lwChannel As Int16, ByVal pin As Int32, ByVal gpioType As PinChange.Gpio_Type) As Boolean
			Dim result As Boolean = False
			Dim currentPulse As PulseTimerItem

			currentPulse = FindPulse(lwChannel, pin, gpioType)
			If currentPulse IsNot Nothing Then
				result = Pulses.TryRemove(currentPulse)
			Else
				' it's -gone-
				result = True
			End If

			Return result
		End Function

		''' <summary>
		''' Unlike the adding overload, every pin change is tried regardless of PulseLength.
		''' </summary>
		Public Function RemovePulse(ByVal msg As MulticastGpioMessage) As Boolean
			Dim result As Boolean = True

			Dim change As PinChange
			For Each change In msg.PinChanges
				With change
					If Not RemovePulse(.LivewireChannel, .Pin, .GpioType) Then
						result = False
					End If
				End With
			Next

			Return result
		End Function

		''' <summary>
		''' Raised from the Elapsed handler, so subscribers run on the timer's thread rather than
		''' the caller's.
		''' </summary>
		Public Event PinPulse As PinPulseEventHandler
		Private Sub OnPinPulse(e As PinPulseEventArgs)
			RaiseEvent PinPulse(Me, e)
		End Sub

		Public Delegate Sub PinPulseEventHandler(sender As Object, e As PinPulseEventArgs)

		Public Event PulseCreated As PulseCreatedEventHandler
		Private Sub OnPulseCreated(e As PinPulseEventArgs)
			RaiseEvent PulseCreated(Me, e)
		End Sub

		Public Delegate Sub PulseCreatedEventHandler(sender As Object, e As PinPulseEventArgs)
	End Class
End Namespace
