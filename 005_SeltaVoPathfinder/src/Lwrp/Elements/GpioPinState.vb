' Holds one GPIO pin's id and its single-character state, each read and written under a private
' reader-writer lock. The state changes along two paths. The PinState setter accepts only what
' TryParse maps to "h" or "l". SetPin stores any string as given, and the owning Gpio uses it to
' push characters of its combined state, seeding new pins with "h". Both paths raise the SAP
' property-changed event only when the stored value actually differs. NeedGpioNameEventArgs lets
' handlers supply a Gpio's friendly name.
Imports SeltaVo.Pathfinder.Sap2
Namespace Lwrp.Elements
''' <summary>
''' Keeps track of a gpio pin state
''' </summary>
''' <remarks></remarks>
<SapObject()>
Public Class GpioPinState
    Inherits SapObject

    ''' <remarks>
    ''' The pin is high
    ''' </remarks>
    Public Const GPIO_HIGH As String = "h"
    ''' <remarks>
    ''' The pin is low
    ''' </remarks>
    Public Const GPIO_LOW As String = "l"
    ''' <summary>
    ''' The default state of a new pin; TryParse never yields it, so it can only arrive through the
    ''' constructor, the seed value or SetPin.
    ''' </summary>
    Public Const GPIO_IGNORE As String = "x"
    Public Shared sm_PinState_PropertyName As String = NameOf(PinState)

#Disable Warning BC40000 ' Type or member is obsolete
    ''' <summary>
    ''' Starts every pin at state "x" with id "0"; the other constructors chain here first and then
    ''' overwrite those fields.
    ''' </summary>
    Public Sub New()  ' needed for reflection in server load sap objects
#Enable Warning BC40000 ' Type or member is obsolete
        If m_Threadlocker.TryEnterWriteLock(-1) Then
            m_PinState = GPIO_IGNORE
            m_Id = "0"
            m_Threadlocker.ExitWriteLock()
        End If
    End Sub


    ''' <summary>
    ''' The id is stored as given, with no check for uniqueness or format.
    ''' </summary>
    Public Sub New(id As String)
        MyClass.New()
        If m_Threadlocker.TryEnterWriteLock(-1) Then
            m_Id = id
            m_Threadlocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' The seed bypasses TryParse, so any string, including "x", can become the initial state.
    ''' </summary>
    Public Sub New(id As String, seedValue As String)

        MyClass.New(id)
        If m_Threadlocker.TryEnterWriteLock(-1) Then
            m_PinState = seedValue
            m_Threadlocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Guards m_PinState and m_Id; every access passes a -1 timeout, so it waits without limit for
    ''' the lock.
    ''' </summary>
    Private m_Threadlocker As New System.Threading.ReaderWriterLockSlim
    Private m_PinState As String
    Private m_Id As String

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:l(Low),h(High)", IsSimpleUi:=True, UiDescription:="Whether the gpio is high or low")>
    Public Property PinState As String
        Get
            Dim rv As String = String.Empty
            If m_Threadlocker.TryEnterReadLock(-1) Then
                rv = m_PinState
                m_Threadlocker.ExitReadLock()
            End If
            Return rv
        End Get
        Set(value As String)
            Dim ps As String = ""
            Dim changed As Boolean = False
            ' An unparseable value such as "z" leaves the state untouched and raises no event; "H"
            ' or "0" stores "h", and "L" or "1" stores "l".
            If GpioPinState.TryParse(value, ps) AndAlso m_Threadlocker.TryEnterWriteLock(-1) Then
                If Not m_PinState = ps Then
                    m_PinState = ps
                    changed = True
                End If
                m_Threadlocker.ExitWriteLock()
            End If
            ' Raised after the lock is released, so handlers that read PinState do not contend
            ' with this writer.
            If changed Then OnSapObjectPropertyChanged(sm_PinState_PropertyName, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Gets the logical gpio id for the pin, the first is one greater the the highest index
    ''' </summary>
    <SapObjectId>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
    ReadOnly Property Id As String
        Get
            Dim rp As String = String.Empty
            If m_Threadlocker.TryEnterReadLock(-1) Then
                rp = m_Id
                m_Threadlocker.ExitReadLock()
            End If
            Return rp
        End Get
    End Property

    ''' <summary>
    ''' Friendly name for the Gpio (defaults to "Pin " &lt;&lt; id &gt;&gt;)
    ''' </summary>
    <FriendlyName>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
    Overrides ReadOnly Property FriendlyName As String
        Get
            ' For example, Id "3" gives "Pin 3".
            Return "Pin " & Id
        End Get
    End Property

    ''' <summary>
    ''' Low pulse duration in milliseconds
    ''' </summary>
    ''' <remarks> The value written is not acted upon</remarks>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.WO, SapPropertyAttribute.SyntaxTypes.None, False, False, SyntaxType:=SapPropertyAttribute.SyntaxTypes.NUM, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="0,100000,1", IsSimpleUi:=True, UiDescription:="Pulse low for x milliseconds")>
    Property PulseLow As Integer
        Get  ' always returns 0
            ' The setter discards what is written, so reads always see 0.
            Return 0
        End Get
        Set(value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' High pulse duration in milliseconds
    ''' </summary>
    ''' <remarks> The value written is not acted upon</remarks>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.WO, SapPropertyAttribute.SyntaxTypes.None, False, False, SyntaxType:=SapPropertyAttribute.SyntaxTypes.NUM, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="0,100000,1", IsSimpleUi:=True, UiDescription:="Pulse high for x milliseconds")>
    Property PulseHigh As Integer
        Get  ' Always returns 0
            Return 0
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public Overrides ReadOnly Property SapId As String
        Get
            Return Me.Id
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Returns only the state character, for example "h", not the id.
        Return ToString(Me)
    End Function

    Public Sub SetPin(state As String)
        ' This default is only compared against if the write lock is not entered.
        Dim oldPinState As String = GPIO_HIGH
        If m_Threadlocker.TryEnterWriteLock(-1) Then
            oldPinState = m_PinState
            ' Stored without TryParse and compared case-sensitively below, so "H" replacing "h"
            ' counts as a change.
            m_PinState = state
            m_Threadlocker.ExitWriteLock()
        End If
        If Not String.Equals(oldPinState, state) Then OnSapObjectPropertyChanged(sm_PinState_PropertyName, Nothing)
    End Sub

    Public Shared Function TryParse(source As String, ByRef result As String) As Boolean
        Dim rv As Boolean = False
        ' Like matches exactly one character here, so "hh" or an empty string fails and result is
        ' left unchanged.
        If source Like "[hH0]" Then
            result = GPIO_HIGH : rv = True
        ElseIf source Like "[lL1]" Then
            result = GPIO_LOW : rv = True
        End If
        Return rv
    End Function

    Public Shared Overloads Function ToString(ByVal source As GpioPinState) As String
        Dim rv = source.PinState
        Return rv
    End Function

