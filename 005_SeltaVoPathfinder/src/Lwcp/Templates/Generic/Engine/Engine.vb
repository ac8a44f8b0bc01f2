Imports System.Threading
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Specific
Imports SeltaVo.Pathfinder.Lwcp.Templates.Generic.Engine.Vmix
Imports SeltaVo.Pathfinder.Lwcp.Templates.Generic.Engine.Vmode

Namespace Lwcp.Templates.Generic.Engine
Public Class Engine
    Implements ILwcpTemplate
    ''' <summary>
    ''' Guards only swaps of the two engine references, not the contents of the Vmixer or
    ''' VmodeEngine.
    ''' </summary>
    Protected m_ThreadLocker As New System.Threading.ReaderWriterLockSlim

    ''' <summary>
    ''' Gets the Vmixer
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EngineVmix As Vmixer
        Get
            Dim temp As Vmixer = Nothing
            ' With an infinite timeout this waits until the lock is free. Calling it while this
            ' thread already holds the lock throws LockRecursionException, because the default
            ' policy disallows recursion.
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                temp = m_EngineVmix
                m_ThreadLocker.ExitReadLock()
            End If
            Return temp
        End Get
        Set(value As Vmixer)
            ' The write lock excludes readers, so a getter never sees a reference while it is
            ' being replaced.
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_EngineVmix = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    Protected m_EngineVmix As Vmixer

    ''' <summary>
    ''' Gets a VmodeEngine associated with the server's engine
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EngineVmode As VmodeEngine
        Get
            Dim temp As VmodeEngine = Nothing
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                temp = m_EngineVmode
                m_ThreadLocker.ExitReadLock()
            End If
            Return temp
        End Get
        Set(value As VmodeEngine)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_EngineVmode = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    Protected m_EngineVmode As VmodeEngine


    ''' <summary>
    ''' Creates a Mixer with the default amount of Vmodes and Vmixes
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Default Vmixer fill up to 16 Submixers
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            ' Default sizes: 16 submixers and 16 vmodes.
            m_EngineVmix = New Vmixer(16)
            ' Default Vmode list fill up to 16 vmodes
            m_EngineVmode = New VmodeEngine(16)
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Creates a Mixer with the specified amount of Vmodes and Vmixes
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(vmixSubmixerCount As Integer, vmodeCount As Integer)
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            ' Default Vmixer fill up to the specified number of Submixers
            m_EngineVmix = New Vmixer(vmixSubmixerCount)
            ' Default Vmode list fill up to the specified number of vmodes
            m_EngineVmode = New VmodeEngine(vmodeCount)
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub SeedUpdates(ByRef target As ILwcpRoot) Implements ILwcpTemplate.SeedUpdates
        SeedUpdates(target, Me)
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ByVal mixEngine As Engine)
        ' A fresh supv is built on every call, so its seeds do not depend on this engine's state.
        Dim supv As New DataRoot.Specific.ENGINE.supv

        For Each seed As String In supv.GetSeeds()
            target.SeedUpdate(seed)
        Next

        ' Each property read takes the lock separately, so the Vmixer and VmodeEngine pair is not
        ' read as one atomic step.
        mixEngine.EngineVmix.SeedUpdates(target)
        ' Seed order is supv, then the Vmixer, then the Vmode engine.
        mixEngine.EngineVmode.SeedUpdates(target)
    End Sub
End Class
End Namespace
