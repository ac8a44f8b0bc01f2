' Adds source and destination counts to the base device fields, guarded by the inherited lock. Its
' by-name setter and getter handle the two counts first and pass any other name down to
' BaseDevice.
Imports System.Threading
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp

Namespace SapDevices
<SapObject()> _
Public Class BaseRoutingDevice
    Inherits BaseDevice
    Implements IRoutingDevice

    ''' <summary>
    ''' Both counts start at zero and are only changed by the setters or by FillProperties.
    ''' </summary>
    Private m_DestinationCount As Integer
    Private m_SourceCount As Integer

    Public Property DestinationCount As Integer Implements IRoutingDevice.DestinationCount
        Get
            Dim returnValue As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_DestinationCount
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_DestinationCount = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Property SourceCount As Integer Implements IRoutingDevice.SourceCount
        Get
            Dim returnValue As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_SourceCount
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_SourceCount = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Sub New()
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_DestinationCount = 0
            m_SourceCount = 0

            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' A parsable integer is stored and reported even if it equals the current count, unlike the
    ''' base class, which reports only real changes.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
        Dim returnValues As New List(Of String)
        Dim IsDirty As Boolean = False
        Dim CleanValue = LwcpMessageProperty.CleanString(value)
        If String.Equals(PropertyName, "DestinationCount", StringComparison.OrdinalIgnoreCase) Then
            Dim intValue As Integer
            ' For example, "12" stores 12 and returns a list holding DestinationCount. A value of
            ' "abc" fails to parse and falls through to the base class, which does not know this
            ' name and returns an empty list.
            If Integer.TryParse(CleanValue, intValue) Then
                DestinationCount = intValue
                IsDirty = True
            End If
        ElseIf String.Equals(PropertyName, "SourceCount", StringComparison.OrdinalIgnoreCase) Then
            Dim intValue As Integer
            If Integer.TryParse(CleanValue, intValue) Then
                SourceCount = intValue
                IsDirty = True
            End If
        End If
        If IsDirty Then
            returnValues.Add(PropertyName)
        ElseIf returnValues.Count = 0 Then
            ' The original, uncleaned value is passed on because the base class does its own
            ' cleaning.
            returnValues = MyBase.SetPropertyValueByName(PropertyName, value)
        End If
        Return returnValues
    End Function

    ''' <summary>
    ''' Count values are boxed integers and never Nothing, so the base lookup only runs for other
    ''' names.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Dim returnValue As Object = Nothing
        If String.Equals(propertyName, "DestinationCount", StringComparison.OrdinalIgnoreCase) Then
            returnValue = DestinationCount
        ElseIf String.Equals(propertyName, "SourceCount", StringComparison.OrdinalIgnoreCase) Then
            returnValue = SourceCount
        End If

        If returnValue Is Nothing Then returnValue = MyBase.GetPropertyValueByName(propertyName)
        Return returnValue
    End Function

End Class
End Namespace
