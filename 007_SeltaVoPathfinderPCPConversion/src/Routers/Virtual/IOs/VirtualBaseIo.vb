' Holds one virtual I/O entry, identified by a text reference, a PathIO or both, plus an integer
' order index that also serves as its SAP id. All three fields are guarded by one
' ReaderWriterLockSlim. Constructors and setters take the write lock and getters take the read
' lock, each for a single field access. SetPropertyValueByName and GetPropertyValueByName map
' property names onto these accessors for the SAP layer: writes happen only when a value changes,
' and reads fall back to the base lookup.
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports System.Threading

Namespace Routers.Virtual.IOs
    Public NotInheritable Class VirtualBaseIo
        Inherits SapObject

#Region "Constructors"
        ''' <summary>
        ''' Each constructor takes the write lock with an infinite timeout (-1), so
        ''' TryEnterWriteLock waits instead of returning False. An omitted order index becomes 0, an
        ''' omitted path becomes Nothing and an omitted reference becomes String.Empty.
        ''' </summary>
        Public Sub New(ByVal reference As String)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_Path = Nothing
                Me.m_Reference = reference
                Me.m_OrderIndex = Nothing
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal reference As String, ByVal orderIndex As Int32)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_Path = Nothing
                Me.m_Reference = reference
                Me.m_OrderIndex = orderIndex
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal path As PathIO)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_Path = path
                Me.m_Reference = String.Empty
                Me.m_OrderIndex = Nothing
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal path As PathIO, ByVal orderIndex As Int32)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_Path = path
                Me.m_Reference = String.Empty
                Me.m_OrderIndex = orderIndex
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal reference As String, ByVal path As PathIO)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_Reference = reference
                Me.m_Path = path
                Me.m_OrderIndex = Nothing
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal reference As String, ByVal path As PathIO, ByVal orderIndex As Int32)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_Reference = reference
                Me.m_Path = path
                Me.m_OrderIndex = orderIndex
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub
#End Region

#Region "Attributes"
        ''' <summary>
        ''' Field initializers run before any constructor body, so the lock exists when the
        ''' constructors enter it. Created with the default policy, it does not allow recursive
        ''' entry, so code that already holds it must not call these properties.
        ''' </summary>
        Private m_ThreadLocker As New ReaderWriterLockSlim

        Private m_Reference As String

        Private m_Path As PathIO

        ''' <summary>
        ''' Shared, publicly writable field holding the text "OrderIndex", the name of the property
        ''' below.
        ''' </summary>
        Public Shared sm_OrderIndex_PropertyName As String = "OrderIndex"

#End Region

#Region "Access Properties"

        Public Property Reference() As String
            Get
                Dim retItem As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then

                    retItem = Me.m_Reference
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return retItem

            End Get

            Set(value As String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                    Me.m_Reference = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Public Property Path() As PathIO
            Get
                ' The new PathIO is replaced by the stored value once the read lock is held, so
                ' the result is Nothing for instances built from a reference only, until Path is
                ' set.
                Dim retItem As New PathIO
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then

                    retItem = Me.m_Path
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return retItem

            End Get

            Set(value As PathIO)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                    Me.m_Path = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Private m_OrderIndex As Int32

        ''' <summary>
        ''' Marked as the SAP object id and as a read-write numeric SAP property; SapId below is
        ''' derived from it.
        ''' </summary>
        <SapObjectIdAttribute()> _
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.[ReadWrite], SapPropertyAttribute.SyntaxTypes.Numeric)> _
        Public Property OrderIndex() As Int32
            Get
                Dim retItem As Int32 = Nothing
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then

                    retItem = Me.m_OrderIndex
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return retItem
            End Get

            Set(value As Int32)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                    Me.m_OrderIndex = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property SapId As String
            Get

                ' The id is the order index as text: OrderIndex 3 gives "3", and an instance built
                ' without an index reports "0".
                Return Me.OrderIndex.ToString

            End Get
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' The value is cleaned with LwcpMessageProperty.CleanString and written only if it differs
        ''' from the current one. When a write happens, the returned list holds the property name as
        ''' passed; otherwise the list is empty. Unrecognised names are not passed to the base
        ''' class, so they also yield an empty list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim retVal As New List(Of String)
            Dim used As Boolean = False
            Dim cleanEvalue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "Reference", StringComparison.OrdinalIgnoreCase) Then

                If Me.Reference <> cleanEvalue Then
                    Me.Reference = cleanEvalue
                    used = True
                End If
            ElseIf String.Equals(PropertyName, "Path", StringComparison.OrdinalIgnoreCase) Then
                Dim pathGo As PathIO = Nothing
                ' A path that fails to parse is ignored rather than clearing the current one. The
                ' comparison uses Object.Equals, which handles a Nothing current path.
                If PathIO.TryParse(cleanEvalue, pathGo) Then

                    If Not Object.Equals(Me.Path, pathGo) Then
                        Me.Path = pathGo
                        used = True
                    End If
                End If

            ElseIf String.Equals(PropertyName, "OrderIndex", StringComparison.OrdinalIgnoreCase) Then
                Dim newOrderIndex As Int32
                ' For example, "12" with OrderIndex already 12 changes nothing and returns an
                ' empty list, while "abc" fails TryParse and is ignored.
                If Int32.TryParse(cleanEvalue, newOrderIndex) Then
                    If Me.OrderIndex <> newOrderIndex Then
                        Me.OrderIndex = newOrderIndex
                        used = True
                    End If
                End If
            End If

            If used = True Then
                retVal.Add(PropertyName)
            End If

            Return retVal

        End Function

        ''' <summary>
        ''' Reference, Path, OrderIndex and the friendly name are answered here. OrderIndex is a
        ''' boxed Int32 and is never Nothing, but a Nothing reference or path falls through to
        ''' GetBasePropertyValueByName, as do all other names.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim retVal As Object = Nothing

            If String.Equals(propertyName, "Reference", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.Reference

            ElseIf String.Equals(propertyName, "Path", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.Path

            ElseIf String.Equals(propertyName, "OrderIndex", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.OrderIndex

            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.FriendlyName
            End If

            If retVal Is Nothing Then

                retVal = MyBase.GetBasePropertyValueByName(propertyName)
            End If

            Return retVal
        End Function
#End Region
    End Class
End Namespace
