' Models a three-level tree of mixer objects: VMIX holds SUB objects, and each SUB holds IN
' objects, with each level inheriting from StaticObject. IN and SUB keep their settings as plain
' strings behind the inherited m_ThreadLocker, using read locks for getters and write locks for
' setters. SUB.GetSeeds walks its IN children and builds text request lines of the form "Get
' target propertylist" followed by CRLF, one per object, with the IN lines first and the SUB's own
' line last. Each class routes name-based access through SetPropertyValueByName and
' GetPropertyValueByName, which match names case-insensitively and report only values that
' actually changed.
Imports NLog

Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.Engine
    ''' <summary>
    ''' Leaf of the tree, holding five settings (State, GAIN, TimeUp, TimeDown, IN_SELECT) plus the
    ''' inherited Name and Id, and never any children of its own.
    ''' </summary>
    <SapObject()> Public Class [IN]
        Inherits StaticObject
        Private Shared sm_Logger As NLog.Logger = LogManager.GetLogger(GetType([IN]).FullName)
        ''' <summary>
        ''' Holds the same text that SetPropertyValueByName and GetPropertyValueByName match for the
        ''' input selection, so a rename of IN_SELECT would need this string and both name tests
        ''' changed together.
        ''' </summary>
        Public Shared sm_InSelect_PropertyName As String = "IN_SELECT"
#Region "Getters / Setters"
        ''' <summary>
        ''' The attribute names no child type, and the getter builds a new empty list on every call,
        ''' so anything added to the returned list is not kept by this object.
        ''' </summary>
        <SapSubObjectList()>
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                Return New SapObjectList(Of ILwcpObject)
            End Get
        End Property
        ''' <summary>
        ''' Declared as an option with a single choice between ON and OFF, but the setter stores
        ''' whatever string it is given, and no check against those options happens in this class.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:ON(On),OFF(Off)", IsSimpleUi:=True, UiDescription:="Whether the Vmix input is on or off")>
        Public Property State As String
            Get
                ' Starts as String.Empty so that a failed read-lock attempt returns an empty
                ' string rather than Nothing; several readers can hold the read lock at once.
                Dim ret As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = Me.m_State
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return (ret)
            End Get
            Set(ByVal value As String)
                ' If the write lock is not obtained, the new value is dropped without any error or
                ' log entry, and the old value stays.
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_State = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_State As String
        ''' <summary>
        ''' Declared as numeric with the usage triple "-100.0,10.0,.1", yet kept as a string, so
        ''' callers comparing or sorting gains get text comparison, not numeric.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SapPropertyAttribute.SyntaxTypes.NUM, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="-100.0,10.0,.1", IsSimpleUi:=True, UiDescription:="The gain of the vmix input fader")>
        Public Property GAIN As String
            Get
                ' Same pattern as State: empty string when the read lock is not obtained.
                Dim ret As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = Me.m_Gain
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return (ret)
            End Get
            Set(ByVal value As String)
                ' Silently keeps the previous gain if the write lock cannot be taken.
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_Gain = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_Gain As String
        ''' <summary>
        ''' Seconds stored as text; nothing here parses it or rejects values outside the declared
        ''' "0,100,.1" usage.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SapPropertyAttribute.SyntaxTypes.NUM, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="0,100,.1", IsSimpleUi:=True, UiDescription:="The number of seconds it takes to fade the audio in when the vmix input is turned on")>
        Public Property TimeUp As String
            Get
                Dim ret As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = Me.m_TimeUp
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return (ret)
            End Get
            Set(ByVal value As String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_TimeUp = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_TimeUp As String
        ''' <summary>
        ''' Mirrors TimeUp for the fade-out side, with the same numeric usage string and the same
        ''' lack of parsing.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SapPropertyAttribute.SyntaxTypes.NUM, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="0,100,.1", IsSimpleUi:=True, UiDescription:="The number of seconds it takes to fade the audio out when the vmix input is turned off")>
        Public Property TimeDown As String
            Get
                Dim ret As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = Me.m_TimeDown
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return (ret)
            End Get
            Set(ByVal value As String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_TimeDown = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_TimeDown As String

        ''' <summary>
        ''' The usage string lists single-choice keys, each followed by its display label in
        ''' parentheses; some keys are dotted paths with '#' before each index, such as
        ''' VMIX.SUB#3.FADER_OUT#2. The setter accepts any string, not only these keys.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, SyntaxUsage:="Single:PGM1(PGM1),PGM1PROC(PGM1 PROC),PGM2(PGM2),PGM3(PGM3),PGM4(PGM4),RECORD(RECORD),PHONE(PHONE),AUXA(AUX SEND A),AUXB(AUX SEND B),AUXC(AUX SEND C),AUXD(AUX SEND D),VMIX_SUB01(VMIX 1 Sub),VMIX_SUB02(VMIX 2 Sub),VMIX_SUB03(VMIX 3 Sub),VMIX_SUB04(VMIX 4 Sub),VMIX_SUB05(VMIX 5 Sub),VMIX_SUB06(VMIX 6 Sub),VMIX_SUB07(VMIX 7 Sub),VMIX_SUB08(VMIX 8 Sub),VMIX_SUB09(VMIX 9 Sub),VMIX_SUB10(VMIX 10 Sub),VMIX_SUB11(VMIX 11 Sub),VMIX_SUB12(VMIX 12 Sub),VMIX_SUB13(VMIX 13 Sub),VMIX_SUB14(VMIX 14 Sub),VMIX_SUB15(VMIX 15 Sub),VMIX_SUB16(VMIX 16 Sub),VMIX.SUB#1.FADER_OUT#1(VMIX 1 fader 1),VMIX.SUB#1.FADER_OUT#2(VMIX 1 fader 2),VMIX.SUB#1.FADER_OUT#3(VMIX 1 fader 3),VMIX.SUB#1.FADER_OUT#4(VMIX 1 fader 4),VMIX.SUB#1.FADER_OUT#5(VMIX 1 fader 5),VMIX.SUB#2.FADER_OUT#1(VMIX 2 fader 1),VMIX.SUB#2.FADER_OUT#2(VMIX 2 fader 2),VMIX.SUB#2.FADER_OUT#3(VMIX 2 fader 3),VMIX.SUB#2.FADER_OUT#4(VMIX 2 fader 4),VMIX.SUB#2.FADER_OUT#5(VMIX 2 fader 5),VMIX.SUB#3.FADER_OUT#1(VMIX 3 fader 1),VMIX.SUB#3.FADER_OUT#2(VMIX 3 fader 2),VMIX.SUB#3.FADER_OUT#3(VMIX 3 fader 3),VMIX.SUB#3.FADER_OUT#4(VMIX 3 fader 4),VMIX.SUB#3.FADER_OUT#5(VMIX 3 fader 5),VMIX.SUB#4.FADER_OUT#1(VMIX 4 fader 1),VMIX.SUB#4.FADER_OUT#2(VMIX 4 fader 2),VMIX.SUB#4.FADER_OUT#3(VMIX 4 fader 3),VMIX.SUB#4.FADER_OUT#4(VMIX 4 fader 4),VMIX.SUB#4.FADER_OUT#5(VMIX 4 fader 5),VMIX.SUB#5.FADER_OUT#1(VMIX 5 fader 1),VMIX.SUB#5.FADER_OUT#2(VMIX 5 fader 2),VMIX.SUB#5.FADER_OUT#3(VMIX 5 fader 3),VMIX.SUB#5.FADER_OUT#4(VMIX 5 fader 4),VMIX.SUB#5.FADER_OUT#5(VMIX 5 fader 5),VMIX.SUB#6.FADER_OUT#1(VMIX 6 fader 1),VMIX.SUB#6.FADER_OUT#2(VMIX 6 fader 2),VMIX.SUB#6.FADER_OUT#3(VMIX 6 fader 3),VMIX.SUB#6.FADER_OUT#4(VMIX 6 fader 4),VMIX.SUB#6.FADER_OUT#5(VMIX 6 fader 5),VMIX.SUB#7.FADER_OUT#1(VMIX 7 fader 1),VMIX.SUB#7.FADER_OUT#2(VMIX 7 fader 2),VMIX.SUB#7.FADER_OUT#3(VMIX 7 fader 3),VMIX.SUB#7.FADER_OUT#4(VMIX 7 fader 4),VMIX.SUB#7.FADER_OUT#5(VMIX 7 fader 5),VMIX.SUB#8.FADER_OUT#1(VMIX 8 fader 1),VMIX.SUB#8.FADER_OUT#2(VMIX 8 fader 2),VMIX.SUB#8.FADER_OUT#3(VMIX 8 fader 3),VMIX.SUB#8.FADER_OUT#4(VMIX 8 fader 4),VMIX.SUB#8.FADER_OUT#5(VMIX 8 fader 5),VMIX.SUB#9.FADER_OUT#1(VMIX 9 fader 1),VMIX.SUB#9.FADER_OUT#2(VMIX 9 fader 2),VMIX.SUB#9.FADER_OUT#3(VMIX 9 fader 3),VMIX.SUB#9.FADER_OUT#4(VMIX 9 fader 4),VMIX.SUB#9.FADER_OUT#5(VMIX 9 fader 5),VMIX.SUB#10.FADER_OUT#1(VMIX 10 fader 1),VMIX.SUB#10.FADER_OUT#2(VMIX 10 fader 2),VMIX.SUB#10.FADER_OUT#3(VMIX 10 fader 3),VMIX.SUB#10.FADER_OUT#4(VMIX 10 fader 4),VMIX.SUB#10.FADER_OUT#5(VMIX 10 fader 5),VMIX.SUB#11.FADER_OUT#1(VMIX 11 fader 1),VMIX.SUB#11.FADER_OUT#2(VMIX 11 fader 2),VMIX.SUB#11.FADER_OUT#3(VMIX 11 fader 3),VMIX.SUB#11.FADER_OUT#4(VMIX 11 fader 4),VMIX.SUB#11.FADER_OUT#5(VMIX 11 fader 5),VMIX.SUB#12.FADER_OUT#1(VMIX 12 fader 1),VMIX.SUB#12.FADER_OUT#2(VMIX 12 fader 2),VMIX.SUB#12.FADER_OUT#3(VMIX 12 fader 3),VMIX.SUB#12.FADER_OUT#4(VMIX 12 fader 4),VMIX.SUB#12.FADER_OUT#5(VMIX 12 fader 5),VMIX.SUB#13.FADER_OUT#1(VMIX 13 fader 1),VMIX.SUB#13.FADER_OUT#2(VMIX 13 fader 2),VMIX.SUB#13.FADER_OUT#3(VMIX 13 fader 3),VMIX.SUB#13.FADER_OUT#4(VMIX 13 fader 4),VMIX.SUB#13.FADER_OUT#5(VMIX 13 fader 5),VMIX.SUB#14.FADER_OUT#1(VMIX 14 fader 1),VMIX.SUB#14.FADER_OUT#2(VMIX 14 fader 2),VMIX.SUB#14.FADER_OUT#3(VMIX 14 fader 3),VMIX.SUB#14.FADER_OUT#4(VMIX 14 fader 4),VMIX.SUB#14.FADER_OUT#5(VMIX 14 fader 5),VMIX.SUB#15.FADER_OUT#1(VMIX 15 fader 1),VMIX.SUB#15.FADER_OUT#2(VMIX 15 fader 2),VMIX.SUB#15.FADER_OUT#3(VMIX 15 fader 3),VMIX.SUB#15.FADER_OUT#4(VMIX 15 fader 4),VMIX.SUB#15.FADER_OUT#5(VMIX 15 fader 5),VMIX.SUB#16.FADER_OUT#1(VMIX 16 fader 1),VMIX.SUB#16.FADER_OUT#2(VMIX 16 fader 2),VMIX.SUB#16.FADER_OUT#3(VMIX 16 fader 3),VMIX.SUB#16.FADER_OUT#4(VMIX 16 fader 4),VMIX.SUB#16.FADER_OUT#5(VMIX 16 fader 5),VMODE#1(V-Mode 1),VMODE#2(V-Mode 2),VMODE#3(V-Mode 3),VMODE#4(V-Mode 4),VMODE#5(V-Mode 5),VMODE#6(V-Mode 6),VMODE#7(V-Mode 7),VMODE#8(V-Mode 8),VMODE#9(V-Mode 9),VMODE#10(V-Mode 10),VMODE#11(V-Mode 11),VMODE#12(V-Mode 12),VMODE#13(V-Mode 13),VMODE#14(V-Mode 14),VMODE#15(V-Mode 15),VMODE#16(V-Mode 16),EXTERNAL(EXT)", IsSimpleUi:=True, UiDescription:="The input type used by this vmode")>
        Public Property IN_SELECT As String
            Get
                ' Empty when the read lock is not obtained, like the other getters.
                Dim ret As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = Me.m_In_Select
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return (ret)
            End Get
            Set(ByVal value As String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_In_Select = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_In_Select As String
#End Region
        ''' <summary>
        ''' Sets every backing field to String.Empty under the write lock, so a new object reports
        ''' empty strings instead of Nothing; if the lock were not obtained, the fields would stay
        ''' Nothing.
        ''' </summary>
        Public Sub New()
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_State = String.Empty
                Me.m_Gain = String.Empty
                Me.m_TimeUp = String.Empty
                Me.m_TimeDown = String.Empty
                Me.m_In_Select = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub
        ''' <summary>
        ''' Runs the parameterless constructor first so the fields are initialised before Id is
        ''' assigned.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub
        ''' <summary>
        ''' Instance form that passes this object to the shared overload.
        ''' </summary>
        Public Function GetSeeds(vmixId As String, submixId As String) As List(Of String)
            Return [IN].GetSeeds(vmixId, submixId, Me)
        End Function
        ''' <summary>
        ''' Returns a list with exactly one request line for one input. With vmixId "V1", submixId
        ''' "SUB" + separator + "2" and Id "3", the line is the text of Operations.Get, a space,
        ''' V1.SUB(sep)2.IN(sep)3, a space, then the decorated property names joined by commas, then
        ''' CRLF.
        ''' </summary>
        Public Shared Function GetSeeds(vmixId As String, submixId As String, vmixIn As [IN]) As List(Of String)
            Dim ret As New List(Of String)
            Dim PropertyNames As List(Of String)
            Dim commaSeparatedPropertyList As String
            ' The property list and its order come from GetSapDecoratedPropertyNames, so adding or
            ' removing a SapProperty attribute changes the seed text without any edit here.
            PropertyNames = GetSapDecoratedPropertyNames(vmixIn, True)
            commaSeparatedPropertyList = String.Join(",", PropertyNames.ToArray())
            ' Only the IN segment gets the id separator here; the submix part arrives already
            ' formatted by the caller, which is SUB.GetSeeds in this file.
            ret.Add(String.Format("{0} {1}.{2}.{3}{4}{5} {6}", LwcpMessage.Operations.Get, vmixId, submixId, "IN", LwcpMessageBase.GetIdSeparator(), vmixIn.Id, commaSeparatedPropertyList) & vbCrLf)
            Return ret
        End Function
        ''' <summary>
        ''' Cleans the incoming value with CleanString, then assigns only when it differs from the
        ''' current value, using VB's string "=", which treats Nothing and "" as equal. The result
        ''' holds PropertyName exactly as passed when something changed, and is empty otherwise.
        ''' ObjectFullName is matched but ignored, and unknown names also give an empty list with no
        ''' error.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim realValue As String
            Dim modified As Boolean = False
            realValue = LwcpMessageProperty.CleanString(value)
            ' Each branch compares before assigning, so a repeated write of the same value leaves
            ' the object untouched and returns no changed name.
            If String.Equals(PropertyName, "State", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.State = realValue Then
                    Me.State = realValue
                    modified = True
                End If
            ElseIf String.Equals(PropertyName, "GAIN", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.GAIN = realValue Then
                    Me.GAIN = realValue
                    modified = True
                End If
            ElseIf String.Equals(PropertyName, "TimeUp", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.TimeUp = realValue Then
                    Me.TimeUp = realValue
                    modified = True
                End If
            ElseIf String.Equals(PropertyName, "TimeDown", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.TimeDown = realValue Then
                    Me.TimeDown = realValue
                    modified = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Name = realValue Then
                    Me.Name = realValue
                    modified = True
                End If
            ElseIf String.Equals(PropertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.IN_SELECT = realValue Then
                    Me.IN_SELECT = realValue
                    modified = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Id = realValue Then
                    Me.Id = realValue
                    modified = True
                End If
            End If
            ' Callers can use an empty result to mean "nothing to report", whether the name was
            ' unknown, ignored or unchanged.
            Dim ret As New List(Of String)
            If modified Then ret.Add(PropertyName)
            Return ret
        End Function
        ''' <summary>
        ''' Matches the name case-insensitively and returns the member's value as Object. For this
        ''' class, "ObjectChildren" always yields a fresh empty list.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim ret As Object = Nothing
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "State", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.State
            ElseIf String.Equals(propertyName, "GAIN", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.GAIN
            ElseIf String.Equals(propertyName, "TimeUp", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.TimeUp
            ElseIf String.Equals(propertyName, "TimeDown", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.TimeDown
            ElseIf String.Equals(propertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.IN_SELECT
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectProperties
            End If
            ' Also reached when a matched member itself returns Nothing, for example a Name never
            ' set, so the base class is asked too in that case.
            If ret Is Nothing Then
                'not found, go up the food chain
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return (ret)
        End Function
    End Class
    ''' <summary>
    ''' Middle level, with one setting of its own (Master_Gain) and a children list declared to hold
    ''' IN objects.
    ''' </summary>
    <SapObject()> Public Class [SUB]
        Inherits StaticObject
        Private Shared sm_Logger As NLog.Logger = LogManager.GetLogger(GetType([SUB]).FullName)
#Region "Getters / Setters"
        ''' <summary>
        ''' Returns the inherited cm_ObjectChildren field rather than a new list, so children added
        ''' through it are seen again by later calls, including GetSeeds.
        ''' </summary>
        <SapSubObjectList(GetType([IN]))>
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                Return cm_ObjectChildren
            End Get
        End Property
        ''' <summary>
        ''' Same numeric usage and string storage as IN.GAIN, applied to this submix's master level.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SapPropertyAttribute.SyntaxTypes.NUM, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="-100.0,10.0,.1", IsSimpleUi:=True, UiDescription:="The gain of the vmix master fader")>
        Public Property Master_Gain As String
            Get
                ' Empty string when the read lock is not obtained.
                Dim ret As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = Me.m_MASTER_GAIN
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return (ret)
            End Get
            Set(ByVal value As String)
                ' Without the write lock, the new master gain is dropped silently.
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_MASTER_GAIN = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_MASTER_GAIN As String
#End Region
        ''' <summary>
        ''' Only one backing field at this level; it is set to empty so a new object reads as ""
        ''' rather than Nothing.
        ''' </summary>
        Public Sub New()
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_MASTER_GAIN = String.Empty
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub
        ''' <summary>
        ''' Chains to the parameterless constructor before setting Id, as the other classes do.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub
        ''' <summary>
        ''' Instance form that passes this submix to the shared overload.
        ''' </summary>
        Public Function GetSeeds(vmixId As String) As List(Of String)
            Return [SUB].GetSeeds(vmixId, Me)
        End Function
        ''' <summary>
        ''' Returns one line per IN child followed by one line for this submix. A submix with Id "2"
        ''' and two inputs yields three lines: the two IN lines, each with target
        ''' vmixId.SUB(sep)2.IN(sep)id, then the SUB line with target vmixId.SUB(sep)2.
        ''' </summary>
        Public Shared Function GetSeeds(vmixId As String, submixer As [SUB]) As List(Of String)
            Dim ret As New List(Of String)
            Dim PropertyNames As List(Of String)
            Dim commaSeparatedPropertyList As String
            Dim SubMixerId As String

            ' Builds "SUB", the separator and this Id once, so every child line and the submix's
            ' own line share the same prefix.
            SubMixerId = String.Format("{0}{1}{2}", "SUB", LwcpMessageBase.GetIdSeparator(), submixer.Id)
            ' The typed loop variable converts each child to IN, so every entry in ObjectChildren
            ' must be an IN for this loop to run through; the seed order follows the list order.
            For Each vmixcontain As [IN] In submixer.ObjectChildren
                For Each seed As String In vmixcontain.GetSeeds(vmixId, SubMixerId)
                    ret.Add(seed)
                Next
            Next
            ' The submix's own request is built after its children, so it is always the last entry
            ' of the result.
            PropertyNames = GetSapDecoratedPropertyNames(submixer, True)
            commaSeparatedPropertyList = String.Join(",", PropertyNames.ToArray())
            ' Unlike the IN line, no further segment follows SubMixerId; the property list is
            ' separated from the target by a single space.
            ret.Add(String.Format("{0} {1}.{2} {3}", LwcpMessage.Operations.Get, vmixId, SubMixerId, commaSeparatedPropertyList) & vbCrLf)
            Return ret
        End Function
        ''' <summary>
        ''' Handles Master_Gain, ObjectName and ObjectId the same way as IN does: clean, compare,
        ''' assign on change, and report the name. ObjectFullName is matched but ignored, and any
        ''' other name returns an empty list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim realValue As String
            Dim modified As Boolean = False
            realValue = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Master_Gain = realValue Then
                    Me.Master_Gain = realValue
                    modified = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Name = realValue Then
                    Me.Name = realValue
                    modified = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Id = realValue Then
                    Me.Id = realValue
                    modified = True
                End If
            End If
            Dim ret As New List(Of String)
            If modified Then ret.Add(PropertyName)
            Return ret
        End Function
        ''' <summary>
        ''' Resolves this level's names first; here "ObjectChildren" returns the persistent child
        ''' list rather than a new one.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim ret As Object = Nothing
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Master_Gain
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectProperties
            End If
            ' Unmatched names, and matched members that return Nothing, are passed on to the base
            ' implementation.
            If ret Is Nothing Then
                'not found, go up the food chain
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return (ret)
        End Function
    End Class
    ''' <summary>
    ''' Top level, with no settings of its own beyond the inherited name and id, and a child list
    ''' declared to hold SUB objects. It has no GetSeeds here, so seeds for its tree come from
    ''' SUB.GetSeeds, which is given the vmix id as text.
    ''' </summary>
    <SapObject()> Public Class VMIX
        Inherits StaticObject
        Private Shared sm_Logger As NLog.Logger = LogManager.GetLogger(GetType(VMIX).FullName)
#Region "Getters / Setters"
        <SapSubObjectList(GetType([SUB]))>
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                ' Returns the inherited list field, so SUB children added through it stay attached
                ' to this object.
                Return cm_ObjectChildren
            End Get
        End Property
#End Region
        ''' <summary>
        ''' Empty because this class declares no backing fields of its own to initialise.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Chains to the parameterless constructor, then sets Id.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub
        ''' <summary>
        ''' Only ObjectName and ObjectId can change here; ObjectFullName is accepted and ignored.
        ''' Any other name, including the settings handled by SUB or IN, returns an empty list
        ''' instead of being passed to children.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim realValue As String
            Dim modified As Boolean = False
            ' The value is cleaned before the comparison, so the change check runs on the cleaned
            ' text rather than on the raw input.
            realValue = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Name = realValue Then
                    Me.Name = realValue
                    modified = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Id = realValue Then
                    Me.Id = realValue
                    modified = True
                End If
            End If
            Dim ret As New List(Of String)
            If modified Then ret.Add(PropertyName)
            Return ret
        End Function
        ''' <summary>
        ''' Covers only the generic object names at this level; every other name goes to the base
        ''' class through the fallback below.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim ret As Object = Nothing
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectProperties
            End If
            ' Reached for any unmatched name or a matched member that returned Nothing, handing
            ' the lookup to the base implementation.
            If ret Is Nothing Then
                'not found, go up the food chain
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return (ret)
        End Function
    End Class
End Namespace
