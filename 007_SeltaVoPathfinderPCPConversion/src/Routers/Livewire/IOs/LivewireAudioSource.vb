' Models a Livewire audio source on top of LivewireSource by adding a backfeed flag, a Livewire
' channel number, a gain control path and a current owner. Each value lives in a private field
' that is read under m_ThreadLocker's read lock and written under its write lock. Every setter
' calls OnRouterIoChanged with the property's name only when the value differs, and only after the
' lock is released. Values arrive as SAP indications through ProcessSapIoMessage or as text
' assignments through SetPropertyValueByName, and GetPropertyValueByName reads them by name. Both
' by-name methods pass what they do not handle on to LivewireSource.
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Internal.System
Imports SeltaVo.Pathfinder.Internal.System.Pcp
Imports SeltaVo.Pathfinder.Internal.VirtualDevices
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.PcpConversion.Routers
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.VirtualDevices

Namespace Routers.Livewire.IOs
    ''' <summary>
    ''' Represents a Livewire audio source.
    ''' </summary>
    <SapObject()>
    Public Class LivewireAudioSource
        Inherits LivewireSource

        ''' <summary>
        ''' Each backing field below is read and written only under m_ThreadLocker.
        ''' </summary>
        Private m_GainControlPath As String
        Private m_IsBackfeed As Boolean
        ''' <summary>
        ''' Every constructor sets this to 0. ProcessSapIoMessage and SetPropertyValueByName
        ''' overwrite it only with text that parses as a 32-bit integer.
        ''' </summary>
        Private m_LivewireChannel As Integer
        ''' <summary>
        ''' Only the parameterless constructor gives this String.Empty. ProcessSapIoMessage copies
        ''' the raw "currentowner" value into it, and SetPropertyValueByName does not handle it.
        ''' </summary>
        Private m_CurrentOwner As String

        ''' <summary>
        ''' Holds the same text that the CurrentOwner setter reports as the property name in its
        ''' change event.
        ''' </summary>
        Public Shared sm_CurrentOwner_PropertyName As String = "CurrentOwner"

#Region "Properties"
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.ReadWrite, SapPropertyAttribute.SyntaxTypes.Bool, False, False, "", False, "", "")>
        Public Property IsBackfeed As Boolean
            Get
                ' A timeout of -1 waits without limit. False stays the result only if the read
                ' lock is not entered.
                Dim m_Return As Boolean = False
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_Return = m_IsBackfeed
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_Return
            End Get
            Set(ByVal value As Boolean)
                ' The flag records a real change, so the event is raised after ExitWriteLock,
                ' outside the lock. Assigning the current value raises nothing.
                Dim m_SiteValue As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_IsBackfeed <> value Then
                        m_IsBackfeed = value
                        m_SiteValue = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If m_SiteValue Then OnRouterIoChanged((New RouterIoChangedEventArgs(-1, Me, "IsBackfeed")))
            End Set

        End Property
        Public Property CurrentOwner As String
            Get
                Dim m_Return As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_Return = m_CurrentOwner
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_Return
            End Get
            Set(ByVal value As String)
                Dim m_SiteValue As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' VB string comparison treats Nothing and String.Empty as equal, so switching
                    ' between them counts as no change and raises no event.
                    If m_CurrentOwner <> value Then
                        m_CurrentOwner = value
                        m_SiteValue = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If m_SiteValue Then OnRouterIoChanged((New RouterIoChangedEventArgs(-1, Me, "CurrentOwner")))
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.ReadWrite, SapPropertyAttribute.SyntaxTypes.Int, False, False, "", False, "", "")>
        Public Property LivewireChannel As Integer
            Get
                Dim m_Return As Integer = 0
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_Return = m_LivewireChannel
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_Return
            End Get
            Set(ByVal value As Integer)
                Dim m_SiteValue As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_LivewireChannel <> value Then
                        m_LivewireChannel = value
                        m_SiteValue = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If m_SiteValue Then OnRouterIoChanged((New RouterIoChangedEventArgs(-1, Me, "LivewireChannel")))
            End Set

        End Property

        Public Property GainControlPath As String
            Get
                Dim m_Return As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_Return = m_GainControlPath
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_Return
            End Get
            Set(ByVal value As String)
                Dim m_SiteValue As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_GainControlPath <> value Then
                        m_GainControlPath = value
                        m_SiteValue = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If m_SiteValue Then OnRouterIoChanged((New RouterIoChangedEventArgs(-1, Me, "GainControlPath")))
            End Set
        End Property

        ''' <summary>
        ''' Because this is Overridable, a subclass can report a different SAP property for gain.
        ''' Here it returns the IO_INPUT_GAIN constant, which GetPropertyValueByName exposes under
        ''' "GainSapPropertyName".
        ''' </summary>
        Public Overridable ReadOnly Property GainSapPropertyName As String
            Get
                Return IO_INPUT_GAIN
            End Get

        End Property
#End Region

#Region "Constructor"
        ''' <summary>
        ''' The fields are set under the write lock even in the constructor, which keeps every
        ''' access to them under m_ThreadLocker.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_IsBackfeed = False
                m_LivewireChannel = 0
                m_GainControlPath = String.Empty
                m_CurrentOwner = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String)
            MyBase.New(id, name)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_IsBackfeed = False
                m_LivewireChannel = 0
                m_GainControlPath = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal description As String)
            MyBase.New(id, name, description)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_IsBackfeed = False
                m_LivewireChannel = 0
                m_GainControlPath = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

