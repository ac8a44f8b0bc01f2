' Hands out the server ends of a named pipe one at a time. Start creates a NamedPipeServerStream,
' BeginWaitForConnection waits on it, and EndWaitForConnection returns the connected stream and at
' once creates the next one for the following client. Connected streams are kept in a list, so
' CurrentPipeStreams counts them and BeginWaitForConnection can refuse once the cap is reached.
' ClosePipe takes a stream out of that list. Stop closes only the stream still waiting, not those
' already handed out, and Start must come before any wait.
#Region "Imports"

Imports System.IO.Pipes

#End Region

Namespace Pipes
    Public Class NamedPipeListener
#Region "Logger"

        Private Shared m_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(NamedPipeListener).FullName)

#End Region

#Region "Properties"


        Public ReadOnly Property Active As Boolean
            Get
                Return m_Active
            End Get
        End Property

        Public ReadOnly Property PipeName As String
            Get
                Return m_PipeName
            End Get
        End Property

        Public ReadOnly Property MaxPipeStreams As Integer
            Get
                Return m_MaxPipeStreams
            End Get
        End Property

        Public ReadOnly Property CurrentPipeStreams As Integer
            Get
                Return m_PipeStreams.Count
            End Get
        End Property

        Public ReadOnly Property PipeDirection As PipeDirection
            Get
                Return m_PipeDirection
            End Get
        End Property

#End Region

#Region "Members"

        Private m_CurrentStream As NamedPipeServerStream
        Private m_Active As Boolean
        Private m_PipeName As String
        Private m_PipeDirection As PipeDirection
        Private m_MaxPipeStreams As Integer
        Private m_PipeStreams As List(Of PipeStream)
        Private m_InBufferSize As Integer
        Private m_OutBufferSize As Integer
#End Region

#Region "Constructors"

        Public Sub New(pipeName As String, maxPipeStreams As Integer, Optional pipeDirection As PipeDirection = PipeDirection.InOut)
            Dim _Ex As Exception = Nothing

            If pipeName Is Nothing Then
                _Ex = New ArgumentNullException("pipeName", "pipeName is Nothing.")
            ElseIf pipeName.Length = 0 Then
                _Ex = New ArgumentException("pipeName is a zero-length string.", "pipeName")
            End If

            If Not _Ex Is Nothing Then
                Throw _Ex
            End If

            m_PipeDirection = pipeDirection
            m_PipeName = pipeName
            m_Active = False
            ' Only values 2 through 253 are kept; anything else, such as 1 or 300, becomes -1,
            ' which NamedPipeServerStream takes as the system maximum and which turns off the cap
            ' check in BeginWaitForConnection.
            m_MaxPipeStreams = If(maxPipeStreams > 1 AndAlso maxPipeStreams < 254, maxPipeStreams, -1)
            m_PipeStreams = New List(Of PipeStream)
            m_InBufferSize = 65535
            m_OutBufferSize = 65535
        End Sub

#End Region

#Region "Methods"

        Public Sub Start()
            m_Active = True
            NextStream()
        End Sub

        Public Sub [Stop]()
            m_Active = False
            If m_CurrentStream IsNot Nothing Then
                m_CurrentStream.Close()
            End If
            m_CurrentStream = Nothing
        End Sub


        Private Sub NextStream()
            ' Only a stream that actually got a client is recorded; after Stop the current stream
            ' is Nothing, so nothing is added.
            If m_CurrentStream IsNot Nothing AndAlso m_CurrentStream.IsConnected Then
                m_PipeStreams.Add(m_CurrentStream)
            End If
            ' While inactive no new server instance is made, so m_CurrentStream stays Nothing
            ' until Start runs again.
            If Active Then
                m_CurrentStream = New NamedPipeServerStream(m_PipeName, m_PipeDirection, m_MaxPipeStreams, PipeTransmissionMode.Byte, PipeOptions.Asynchronous, m_InBufferSize, m_OutBufferSize)
            Else
                m_CurrentStream = Nothing
            End If
        End Sub

        Public Sub BeginWaitForConnection(callback As AsyncCallback, state As Object)
            If Not Active Then
                Throw New InvalidOperationException("Not listening. You must call the Start() method before calling this method.")
            End If

            ' With a cap of 3 and three tracked streams, 3 <= 3 refuses a fourth wait until
            ' ClosePipe frees one.
            If MaxPipeStreams <> -1 AndAlso MaxPipeStreams <= m_PipeStreams.Count Then
                Throw New InvalidOperationException("Cannot excede the MaxPipeStreams")
            End If

            m_CurrentStream.BeginWaitForConnection(callback, state)
        End Sub

        Public Function EndWaitForConnection(result As IAsyncResult) As NamedPipeServerStream
            ' A failed connection throws here, before the stream is recorded or replaced.
            m_CurrentStream.EndWaitForConnection(result)

            ' Captured before NextStream overwrites m_CurrentStream.
            Dim _Return As NamedPipeServerStream = m_CurrentStream

            NextStream()

            Return _Return

        End Function

        Public Sub ClosePipe(pipe As PipeStream)
            ' Removed first, so the slot under the cap is freed even if draining or disconnecting
            ' throws.
            m_PipeStreams.Remove(pipe)

            If pipe.IsConnected Then
                ' Blocks until the client has read everything written, so Disconnect does not drop
                ' pending data.
                pipe.WaitForPipeDrain()
            End If

            If pipe.IsConnected Then
                Try
                    If TypeOf pipe Is NamedPipeServerStream Then
                        CType(pipe, NamedPipeServerStream).Disconnect()
                    End If
                Catch ex As Exception
                    Throw ex
                End Try

            End If

            pipe.Close()

        End Sub

#End Region


    End Class


End Namespace
