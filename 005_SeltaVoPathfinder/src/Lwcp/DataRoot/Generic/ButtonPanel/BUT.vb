' Models a panel button as three layered classes, and each layer adds lock-guarded string
' properties to the one below it. ButtonBase holds KEY and IND, ButBaseWithText adds TEXT, and BUT
' adds two background colours. All property reads and writes go through the inherited
' m_ThreadLocker. Name-based get and set map incoming property names to these properties.
' GetResetStateMessages is chained: each level calls its base first and then appends its own Set
' message for its non-empty values, so a BUT can yield up to three Set messages that all carry the
' same id. BUT also rewrites "&H" colour values into bracketed blue, green, red form and builds
' the Get request line that seeds a button's properties.
Imports SeltaVo.Pathfinder.Sap2
Imports System.Web
Imports SeltaVo.Pathfinder.Core.Lwcp.Messages

Namespace Lwcp.DataRoot.Generic.ButtonPanel

    ''' <summary>
    ''' Abstract layer that adds a TEXT property on top of ButtonBase's KEY and IND, and extends the
    ''' name-based get, the name-based set and the reset messages to cover it.
    ''' </summary>
    <SapObjectAttribute()> _
    Public MustInherit Class ButBaseWithText
        Inherits ButtonBase

        ''' <summary>
        ''' This is only the key written into the reset message. Set and get match the literal
        ''' "TEXT", so changing this field renames the key in the reset message and nowhere else.
        ''' </summary>
        Public Shared sm_TEXT_PROPERTY_NAME As String = "TEXT"

        ''' <summary>
        ''' sm_Logger is the one shared field declared in ButtonBase, so this shared constructor,
        ''' ButtonBase's and BUT's all assign it the same logger, named after BUT's full type name.
        ''' </summary>
        Shared Sub New()
            sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub

        ''' <summary>
        ''' Runs after ButtonBase's constructor, so KEY is already UP and IND is empty. TEXT starts
        ''' as "" so the reset message leaves it out until a value is set.
        ''' </summary>
        Public Sub New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Text = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Chains to the parameterless constructor so all defaults are in place before Id is
        ''' assigned.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub

        ''' <summary>
        ''' The base list comes first and may already hold the IND message. TEXT is added as its own
        ''' Set message with the value wrapped in double quotes: TEXT = Play gives TEXT="Play". An
        ''' empty TEXT adds nothing.
        ''' </summary>
        Public Overrides Function GetResetStateMessages() As System.Collections.Generic.List(Of ILwcpMessage)
            Dim messages As List(Of ILwcpMessage) = MyBase.GetResetStateMessages()

            Dim setProperties As New List(Of String)

            If Not String.Equals(Me.TEXT, String.Empty) Then
                setProperties.Add(String.Concat(sm_TEXT_PROPERTY_NAME, "=", """", Me.TEXT, """"))
            End If

            If setProperties.Count > 0 Then
                ' GetType().Name is the runtime type, so for a BUT instance the id begins with
                ' "BUT" even though this code sits in the base class. Every level builds the same
                ' id, so all the messages address one object.
                Dim msgFull_Id As String = String.Format("{0}{1}{2}", Me.GetType().Name, LwcpMessageBase.GetIdSeparator(), Me.Id)

                Dim setMessage As New LwcpMessage(LwcpMessage.Operations.Set, msgFull_Id, setProperties, Nothing)

                messages.Add(setMessage)
            End If
            Return messages
        End Function

        ''' <summary>
        ''' Returns a new empty list on every call. A button has no sub-objects, and anything a
        ''' caller adds to the returned list is not kept.
        ''' </summary>
        <SapSubObjectList()> _
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                Return New SapObjectList(Of ILwcpObject)
            End Get
        End Property

        ''' <summary>
        ''' The value is passed through CleanString, and the cleaned value is both compared and
        ''' stored. The returned list holds PropertyName, in the caller's spelling, only when TEXT
        ''' actually changed.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim PropertyChanged As Boolean = False
            Dim added As New List(Of String)
            Dim tmp As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                If Me.TEXT <> tmp Then
                    Me.TEXT = tmp
                    PropertyChanged = True
                End If

            End If

            ' Every other case, including TEXT sent with its current value, goes to ButtonBase
            ' with the raw value. ButtonBase has no TEXT branch, so an unchanged TEXT comes back
            ' as an empty list.
            If PropertyChanged = True Then
                added.Add(PropertyName)
            Else
                added = MyBase.SetPropertyValueByName(PropertyName, value)
            End If
            Return added
        End Function

        ''' <summary>
        ''' Only TEXT is resolved here. Any other name falls through to ButtonBase, and so would a
        ''' TEXT of Nothing. An empty TEXT is not Nothing, so it is returned as "".
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim value As Object = Nothing
            If String.Equals(propertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                value = Me.TEXT
            End If

            If value Is Nothing Then
                Return MyBase.GetPropertyValueByName(propertyName)
            Else
                Return value
            End If
        End Function

        ''' <summary>
        ''' Backing field for TEXT; it is read and written only while m_ThreadLocker is held.
        ''' </summary>
        Private m_Text As String

        <AssumeSuccessfulSet()> _
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.TXT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="", IsSimpleUi:=True, UiDescription:="The text to display on the button")> _
        <PushOnReconnect()> _
        Public Overloads Property TEXT As String
            Get
                ' Defaults to "" so the getter returns an empty string, not Nothing, if the read
                ' lock is not taken.
                Dim returnValue As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = Me.m_Text
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(ByVal value As String)
                ' A timeout of -1 makes TryEnterWriteLock wait without limit. The field is only
                ' assigned once the write lock is held.
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_Text = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Abstract base that holds KEY (pressed state) and IND (indicator mode) behind m_ThreadLocker.
    ''' It also answers the generic Object* and ILwcp* property names for name-based access.
    ''' </summary>
    <SapObjectAttribute()> _
    Public MustInherit Class ButtonBase
        Inherits StaticObject
        Implements IGenerateResetStateMessages

        ''' <summary>
        ''' These values match the options listed in IND's SyntaxUsage. The IND setter does not
        ''' check against them, so any string can be stored.
        ''' </summary>
        Public NotInheritable Class Indicators
            Public Shared ReadOnly flash_ultra As String = "FLASH_ULTRA"
            Public Shared ReadOnly flash_fast As String = "FLASH_FAST"
            Public Shared ReadOnly flash_medium As String = "FLASH_MEDIUM"
            Public Shared ReadOnly flash_slow As String = "FLASH_SLOW"
            Public Shared ReadOnly flash_wink As String = "FLASH_WINK"
            Public Shared ReadOnly [on] As String = "ON"
            Public Shared ReadOnly off As String = "OFF"
            Public Shared ReadOnly flash As String = "FLASH"

        End Class

        ''' <summary>
        ''' KEY values; the constructor starts every button at up.
        ''' </summary>
        Public NotInheritable Class KeyStates
            Public Shared ReadOnly down As String = "DOWN"
            Public Shared ReadOnly up As String = "UP"
        End Class

        Protected Shared sm_Logger As NLog.Logger

        ''' <summary>
        ''' VB string literals do not process escapes, so this holds two characters, a backslash and
        ''' n, not a line break.
        ''' </summary>
        Public Shared sm_NewLine As String = "\n"

        ''' <summary>
        ''' Keys used when building reset messages. SetPropertyValueByName and
        ''' GetPropertyValueByName match the literals "IND" and "KEY" instead.
        ''' </summary>
        Public Shared sm_IND_PROPERTY_NAME As String = "IND"
        Public Shared sm_KEY_PROPERTY_NAME As String = "KEY"

        Shared Sub New()
            sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub

        ''' <summary>
        ''' First constructor to run for every subclass, so KEY = UP and IND = "" are already set
        ''' when the derived constructors run.
        ''' </summary>
        Public Sub New()
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_Key = KeyStates.up
                Me.m_Ind = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub

        ''' <summary>
        ''' Yields either no message or one Set message carrying IND, and only when IND is
        ''' non-empty. IND = FLASH_FAST gives IND=FLASH_FAST, unquoted, unlike TEXT. Subclasses call
        ''' this first and append to the list it returns.
        ''' </summary>
        Public Overridable Function GetResetStateMessages() As System.Collections.Generic.List(Of ILwcpMessage) Implements IGenerateResetStateMessages.GetResetStateMessages
            Dim messages As New List(Of ILwcpMessage)

            Dim setProperties As New List(Of String)

            'be sure to exclude the KEY property since it changes when the parent pattern is played 

            If Not String.Equals(Me.IND, String.Empty) Then
                setProperties.Add(String.Concat(sm_IND_PROPERTY_NAME, "=", Me.IND))
            End If

            If setProperties.Count > 0 Then
                ' Id is the runtime type name, then LwcpMessageBase's separator, then Id.
                Dim msgFull_Id As String = String.Format("{0}{1}{2}", Me.GetType().Name, LwcpMessageBase.GetIdSeparator(), Me.Id)

                Dim setMessage As New LwcpMessage(LwcpMessage.Operations.Set, msgFull_Id, setProperties, Nothing)

                messages.Add(setMessage)
            End If

            Return messages
        End Function

        Private m_Key As String
        ''' <summary>
        ''' The metadata marks KEY read-only, but SetPropertyValueByName still assigns it whenever a
        ''' KEY value arrives by name.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, IsSimpleUi:=True, UiDescription:="Whether the button is pushed down", SyntaxUsage:="Single:UP(Up),DOWN(Down)")> _
        Public Overloads Property KEY As String
            Get
                Dim returnValue As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = Me.m_Key
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(ByVal value As String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_Key = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Private m_Ind As String
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, IsSimpleUi:=True, _
                     UiDescription:="Whether the indicator should be on, off, or flashing in one of the available flash patterns", _
                     UiAlias:="Indicator", _
                     SyntaxUsage:="Single:OFF(Off),ON(On),FLASH(Flash),FLASH_ULTRA(Ultra),FLASH_FAST(Fast),FLASH_MEDIUM(Medium),FLASH_SLOW(Slow),FLASH_WINK(Wink)")> _
        <PushOnReconnect()> _
        <AssumeSuccessfulSet()> _
        Public Overloads Property IND As String
            Get
                Dim returnValue As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = Me.m_Ind
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(ByVal value As String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_Ind = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Names match case-insensitively, and the cleaned value counts as a change only if it
        ''' differs from the current one. ObjectFullName is matched but changes nothing. Unknown
        ''' names and unchanged values both return an empty list, and nothing is passed to MyBase.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim PropertyChanged As Boolean = False

            Dim tmp As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                If Me.KEY <> tmp Then
                    Me.KEY = tmp
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                If Me.IND <> tmp Then
                    Me.IND = tmp
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Me.Name <> tmp Then
                    Me.Name = tmp
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Me.Id <> tmp Then
                    Me.Id = tmp
                    PropertyChanged = True
                End If
            End If

            ' An empty list means no change. Otherwise the list holds the single name exactly as
            ' the caller sent it.
            Dim added As New List(Of String)
            If PropertyChanged = True Then
                added.Add(PropertyName)
            End If
            Return added
        End Function

        <SapSubObjectList()> _
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                Return New SapObjectList(Of ILwcpObject)
            End Get
        End Property

        ''' <summary>
        ''' Resolves this class's own names first. Some values are not strings, such as the
        ''' ObjectChildren list or Properties.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim value As Object = Nothing
            If String.Equals(propertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                value = Me.KEY
            ElseIf String.Equals(propertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                value = Me.IND
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ObjectProperties
            End If

            ' Unknown names, and known names whose value is Nothing, are retried in StaticObject.
            If value Is Nothing Then
                value = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return value
        End Function

    End Class

    ''' <summary>
    ''' Concrete button: adds on and off background colours, converts colour values before they go
    ''' to the device, and builds the seed query for one button.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class BUT
        Inherits ButBaseWithText

        ''' <summary>
        ''' Used both as reset-message keys and for the name check in
        ''' ConvertPropertyValueBeforeDivertToDevice.
        ''' </summary>
        Private Shared sm_BACKCOLORON_PROPERTY_NAME As String = "BACKCOLORON"
        Private Shared sm_BACKCOLOROFF_PROPERTY_NAME As String = "BACKCOLOROFF"

        Shared Sub New()
            sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub

        ''' <summary>
        ''' Runs after both base constructors. The colours start empty so the reset message leaves
        ''' them out.
        ''' </summary>
        Public Sub New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_BackColorOn = String.Empty
                Me.m_BackColorOff = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub

        <SapSubObjectList()> _
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                Return New SapObjectList(Of ILwcpObject)
            End Get
        End Property

        ''' <summary>
        ''' Instance shortcut to the shared GetSeeds, passing this button.
        ''' </summary>
        Public Function GetSeeds(ByVal PanelId As String) As List(Of String)
            Return GetSeeds(Me, PanelId)
        End Function

        ''' <summary>
        ''' Only the two colour properties are rewritten, through ValidateOrConvertColor; every
        ''' other name is left to the base. The stored property keeps its original value, and only
        ''' the returned string is converted.
        ''' </summary>
        Public Overrides Function ConvertPropertyValueBeforeDivertToDevice(ByVal propertyName As String, ByVal value As String) As String
            If String.Equals(propertyName, sm_BACKCOLORON_PROPERTY_NAME, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(propertyName, sm_BACKCOLOROFF_PROPERTY_NAME, StringComparison.OrdinalIgnoreCase) Then
                Return ValidateOrConvertColor(value)
            Else
                Return MyBase.ConvertPropertyValueBeforeDivertToDevice(propertyName, value)
            End If
        End Function

        ''' <summary>
        ''' Backing field for BACKCOLORON, guarded by m_ThreadLocker like the other fields.
        ''' </summary>
        Private m_BackColorOn As String
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.COL, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="", IsSimpleUi:=True, UiDescription:="The color to be displayed when the button is turned on")> _
        <AssumeSuccessfulSet()> _
        <PushOnReconnect()> _
        Public Overloads Property BACKCOLORON As String
            Get
                Dim returnValue As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = Me.m_BackColorOn
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(ByVal value As String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_BackColorOn = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Backing field for BACKCOLOROFF, guarded by m_ThreadLocker.
        ''' </summary>
        Private m_BackColorOff As String
        <AssumeSuccessfulSet()> _
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SyntaxType:=SapPropertyAttribute.SyntaxTypes.COL, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="", IsSimpleUi:=True, UiDescription:="The color to be displayed when the button is turned off")> _
        <PushOnReconnect()> _
        Public Overloads Property BACKCOLOROFF As String
            Get
                Dim returnValue As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = Me.m_BackColorOff
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(ByVal value As String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_BackColorOff = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' After the IND and TEXT messages from the bases, appends a third Set message with
        ''' BACKCOLOROFF before BACKCOLORON. It uses the stored values, not the
        ''' ValidateOrConvertColor form. If only BACKCOLORON = &amp;H00FF00 is set, the message
        ''' carries BACKCOLORON=&amp;H00FF00.
        ''' </summary>
        Public Overrides Function GetResetStateMessages() As List(Of ILwcpMessage)
            Dim messages As List(Of ILwcpMessage) = MyBase.GetResetStateMessages()

            Dim setProperties As New List(Of String)

            If Not String.Equals(Me.BACKCOLOROFF, String.Empty) Then
                setProperties.Add(String.Concat(sm_BACKCOLOROFF_PROPERTY_NAME, "=", Me.BACKCOLOROFF))
            End If

            If Not String.Equals(Me.BACKCOLORON, String.Empty) Then
                setProperties.Add(String.Concat(sm_BACKCOLORON_PROPERTY_NAME, "=", Me.BACKCOLORON))
            End If

            If setProperties.Count > 0 Then
                Dim msgFull_Id As String = String.Format("{0}{1}{2}", Me.GetType().Name, LwcpMessageBase.GetIdSeparator(), Me.Id)

                Dim setMessage As New LwcpMessage(LwcpMessage.Operations.Set, msgFull_Id, setProperties, Nothing)

                messages.Add(setMessage)
            End If
            Return messages
        End Function

        ''' <summary>
        ''' value must not be Nothing, because StartsWith is called on it. Anything that does not
        ''' start with "&amp;H", or is just "&amp;H", is returned unchanged.
        ''' </summary>
        Public Shared Function ValidateOrConvertColor(ByVal value As String) As String
            Dim redTmp As Integer
            Dim greenTmp As Integer
            Dim blueTmp As Integer
            Dim convertedValue As String = value

            If value.StartsWith("&H", StringComparison.OrdinalIgnoreCase) AndAlso value.Length > 2 Then
                'Replace color number:
                'VB Expects BGR, to be consistant with the console we expect RGB
                Dim color As String = value.Substring(2).PadRight(6, "0"c)

                ' The digits after "&H" are right-padded with zeros to six, so "&HFF" becomes
                ' "FF0000", and only the first six are read. Each pair is parsed on its own as
                ' hex. A pair that fails to parse, such as "ZZ", becomes 0 instead of rejecting
                ' the whole value.
                Try
                    redTmp = Convert.ToInt32(color.Substring(0, 2), 16)
                Catch ex As Exception
                    redTmp = 0
                End Try

                Try
                    greenTmp = Convert.ToInt32(color.Substring(2, 2), 16)
                Catch ex As Exception
                    greenTmp = 0
                End Try

                Try
                    blueTmp = Convert.ToInt32(color.Substring(4, 2), 16)
                Catch ex As Exception
                    blueTmp = 0
                End Try

                ' The output lists blue, green, then red. For example, "&HFF8000" gives red 255,
                ' green 128 and blue 0, so the result is "[0,128,255]".
                convertedValue = "[" & blueTmp & "," & greenTmp & "," & redTmp & "]"
            End If

            Return convertedValue
        End Function

        ''' <summary>
        ''' Builds one line made of the Get operation in its string form, a space, PanelId, ".BUT",
        ''' the id separator, the button's Id, a space, the comma-separated property names, then
        ''' CRLF. It uses the literal "BUT", not GetType().Name as the reset messages do.
        ''' </summary>
        Public Shared Function GetSeeds(ByVal button As BUT, ByVal PanelId As String) As System.Collections.Generic.List(Of String)
            Dim seeds As New System.Collections.Generic.List(Of String)
            seeds.Add(String.Concat(String.Format("{0} {1}.{2}{3}{4} {5}", LwcpMessage.Operations.Get, PanelId, "BUT", LwcpMessageBase.GetIdSeparator, button.Id, "KEY,BRIGHT,TEXT,IND,BACKCOLORON,BACKCOLOROFF"), vbCrLf))
            Return seeds
        End Function

        ''' <summary>
        ''' Handles every name itself and never calls MyBase, repeating the base-class branches. A
        ''' property added to ButBaseWithText or ButtonBase must also be added here, or setting it
        ''' on a BUT reports no change.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim PropertyChanged As Boolean = False

            Dim tmp As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "BACKCOLORON", StringComparison.OrdinalIgnoreCase) Then
                If Me.BACKCOLORON <> tmp Then
                    Me.BACKCOLORON = tmp
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "BACKCOLOROFF", StringComparison.OrdinalIgnoreCase) Then
                If Me.BACKCOLOROFF <> tmp Then
                    Me.BACKCOLOROFF = tmp
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                If Me.KEY <> tmp Then
                    Me.KEY = tmp
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                If Me.TEXT <> tmp Then
                    Me.TEXT = tmp
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                If Me.IND <> tmp Then
                    Me.IND = tmp
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Me.Name <> tmp Then
                    Me.Name = tmp
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Me.Id <> tmp Then
                    Me.Id = tmp
                    PropertyChanged = True
                End If
            End If

            ' As in ButtonBase: an empty list means nothing changed, otherwise the list holds the
            ' caller's spelling of the name.
            Dim added As New List(Of String)
            If PropertyChanged = True Then
                added.Add(PropertyName)
            End If
            Return added
        End Function

        ''' <summary>
        ''' Covers the same names as ButtonBase, plus TEXT and the two colours. Anything unresolved,
        ''' or resolved to Nothing, goes on to ButBaseWithText, then ButtonBase, then StaticObject.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim value As Object = Nothing
            If String.Equals(propertyName, "BACKCOLORON", StringComparison.OrdinalIgnoreCase) Then
                value = Me.BACKCOLORON
            ElseIf String.Equals(propertyName, "BACKCOLOROFF", StringComparison.OrdinalIgnoreCase) Then
                value = Me.BACKCOLOROFF
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                value = Me.KEY
            ElseIf String.Equals(propertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                value = Me.TEXT
            ElseIf String.Equals(propertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                value = Me.IND
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ObjectProperties
            End If

            If value Is Nothing Then
                value = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return value
        End Function

    End Class

End Namespace