#End Region

#Region "Methods"
        ''' <summary>
        ''' The base class handles its own properties first. This override then applies only
        ''' messages whose ObjectPath matches this object's SapPath, compared without regard to
        ''' case.
        ''' </summary>
        Public Overrides Sub ProcessSapIoMessage(ByVal message As SapMessage)
            MyBase.ProcessSapIoMessage(message)
            Dim channel As Integer
            Dim backfeed As Boolean

            If String.Equals(message.ObjectPath, SapPath.ObjectPath, StringComparison.OrdinalIgnoreCase) Then
                For Each prop As SapMessageProperty In message.GetPropertyList.Values
                    ' Names are lowered, so matching ignores case. Values that fail to parse are
                    ' skipped and leave the property unchanged. Boolean.TryParse accepts only
                    ' "True" or "False" in any case, so an "isbackfeed" value of "1" is ignored
                    ' here, although SetPropertyValueByName would accept it.
                    Select Case prop.Name.ToLower
                        Case "livewirechannel"
                            If Int32.TryParse(prop.Value, channel) Then
                                LivewireChannel = channel
                            End If
                        Case "isbackfeed"
                            If Boolean.TryParse(prop.Value, backfeed) Then
                                IsBackfeed = backfeed
                            End If
                        Case "currentowner"
                            ' The value is copied exactly as sent, with no cleaning or parsing.
                            CurrentOwner = prop.Value
                    End Select
                Next
            End If

        End Sub

        ''' <summary>
        ''' Returns a one-item list holding PropertyName, as passed in, when a value here changed.
        ''' Otherwise it returns whatever LivewireSource.SetPropertyValueByName reports, so an
        ''' unknown name, a value equal to the current one, or text that does not parse all go to
        ''' the base.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim changedProperties = New List(Of String)
            Dim hasChanged = False
            ' Comparisons here use the cleaned text, but the base call below receives the original
            ' value.
            Dim test As String = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "GainControlPath", StringComparison.OrdinalIgnoreCase) Then
                If GainControlPath <> test Then
                    GainControlPath = test
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "IsBackfeed", StringComparison.OrdinalIgnoreCase) Then
                ' For example, "TRUE" lowers to "true" and sets the flag to True if it was False.
                ' "yes" matches neither case, so nothing changes and the name goes to the base.
                Select Case test.ToLower
                    Case "t", "true", "1"
                        If Not IsBackfeed Then
                            IsBackfeed = True
                            hasChanged = True
                        End If
                    Case "f", "false", "0"
                        If IsBackfeed Then
                            IsBackfeed = False
                            hasChanged = True
                        End If
                End Select
            ElseIf String.Equals(PropertyName, "LivewireChannel", StringComparison.OrdinalIgnoreCase) Then
                Dim chan As Integer
                If Int32.TryParse(test, chan) Then
                    If LivewireChannel <> chan Then
                        LivewireChannel = chan
                        hasChanged = True
                    End If
                End If
            End If
            If hasChanged Then
                changedProperties.Add(PropertyName)
            ElseIf changedProperties.Count = 0 Then
                'Try the parent one
                changedProperties = MyBase.SetPropertyValueByName(PropertyName, value)
            End If
            Return changedProperties
        End Function

        ''' <summary>
        ''' IsBackfeed and LivewireChannel box to non-Nothing values, so they never reach the base.
        ''' A string property holding Nothing, or an unknown name, falls through to LivewireSource.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnProperty As Object = Nothing
            If String.Equals(propertyName, "GainControlPath", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = GainControlPath
            ElseIf String.Equals(propertyName, "IsBackfeed", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = IsBackfeed
            ElseIf String.Equals(propertyName, "LivewireChannel", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = LivewireChannel
            ElseIf String.Equals(propertyName, "GainSapPropertyName", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = GainSapPropertyName
            End If
            If returnProperty Is Nothing Then
                'Try the parent one
                returnProperty = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnProperty
        End Function
#End Region
    End Class
End Namespace
