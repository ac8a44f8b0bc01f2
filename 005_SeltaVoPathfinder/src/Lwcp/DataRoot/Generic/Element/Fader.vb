' Fader is an abstract model of one console fader whose state is kept as plain strings, each
' behind the shared reader-writer lock m_ThreadLocker. Incoming values arrive by name through
' SetPropertyValueByName, which cleans the text, matches the name without regard to case, writes
' it through the locked property setters and reports the name only when the stored text changed.
' GetPropertyValueByName maps the same names back to values and hands anything it leaves as
' Nothing to the base class. GetFaderPoll builds the text line that asks for a fader's gain. The
' nested classes hold the literal state strings, and a separate EventArgs type carries a previous
' and a new value.
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.Element
    ''' <summary>
    ''' The Sap attributes on this class and its properties are metadata read elsewhere; none of the
    ''' code below reads them, so a property's RO flag does not stop SetPropertyValueByName from
    ''' writing that property.
    ''' </summary>
    <SapObjectAttribute()> _
    Public MustInherit Class Fader
        Inherits StaticObject
        Implements IFader

#Region " Attributes "

        ''' <summary>
        ''' One logger is shared by every fader instance and every subclass; it is named after
        ''' Fader's full type name, not after the runtime subclass.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(Fader).FullName)

        ''' <summary>
        ''' Backing stores for the Sap properties below; each one is read under the read lock and
        ''' written under the write lock through its property, and the constructor sets each to an
        ''' empty string.
        ''' </summary>
        Private m_Off_But As String
        Private m_On_But As String
        Private m_On_State As String
        Private m_Mute_State As String
        Private m_Asg_PGM1 As String
        Private m_Asg_PGM2 As String
        Private m_Asg_PGM3 As String
        Private m_Asg_PGM4 As String
        Private m_Asg_Prev As String
        Private m_Fader_Gain As String
        Private m_Src_Id As String
        Private m_Src_Name As String
        Private m_tt_st As String
        Private m_tt_cr As String
        Private m_tt_prev As String
        Private m_talkback As String
#End Region

#Region " Properties "

        ''' <summary>
        ''' Each concrete fader supplies its own list of strings; this class declares the method but
        ''' never calls it.
        ''' </summary>
        Public MustOverride Function GetSeeds() As List(Of String)

        ''' <summary>
        ''' GetFaderPoll reads this name. It is a public shared field, so changing it changes the
        ''' poll text for every fader at once, and it should still match the "Fader_Gain" branch in
        ''' SetPropertyValueByName.
        ''' </summary>
        Public Shared sm_FaderGain_PropertyName As String = "Fader_Gain"
        ''' <summary>
        ''' One shared Integer value for all faders; the class itself never reads it.
        ''' </summary>
        Public Shared sm_FaderGainPollRate As Integer = 1000

        ''' <summary>
        ''' The attribute declares ElementFaderModuleButton as the child type of this object's child
        ''' list; the getter returns the cm_ObjectChildren list unchanged.
        ''' </summary>
        <SapSubObjectList(New Type() {GetType(ElementFaderModuleButton)})> _
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                ' Whatever cm_ObjectChildren holds is returned as is, including Nothing, so
                ' GetPropertyValueByName then falls back to the base class for "ObjectChildren".
                Return cm_ObjectChildren
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Every backing field starts as String.Empty rather than Nothing, so the getters and the
        ''' &lt;&gt; comparisons in SetPropertyValueByName start from a known empty value.
        ''' </summary>
        Public Sub New()
            ' The write lock is taken with a timeout of -1, which waits with no limit; if the call
            ' still returns False, the fields keep their default of Nothing.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then

                'Property initialization
                m_Off_But = String.Empty
                m_On_But = String.Empty
                m_On_State = String.Empty
                m_Mute_State = String.Empty
                m_Asg_PGM1 = String.Empty
                m_Asg_PGM2 = String.Empty
                m_Asg_PGM3 = String.Empty
                m_Asg_PGM4 = String.Empty
                m_Asg_Prev = String.Empty
                m_Fader_Gain = String.Empty
                m_Src_Id = String.Empty
                m_Src_Name = String.Empty
                m_tt_st = String.Empty
                m_tt_cr = String.Empty
                m_tt_prev = String.Empty
                m_talkback = String.Empty

                ' The lock is released before the constructor returns, so the Id assignment in the
                ' other constructor runs outside it.
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' MyClass.New runs this class's parameterless constructor first, so all fields are empty
        ''' strings before Id is assigned.
        ''' </summary>
        Public Sub New(identifier As String)
            MyClass.New()

            ' Id is set through the property, not a field, so whatever logic that property carries
            ' runs here too.
            Id = identifier
        End Sub

        ''' <summary>
        ''' Builds a one-line Get request for the gain of the given fader, as "&lt;Get&gt;
        ''' &lt;runtime type name&gt;&lt;separator&gt;&lt;Id&gt; Fader_Gain" followed by carriage
        ''' return and line feed. For a subclass named X with Id 7 and separator S, the middle part
        ''' is "X" + S + "7", because GetType().Name uses the runtime type and not "Fader".
        ''' </summary>
        Public Shared Function GetFaderPoll(ByVal a_fader As IFader) As String
            ' The separator comes from LwcpMessageBase, so poll text and message parsing share one
            ' separator value.
            Dim idSeparator = LwcpMessageBase.GetIdSeparator()
            ' A null a_fader fails here when GetType is called; nothing earlier checks for it.
            Return String.Format("{0} {1}{2}{3} {4}", LwcpMessage.Operations.Get, a_fader.GetType().Name, idSeparator, a_fader.Id, sm_FaderGain_PropertyName) + New String(ControlChars.CrLf)
        End Function

#End Region

#Region " Methods "

        ''' <summary>
        ''' Applies one named value and returns a list that holds PropertyName as the caller spelled
        ''' it if the stored text changed, and an empty list if it did not. For example, setting
        ''' "fader_gain" to "-12.5" when Fader_Gain holds "" stores the value and returns
        ''' {"fader_gain"}; the same call again returns an empty list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, [value] As String) As List(Of String)
            ' Set only by a branch that actually writes, so an unknown name, the read-only
            ' ObjectFullName or an equal value all leave it False.
            Dim changedProperties = False

            ' Every comparison and store below uses the cleaned text, so two raw inputs that clean
            ' to the same string count as no change.
            Dim myvalue = LwcpMessageProperty.CleanString([value])

            ' Names are matched with OrdinalIgnoreCase, so "OFF_BUT", "off_but" and "Off_But" all
            ' reach this branch; the first branch that matches wins.
            If String.Equals(PropertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                'Off_But
                If Me.OFF_But <> myvalue Then
                    ' The read in the comparison and this write each take the lock on their own;
                    ' the two steps are not held under one lock.
                    Me.OFF_But = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                'ON_But
                If Me.ON_But <> myvalue Then
                    ' ON_But is marked RO in its attribute, yet this method writes it like any RW
                    ' property.
                    Me.ON_But = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                'ON_State
                If Me.ON_State <> myvalue Then
                    Me.ON_State = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                'Mute_State
                If Me.Mute_State <> myvalue Then
                    Me.Mute_State = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PGM1
                If Me.Asg_PGM1 <> myvalue Then
                    Me.Asg_PGM1 = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PGM2
                If Me.Asg_PGM2 <> myvalue Then
                    Me.Asg_PGM2 = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PGM3
                If Me.Asg_PGM3 <> myvalue Then
                    Me.Asg_PGM3 = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PGM4
                If Me.Asg_PGM4 <> myvalue Then
                    Me.Asg_PGM4 = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PREV
                If Me.Asg_PREV <> myvalue Then
                    Me.Asg_PREV = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                'Fader_Gain
                If Me.Fader_Gain <> myvalue Then
                    ' Gain is stored as text, so "-12.5" and "-12.50" are different values and
                    ' count as a change.
                    Me.Fader_Gain = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                'src_id
                If Me.src_id <> myvalue Then
                    ' Only src_id is written here; src_name is not touched and changes only when
                    ' its own name is sent.
                    Me.src_id = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                'src_name
                If Me.src_name <> myvalue Then
                    ' src_name is marked RO in its attribute, but incoming messages can still set
                    ' it through this branch.
                    Me.src_name = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                'talkback
                If Me.talkback <> myvalue Then
                    Me.talkback = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                'tt_cr
                If Me.tt_cr <> myvalue Then
                    Me.tt_cr = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                'tt_prev
                If Me.tt_prev <> myvalue Then
                    Me.tt_prev = myvalue
                    changedProperties = True
                End If
            ElseIf String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                'tt_st
                If Me.tt_st <> myvalue Then
                    Me.tt_st = myvalue
                    changedProperties = True
                End If
            Else
                'Base Class Properties
                If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                    'readonly  
                ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                    'Name
                    If Me.Name <> myvalue Then
                        ' Writes Name through the property, so the same cleaned-value comparison
                        ' applies to the base name.
                        Me.Name = myvalue
                        changedProperties = True
                    End If
                ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                    'Id
                    If Me.Id <> myvalue Then
                        ' Id can be changed from an incoming message; GetFaderPoll uses the
                        ' current Id, so later polls address the new value.
                        Me.Id = myvalue
                        changedProperties = True
                    End If
                End If
            End If

            ' A fresh list is built on every call, so callers may keep or change it without
            ' affecting the fader.
            Dim changed As New List(Of String)
            ' At most one entry is added, since each call handles exactly one property name.
            If changedProperties = True Then
                changed.Add(PropertyName)
            End If

            ' An empty list, never Nothing, signals no change.
            Return changed

        End Function

        ''' <summary>
        ''' Reads one value by name with the same case-insensitive matching as the setter, plus a
        ''' few names that have no setter branch, such as "ObjectChildren", "ObjectProperties",
        ''' "ILwcpMessageObject_Children" and "ILwcpObject_Properties".
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            ' Nothing is the "not handled here" marker; it drives the base-class fallback at the
            ' end.
            Dim retval As Object = Nothing
            ' The child list is returned by reference, not copied.
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                retval = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                'Off_But
                retval = Me.OFF_But
            ElseIf String.Equals(propertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                'ON_But
                retval = Me.ON_But
            ElseIf String.Equals(propertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                'ON_State
                retval = Me.ON_State
            ElseIf String.Equals(propertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                'Mute_State
                retval = Me.Mute_State
            ElseIf String.Equals(propertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PGM1
                retval = Me.Asg_PGM1
            ElseIf String.Equals(propertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PGM2
                retval = Me.Asg_PGM2
            ElseIf String.Equals(propertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PGM3
                retval = Me.Asg_PGM3
            ElseIf String.Equals(propertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PGM4
                retval = Me.Asg_PGM4
            ElseIf String.Equals(propertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                'Asg_PREV
                retval = Me.Asg_PREV
            ElseIf String.Equals(propertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                'Fader_Gain
                retval = Me.Fader_Gain
            ElseIf String.Equals(propertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                'src_id
                retval = Me.src_id
            ElseIf String.Equals(propertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                'src_name
                retval = Me.src_name
            ElseIf String.Equals(propertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                'talkback
                retval = Me.talkback
            ElseIf String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                'tt_cr
                retval = Me.tt_cr
            ElseIf String.Equals(propertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                'tt_prev
                retval = Me.tt_prev
            ElseIf String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                'tt_st
                retval = Me.tt_st
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectFullName can be read here but is ignored by SetPropertyValueByName.
                retval = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                retval = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                retval = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ' These last three names expose base-object collections under alternative names;
                ' the values come from the base members, not from fader fields.
                retval = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                retval = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                retval = Me.ObjectProperties
            End If
            ' The base class is asked both for unknown names and for known names whose value is
            ' Nothing, such as an unset child list. String properties start as "", so they
            ' normally stop here.
            If retval Is Nothing Then
                retval = MyBase.GetPropertyValueByName(propertyName)
            End If
            ' The result is typed Object, so callers must cast it; string properties come back as
            ' String and the collections as their own types.
            Return retval
        End Function

#End Region

#Region "Fader Child Related Classes"

        'Support Classes for Fader
        ' Holds Up or Down states
        ''' <summary>
        ''' Helper class which provides quick access to the button key (Up or Down) values.
        ''' </summary>
        Public NotInheritable Class KeyStates
            ''' <summary>
            ''' Key values are mixed case ("Down", "Up"), unlike MuteStates and ButtonStates, which
            ''' are upper case; because value comparisons are case-sensitive, the exact spelling
            ''' matters.
            ''' </summary>
            Public Shared ReadOnly down As String = "Down"
            Public Shared ReadOnly up As String = "Up"
        End Class
        ''' <summary>
        ''' Helper class which provides quick access to the Mute (Normal or Muted) property values.
        ''' </summary>
        Public NotInheritable Class MuteStates
            ''' <summary>
            ''' Texts expected in Mute_State; the property setter stores any string, so these
            ''' constants are the values callers compare against.
            ''' </summary>
            Public Shared ReadOnly normal As String = "NORMAL"
            Public Shared ReadOnly muted As String = "MUTED"
        End Class
        ''' <summary>
        ''' Helper class which provides quick access to the On (On or Off) property values.
        ''' </summary>
        Public NotInheritable Class ButtonStates
            ''' <summary>
            ''' [on] is bracketed because On is a reserved word in VB; these texts are used for
            ''' ON_State, the bus assignments and the talk properties.
            ''' </summary>
            Public Shared ReadOnly [on] As String = "ON"
            Public Shared ReadOnly off As String = "OFF"
        End Class

#End Region

#Region "Sap Properties"

        ''' <summary>
        '''  OFF Button Ups/Down value.
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:UP(Up),DOWN(Down)", IsSimpleUi:=True, UiDescription:="Whether the fader's off button is Up or Down")> _
        Public Property OFF_But() As String Implements IFader.OFF_But
            Get
                ' Starts empty so a failed lock attempt returns "" instead of Nothing; every
                ' getter in this region follows the same pattern.
                Dim retval As String = String.Empty
                ' A timeout of -1 waits with no limit, so in practice the read returns the stored
                ' value; the lock keeps a reader from seeing a half-finished write made under the
                ' write lock.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Off_But
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                ' The write lock excludes all readers and other writers while the field changes;
                ' if the lock call returns False, the new value is dropped without notice.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Off_But = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        '''  ON Button UP/Down value
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:UP(Up),DOWN(Down)", IsSimpleUi:=True, UiDescription:="Whether the fader's on button is Up or Down")> _
        Public Property ON_But() As String Implements IFader.ON_But
            Get
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_On_But
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_On_But = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        '''  ON State On or Off
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether the fader is On or Off")> _
        Public Property ON_State() As String Implements IFader.ON_State
            Get
                ' ON_State is the fader's on/off text; the attribute lists ON and OFF as the
                ' allowed options, matching ButtonStates.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_On_State
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_On_State = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        '''  MUTE State Normal o MUTED
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:MUTED(MUTED),NORMAL(NORMAL)", IsSimpleUi:=True, UiDescription:="Whether the fader is muted or not")> _
        Public Property Mute_State() As String Implements IFader.Mute_State
            Get
                ' Mute_State returns whatever text was last stored; the attribute lists MUTED and
                ' NORMAL, matching MuteStates.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Mute_State
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Mute_State = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        '''  Assign To Program Buss 1 ON or Off
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether the fader has been assigned to Program Buss 1", UiAlias:="Program Buss 1")> _
        Public Property Asg_PGM1() As String Implements IFader.Asg_PGM1
            Get
                ' Each of the four program-bus assignments has its own field and lock calls, so
                ' setting one never touches the others.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Asg_PGM1
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Asg_PGM1 = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        '''  Assign To Program Buss 2 ON or Off
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether the fader has been assigned to Program Buss 2", UiAlias:="Program Buss 2")> _
        Public Property Asg_PGM2() As String Implements IFader.Asg_PGM2
            Get
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Asg_PGM2
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Asg_PGM2 = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        '''  Assign To Program Buss 3 ON or Off
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether the fader has been assigned to Program Buss 3", UiAlias:="Program Buss 3")> _
        Public Property Asg_PGM3() As String Implements IFader.Asg_PGM3
            Get
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Asg_PGM3
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Asg_PGM3 = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        '''  Assign To Program Buss 4   ON or Off
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether the fader has been assigned to Program Buss 4", UiAlias:="Program Buss 4")> _
        Public Property Asg_PGM4() As String Implements IFader.Asg_PGM4
            Get
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Asg_PGM4
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Asg_PGM4 = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' This Fader buss out or not ON or Off.
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether the fader has been assigned to the Preview buss", UiAlias:="Preview Buss")> _
        Public Property Asg_PREV() As String Implements IFader.Asg_PREV
            Get
                ' The property is spelled Asg_PREV but its field is m_Asg_Prev;
                ' SetPropertyValueByName matches "Asg_PREV" without regard to case.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Asg_Prev
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Asg_Prev = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        '''  Scaled GAIN of this fader on a scale of -80 .. 10 with a step size of .1
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.NUM, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="-80,10,.1", IsSimpleUi:=True, UiDescription:="Gain setting of this fader")> _
        Public Property Fader_Gain() As String Implements IFader.Fader_Gain
            Get
                ' Gain is kept as the received text; the -80..10 step .1 range in the attribute is
                ' metadata and is not applied by this getter or setter.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Fader_Gain
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                ' The stored text is what the Fader_Gain branch of SetPropertyValueByName compares
                ' against, so formatting changes in incoming values count as changes.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Fader_Gain = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' An SapReference identifier integer for the source profile currently in this fader
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="SapSingle:(get @ ObjectId Name $MAX_DEPTH=1),ObjectId,Name", IsSimpleUi:=True, UiDescription:="The id number of the source profile which is loaded to this fader", UiAlias:="Source Profile Id")> _
        Public Property src_id() As String Implements IFader.src_id
            Get
                ' The id is kept as a string even though the summary calls it an integer; it is
                ' compared and stored as text.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Src_Id
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Src_Id = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ' Source Name
        ''' <summary>
        ''' An SapReference String for the name of the source profile currently loaded in Source Profile ID.
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="SapSingle:(get @ ObjectId Name $MAX_DEPTH=1),Name,Name", IsSimpleUi:=True, UiDescription:="The name of the source profile which is loaded to this fader", UiAlias:="Source Profile Name")> _
        Public Property src_name() As String Implements IFader.src_name
            Get
                ' src_name and src_id are separate fields with no link in this class, so one can
                ' change while the other keeps an old value.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_Src_Name
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Src_Name = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ' Ttalk back ON or OFF
        ''' <summary>
        ''' Communication Property used to communicate whether to or not to turn on talkback.
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether talkbak is turned on or off on this fader")> _
        Public Property talkback() As String Implements IFader.talkback
            Get
                ' talkback is stored on its own; nothing in this class ties it to tt_cr, tt_prev
                ' or tt_st.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_talkback
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_talkback = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sets whether to turn talk to the control room on or off.
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether talk to control room is on or off on this fader", UiAlias:="Talk To Control Room")> _
        Public Property tt_cr() As String Implements IFader.tt_cr
            Get
                ' Talk-to-control-room text, on the same ON/OFF pattern as the other talk
                ' properties.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_tt_cr
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_tt_cr = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        '' Turns talkback to preview on or off
        ''' <summary>
        ''' Sets whether to turn talk to preview on or off.
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether talk to preview is on or off on this fader", UiAlias:="Talk To Preview")> _
        Public Property tt_prev() As String Implements IFader.tt_prev
            Get
                ' Talk-to-preview has its own lock calls, so reads of it do not wait on writes
                ' made to the other fields under separate calls.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_tt_prev
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_tt_prev = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sets whether to turn talk to studio on or off.
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether talk to studio is on or off on this fader", UiAlias:="Talk To Studio")> _
        Public Property tt_st() As String Implements IFader.tt_st
            Get
                ' The final talk property; like the others, the setter stores any string, and the
                ' ON/OFF options come only from the attribute.
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = m_tt_st
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_tt_st = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

#End Region

    End Class

#Region " Events "

    ''' <summary>
    ''' Event data that carries a previous and a new string value as a pair; it is declared outside
    ''' Fader, in the same namespace.
    ''' </summary>
    Public Class LoadedLwchChangedEventArgs
        Inherits EventArgs

        Public Property PreviousLwch() As String
            Get
                ' Plain auto-style backing; no lock is used, unlike the Fader properties.
                Return _PreviousLwch
            End Get
            Set(value As String)
                _PreviousLwch = value
            End Set
        End Property
        Private _PreviousLwch As String

        Public Property NewLwch() As String
            Get
                Return _NewLwch
            End Get
            Set(value As String)
                _NewLwch = value
            End Set
        End Property
        Private _NewLwch As String

        ''' <summary>
        ''' The constructor sets both values through their properties; either may be Nothing, since
        ''' no check is made.
        ''' </summary>
        Public Sub New(previousLwch As String, newLwch As String)
            Me.PreviousLwch = previousLwch
            Me.NewLwch = newLwch
        End Sub

    End Class

#End Region

End Namespace
