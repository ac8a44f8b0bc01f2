Imports SeltaVo.Pathfinder.Sap2.InternalSap


Namespace Sap2
	Public Class SapSynchronousRedirectGetter
		Implements IDisposable

		''' <summary>
		''' The client is registered with the redirector for the duration of one request, and every
		''' reply it receives arrives through MessageRx below.
		''' </summary>
		Private WithEvents m_Client As New SapInternalClient
		Private m_Complete As Action(Of List(Of SapMessage))
		''' <summary>
		''' The interval is in milliseconds. Each received message restarts the countdown, so the
		''' timeout measures silence between replies rather than total time.
		''' </summary>
		Private WithEvents m_WaitTimer As Timers.Timer
		Private m_Result As List(Of SapMessage)

		Public Sub New(completeResponse As Action(Of List(Of SapMessage)), waitTimeout As Integer)

			m_Complete = completeResponse

			m_WaitTimer = New Timers.Timer
			m_WaitTimer.Interval = waitTimeout
			m_Result = New List(Of SapMessage)
		End Sub

		Private Sub SubmitTo(toAction As Action(Of SapMessage, ISapClient), message As SapMessage)
			' The timer starts before the send, so a redirector that never answers still completes
			' the request through the Elapsed handler.
			m_WaitTimer.Enabled = True
			' The caller's message object is left untouched: the copy is flagged and sent instead.
			If message.SystemItem_Done = False Then
				'Send a copy
				Dim m As SapMessage = message.ShallowCopy
				m.SystemItem_Done = True
				toAction.Invoke(m, m_Client)
			Else
				toAction.Invoke(message, m_Client)
			End If
		End Sub

		Private Sub m_Client_MessageRx(sender As Object, e As Lwcp.IMessageReceivedEventArgs) Handles m_Client.MessageRx
			' Switching Enabled off and on restarts the countdown. With 5000 ms, a reply arriving
			' at 4900 ms gives another full 5000 ms to wait for the next one.
			If m_WaitTimer.Enabled Then
				m_WaitTimer.Enabled = False
				m_WaitTimer.Enabled = True
			End If

			Dim tmp_message As SapMessage = New SapMessage(e.Message.Operation, e.Message.ObjectPath, e.Message.PropertyList, e.Message.SystemItemList)

			m_Result.Add(tmp_message)

			' A reply flagged Done ends collection at once, so the timeout is not waited out. The
			' list handed over holds every reply so far, including this one.
			If tmp_message.SystemItem_Done = True Then
				'Process done
				m_WaitTimer.Enabled = False
				m_Complete.Invoke(m_Result)
			End If

		End Sub

		Private Sub m_WaitTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_WaitTimer.Elapsed
			m_WaitTimer.Enabled = False
			m_Complete.Invoke(m_Result)
		End Sub

		''' <summary>
		''' Blocks the calling thread, polling every 100 ms, until either a Done reply arrives or
		''' 5000 ms pass without a reply. On a timeout with no replies, it returns an empty list.
		''' </summary>
		Public Shared Function GetResponse(redirector As ISapRedirector, message As SapMessage) As List(Of SapMessage)
			Dim m_Complete As Boolean = False
			Dim m_First As Boolean = False

			Dim m_Result As List(Of SapMessage) = New List(Of SapMessage)

			Dim m_SynchronousRedirectGetter As New SapSynchronousRedirectGetter(Sub(responses As List(Of SapMessage))
																					m_Result = responses
																					m_Complete = True
																				End Sub, 5000)

			Using m_SynchronousRedirectGetter
				Do While m_Complete = False
					If m_First = False Then
						' The client is registered before the message is sent, so replies that
						' arrive immediately are not lost. The m_First flag makes registration and
						' sending happen only on the first pass of the loop.
						redirector.AddSyncronousRedirectClient(m_SynchronousRedirectGetter.m_Client)
						m_SynchronousRedirectGetter.SubmitTo(AddressOf redirector.RedirectMessage, message)
						m_First = True
					End If
					System.Threading.Thread.Sleep(100)
				Loop
				redirector.RemoveSyncronousRedirectClient(m_SynchronousRedirectGetter.m_Client)
			End Using


			Return m_Result
		End Function

#Region "IDisposable Support"
		Private disposedValue As Boolean

		' IDisposable
		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not Me.disposedValue Then
				If disposing Then
					m_Client = Nothing
					m_Complete = Nothing
				End If
			End If
			Me.disposedValue = True
		End Sub

		' This code added by Visual Basic to correctly implement the disposable pattern.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
			Dispose(True)
		End Sub
#End Region

	End Class

End Namespace