#Disable Warning BC40000 ' Type or member is obsolete
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
#Enable Warning BC40000 ' Type or member is obsolete
        Dim retMessages As New List(Of String),
            hasChange As Boolean = False
        ' make sure that value is clean
        Dim cleanValue As String = Lwcp.LwcpMessageProperty.CleanString(value)
        If String.Equals(PropertyName, NameOf(PinState), StringComparison.OrdinalIgnoreCase) Then
            ' The comparison is exact, so with PinState "h" and a clean value "H" the setter runs,
            ' stores nothing new, yet the property name is still reported as changed.
            If PinState <> cleanValue Then
                PinState = cleanValue
                hasChange = True
            End If
        ElseIf String.Equals(PropertyName, NameOf(PulseLow), StringComparison.OrdinalIgnoreCase) Then
        ElseIf String.Equals(PropertyName, NameOf(PulseHigh), StringComparison.OrdinalIgnoreCase) Then

        End If
        If hasChange Then retMessages.Add(PropertyName)
        Return retMessages
    End Function

#Disable Warning BC40000 ' Type or member is obsolete
    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
#Enable Warning BC40000 ' Type or member is obsolete
        Dim retValue As Object = Nothing
        If String.Equals(propertyName, NameOf(PinState), StringComparison.OrdinalIgnoreCase) Then
            retValue = Me.PinState
        ElseIf String.Equals(propertyName, NameOf(Id), StringComparison.OrdinalIgnoreCase) Then
            retValue = Me.Id
        ElseIf String.Equals(propertyName, NameOf(PulseLow), StringComparison.OrdinalIgnoreCase) Then
            retValue = Me.PulseLow
        ElseIf String.Equals(propertyName, NameOf(PulseHigh), StringComparison.OrdinalIgnoreCase) Then
            retValue = Me.PulseHigh
        ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            retValue = Me.FriendlyName
        End If
        ' Only reached when no name matched, because PulseLow and PulseHigh return a boxed 0
        ' rather than Nothing.
        If retValue Is Nothing Then retValue = GetBasePropertyValueByName(propertyName)
        Return retValue
    End Function

End Class

Public Class NeedGpioNameEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' An empty ReturnName after the event tells Gpio.FriendlyName to fall back to the lwrp name
    ''' plus port id.
    ''' </summary>
    Public Property ReturnName As String = String.Empty
End Class
End Namespace
