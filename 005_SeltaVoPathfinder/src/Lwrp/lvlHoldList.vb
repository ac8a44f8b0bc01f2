' Holds back level messages. AddOrUpdate keeps one entry per port id and direction, and a timer
' raises SendLvl with each entry's text once that entry has waited HoldTime milliseconds. A
' ReaderWriterLockSlim guards the hold time, the entry list and the timer's enabled flag, so
' callers on any thread and the timer's thread-pool callbacks see a consistent list. The timer
' runs only while entries are waiting: AddOrUpdate starts it, and the Elapsed handler or Clear
' stops it.
Imports System.Threading
Imports SeltaVo.Pathfinder.Lwrp.Elements.SubElements.Lvl

Namespace Lwrp
  Public Class LvlHoldList
    ''' <summary>
    ''' Raised once for each released entry, carrying the entry's ToString text. It is raised after
    ''' the lock has been released.
    ''' </summary>
    Public Event SendLvl(sender As Object, e As SendLvlEventArgs)

    Private Sub OnSendLvl(ByVal e As SendLvlEventArgs)
      RaiseEvent SendLvl(Me, e)
    End Sub

#Region " HoldTime Property "
    Private m_ThreadLocker As ReaderWriterLockSlim
    Private m_HoldTime As Integer
    ''' <summary>
    ''' 	HoldTime is the time in milliseconds that a new lvl message will be held for before being repeated to listeners.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' 	Default time is 100ms. Reducing this time can increase performance or cause more lvl packets than are requested.
    ''' </remarks>
    Public Property HoldTime As Integer
      Get
        Dim returnValue As Integer = Nothing
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          returnValue = m_HoldTime
          m_ThreadLocker.ExitReadLock()
        End If
        Return returnValue
      End Get
      Set(ByVal value As Integer)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_HoldTime = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

#Region " m_Timer Property "
    ''' <summary>
    ''' The interval comes from m_HoldTime at construction. After that, HoldTime is used only as the
    ''' age threshold in the Elapsed handler.
    ''' </summary>
    Private WithEvents m_Timer As System.Timers.Timer
#End Region


#End Region

    Private m_HoldItemList As List(Of LvlHoldItem)

    Public Sub New()
      m_ThreadLocker = New ReaderWriterLockSlim()
      If m_ThreadLocker.TryEnterWriteLock(-1) Then
        m_HoldTime = 100
        m_Timer = New Timers.Timer(m_HoldTime)
        m_Timer.Enabled = False
        m_HoldItemList = New List(Of LvlHoldItem)
        m_ThreadLocker.ExitWriteLock()
      End If
    End Sub


    ''' <summary>
    ''' Under the write lock, entries at least m_HoldTime old are collected first and then removed,
    ''' because a List cannot change while it is being enumerated. The timer stops when nothing is
    ''' left. Events are raised after the lock is released, so a handler that calls AddOrUpdate does
    ''' not re-enter the non-recursive lock. For example, with a 100 ms hold, an entry added 80 ms
    ''' before a tick waits for the next tick.
    ''' </summary>
    Private Sub m_Timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
      Dim sendLvlList As New List(Of LvlHoldItem)
      If m_ThreadLocker.TryEnterWriteLock(-1) Then
        If m_HoldItemList.Count > 0 Then
          Dim timeNow = DateTimeOffset.Now
          Dim timeDifference As TimeSpan
          For Each lvl In m_HoldItemList
            timeDifference = timeNow.Subtract(lvl.AddedTime)
            If timeDifference.TotalMilliseconds >= m_HoldTime Then
              sendLvlList.Add(lvl)
            End If
          Next
          For Each lvl In sendLvlList
            m_HoldItemList.Remove(lvl)
          Next
          If m_HoldItemList.Count = 0 Then
            m_Timer.Enabled = False
          End If
        End If
        m_ThreadLocker.ExitWriteLock()
      End If
      For Each lvl In sendLvlList
        OnSendLvl(New SendLvlEventArgs(lvl.HoldItem.ToString))
      Next
    End Sub


    ''' <summary>
    ''' Matches on PortId and on the input/output flag, so an input and an output with the same port
    ''' id are held separately. A matched entry keeps its AddedTime, so its hold time counts from
    ''' the first waiting message and later updates do not delay the send.
    ''' </summary>
    Public Sub AddOrUpdate(ByVal lvl As ILivewireLevelStereoPair)
      Dim isInput = LvlHoldItem.TestIsInput(lvl)
      If m_ThreadLocker.TryEnterWriteLock(-1) Then
        Dim updateCount As Boolean = False
        For Each item In m_HoldItemList
          If item.HoldItem.PortId = lvl.PortId AndAlso isInput = item.IsInput Then
            With item.HoldItem
              .Clip_Level = lvl.Clip_Level
              .Clip_Time = lvl.Clip_Time
              .Low_Level = lvl.Low_Level
              .Low_Time = lvl.Low_Time
            End With
            updateCount = True
          End If
        Next
        If Not updateCount Then m_HoldItemList.Add(New LvlHoldItem(lvl))
        If m_HoldItemList.Count > 0 AndAlso Not m_Timer.Enabled Then m_Timer.Enabled = True
        m_ThreadLocker.ExitWriteLock()
      End If
    End Sub

    ''' <summary>
    ''' Only lines starting with "LVL ICH " or "LVL OCH " are parsed. Any other line, or a line the
    ''' parser turns into Nothing, is dropped.
    ''' </summary>
    Public Sub AddOrUpdate(ByVal lvlMessage As String)
      Dim lvlPair As ILivewireLevelStereoPair = Nothing
      If Not lvlMessage.IsNullOrEmpty Then
        If lvlMessage.StartsWith("LVL ICH ") Then
          lvlPair = LivewireLevelInputStereoPair.FromString(lvlMessage)
        ElseIf lvlMessage.StartsWith("LVL OCH ") Then
          lvlPair = LivewireLevelOutputStereoPair.FromString(lvlMessage)
        End If
        If lvlPair IsNot Nothing Then
          AddOrUpdate(lvlPair)
        End If
      End If
    End Sub

    Public Sub Clear()
      If m_ThreadLocker.TryEnterWriteLock(-1) Then
        m_HoldItemList.Clear()
        m_Timer.Enabled = False
        m_ThreadLocker.ExitWriteLock()
      End If
    End Sub

    Public Structure LvlHoldItem
      Property HoldItem As ILivewireLevelStereoPair
      Property AddedTime As DateTimeOffset
      Property IsInput As Boolean

      ''' <summary>
      ''' Copies the caller's values into a new pair of the same direction, so later changes to the
      ''' caller's object do not reach the held entry. The constructor also records the arrival
      ''' time.
      ''' </summary>
      Public Sub New(ByVal sourceItem As ILivewireLevelStereoPair)
        IsInput = TestIsInput(sourceItem)
        With sourceItem
          If IsInput Then
            HoldItem = New LivewireLevelInputStereoPair(.PortId, .Low_Level, .Low_Time, .Clip_Level, .Clip_Time)
          Else
            HoldItem = New LivewireLevelOutputStereoPair(.PortId, .Low_Level, .Low_Time, .Clip_Level, .Clip_Time)
          End If
        End With
        AddedTime = DateTimeOffset.Now
      End Sub

      Public Shared Function CompareId(ByVal item1 As ILivewireLevelStereoPair, ByVal item2 As ILivewireLevelStereoPair) As Boolean
        Dim retValue As Boolean = False
        If item1.PortId = item2.PortId Then
        End If
        Return retValue
      End Function

      ''' <summary>
      ''' Direction comes from the item's text rather than its type: the result is True only when
      ''' ToString begins with "LVL ICH".
      ''' </summary>
      Public Shared Function TestIsInput(ByVal item As ILivewireLevelStereoPair) As Boolean
        Return item.ToString.StartsWith("LVL ICH")
      End Function
    End Structure


  End Class
  ''' <summary>
  ''' Carries the level text to SendLvl handlers. The parameterless constructor gives an empty
  ''' message.
  ''' </summary>
  Public Class SendLvlEventArgs
    Inherits System.EventArgs
    Property LvlMessage() As String

    Public Sub New()
      LvlMessage = String.Empty
    End Sub


    Public Sub New(ByVal message As String)
      Me.LvlMessage = message
    End Sub

  End Class
End Namespace
