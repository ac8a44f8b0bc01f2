' Represents one V-Mode object that holds two text settings, an audio mode and an input selection,
' and exchanges them with the LWCP message layer by property name. Each setting has a private
' field that is read and written only under the inherited m_ThreadLocker, taking a read lock for
' gets and a write lock for sets. GetSeeds builds the single Get request that asks for all of this
' object's decorated properties. SetPropertyValueByName writes cleaned incoming values and reports
' which names changed. GetPropertyValueByName reads values back, and any name it does not resolve
' goes to StaticObject.
Imports SeltaVo.Pathfinder.Sap2
Imports NLog
Namespace Lwcp.DataRoot.Generic.Engine
    <SapObject()> _
    Public Class VMODE
        Inherits StaticObject

        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(VMODE).FullName)

#Region "Properties"

        ''' <summary>
        ''' Builds a new, empty list on every read, so this object never reports children and
        ''' anything added to the returned list is not kept.
        ''' </summary>
        Public Overrides ReadOnly Property ObjectChildren As SapObjectList(Of ILwcpObject)
            Get
                Return New SapObjectList(Of ILwcpObject)
            End Get
        End Property

#Region " Property - AUDIO_MODE "
        ''' <summary>
        ''' Backing field for AUDIO_MODE; read or write it only while holding m_ThreadLocker, as the
        ''' accessor below does.
        ''' </summary>
        Private m_Audio_Mode As String
        ''' <summary>
        ''' Marked read-only with OPT syntax; SyntaxUsage lists the allowed values after "Single:",
        ''' with the display label for each value in parentheses.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.None, False, False, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:PASS_LR(PASS_LR),PASS_8CH(PASS_8CH),UPMIX_L(UPMIX_L),UPMIX_R(UPMIX_R),UPMIX_sumLR3(UPMIX_sumLR3),UPMIX_LRto51(UPMIX_LRto51),DOWNMIX_51toLR(DOWNMIX_51toLR),SPLIT_sumLR3toL(SPLIT_sumLR3toL),SPLIT_sumLR3toR(SPLIT_sumLR3toR),SPLIT_sumLR6toL(SPLIT_sumLR6toL),SPLIT_sumLR6toR(SPLIT_sumLR6toR),COMB_LL(COMB_LL),COMB_LR(COMB_LR),COMB_RL(COMB_RL),COMB_RR(COMB_RR),COMB_LR51(COMB_LR51),COMB_51LR(COMB_51LR)", IsSimpleUi:=True, UiDescription:="The audio mode used by this vmode")> _
        Public Property AUDIO_MODE As String
            Get
                ' If the read lock is not obtained, the getter returns this empty string instead
                ' of the stored value.
                Dim l_AUDIO_MODE As String = String.Empty

                ' A timeout of -1 asks for an unbounded wait, so the getter blocks until it gets
                ' the lock; the lock is released right after the copy so the return happens
                ' outside it.
                If m_ThreadLocker.TryEnterReadLock(-1) = True Then
                    l_AUDIO_MODE = Me.m_Audio_Mode
                    m_ThreadLocker.ExitReadLock()
                End If

                Return l_AUDIO_MODE

            End Get
            Set(value As String)
                ' If the write lock is not obtained, the new value is dropped without any error.
                If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                    Me.m_Audio_Mode = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
#End Region

#Region " Property - IN_SELECT "
        Private m_In_Select As String
        ''' <summary>
        ''' Unlike AUDIO_MODE this one is marked RW; the choices cover program buses, aux sends,
        ''' VMIX subs and faders, the other V-Modes and EXTERNAL, each with its display label.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:PGM1(PGM1),PGM1PROC(PGM1 PROC),PGM2(PGM2),PGM3(PGM3),PGM4(PGM4),RECORD(RECORD),PHONE(PHONE),AUXA(AUX SEND A),AUXB(AUX SEND B),AUXC(AUX SEND C),AUXD(AUX SEND D),VMIX_MAIN(VMIX_MAIN),VMIX_SUB01(VMIX 1 Sub),VMIX_SUB02(VMIX 2 Sub),VMIX_SUB03(VMIX 3 Sub),VMIX_SUB04(VMIX 4 Sub),VMIX_SUB05(VMIX 5 Sub),VMIX_SUB06(VMIX 6 Sub),VMIX_SUB07(VMIX 7 Sub),VMIX_SUB08(VMIX 8 Sub),VMIX_SUB09(VMIX 9 Sub),VMIX_SUB10(VMIX 10 Sub),VMIX_SUB11(VMIX 11 Sub),VMIX_SUB12(VMIX 12 Sub),VMIX_SUB13(VMIX 13 Sub),VMIX_SUB14(VMIX 14 Sub),VMIX_SUB15(VMIX 15 Sub),VMIX_SUB16(VMIX 16 Sub),VMIX.SUB#1.FADER_OUT#1(VMIX 1 fader 1),VMIX.SUB#1.FADER_OUT#2(VMIX 1 fader 2),VMIX.SUB#1.FADER_OUT#3(VMIX 1 fader 3),VMIX.SUB#1.FADER_OUT#4(VMIX 1 fader 4),VMIX.SUB#1.FADER_OUT#5(VMIX 1 fader 5),VMIX.SUB#2.FADER_OUT#1(VMIX 2 fader 1),VMIX.SUB#2.FADER_OUT#2(VMIX 2 fader 2),VMIX.SUB#2.FADER_OUT#3(VMIX 2 fader 3),VMIX.SUB#2.FADER_OUT#4(VMIX 2 fader 4),VMIX.SUB#2.FADER_OUT#5(VMIX 2 fader 5),VMIX.SUB#3.FADER_OUT#1(VMIX 3 fader 1),VMIX.SUB#3.FADER_OUT#2(VMIX 3 fader 2),VMIX.SUB#3.FADER_OUT#3(VMIX 3 fader 3),VMIX.SUB#3.FADER_OUT#4(VMIX 3 fader 4),VMIX.SUB#3.FADER_OUT#5(VMIX 3 fader 5),VMIX.SUB#4.FADER_OUT#1(VMIX 4 fader 1),VMIX.SUB#4.FADER_OUT#2(VMIX 4 fader 2),VMIX.SUB#4.FADER_OUT#3(VMIX 4 fader 3),VMIX.SUB#4.FADER_OUT#4(VMIX 4 fader 4),VMIX.SUB#4.FADER_OUT#5(VMIX 4 fader 5),VMIX.SUB#5.FADER_OUT#1(VMIX 5 fader 1),VMIX.SUB#5.FADER_OUT#2(VMIX 5 fader 2),VMIX.SUB#5.FADER_OUT#3(VMIX 5 fader 3),VMIX.SUB#5.FADER_OUT#4(VMIX 5 fader 4),VMIX.SUB#5.FADER_OUT#5(VMIX 5 fader 5),VMIX.SUB#6.FADER_OUT#1(VMIX 6 fader 1),VMIX.SUB#6.FADER_OUT#2(VMIX 6 fader 2),VMIX.SUB#6.FADER_OUT#3(VMIX 6 fader 3),VMIX.SUB#6.FADER_OUT#4(VMIX 6 fader 4),VMIX.SUB#6.FADER_OUT#5(VMIX 6 fader 5),VMIX.SUB#7.FADER_OUT#1(VMIX 7 fader 1),VMIX.SUB#7.FADER_OUT#2(VMIX 7 fader 2),VMIX.SUB#7.FADER_OUT#3(VMIX 7 fader 3),VMIX.SUB#7.FADER_OUT#4(VMIX 7 fader 4),VMIX.SUB#7.FADER_OUT#5(VMIX 7 fader 5),VMIX.SUB#8.FADER_OUT#1(VMIX 8 fader 1),VMIX.SUB#8.FADER_OUT#2(VMIX 8 fader 2),VMIX.SUB#8.FADER_OUT#3(VMIX 8 fader 3),VMIX.SUB#8.FADER_OUT#4(VMIX 8 fader 4),VMIX.SUB#8.FADER_OUT#5(VMIX 8 fader 5),VMIX.SUB#9.FADER_OUT#1(VMIX 9 fader 1),VMIX.SUB#9.FADER_OUT#2(VMIX 9 fader 2),VMIX.SUB#9.FADER_OUT#3(VMIX 9 fader 3),VMIX.SUB#9.FADER_OUT#4(VMIX 9 fader 4),VMIX.SUB#9.FADER_OUT#5(VMIX 9 fader 5),VMIX.SUB#10.FADER_OUT#1(VMIX 10 fader 1),VMIX.SUB#10.FADER_OUT#2(VMIX 10 fader 2),VMIX.SUB#10.FADER_OUT#3(VMIX 10 fader 3),VMIX.SUB#10.FADER_OUT#4(VMIX 10 fader 4),VMIX.SUB#10.FADER_OUT#5(VMIX 10 fader 5),VMIX.SUB#11.FADER_OUT#1(VMIX 11 fader 1),VMIX.SUB#11.FADER_OUT#2(VMIX 11 fader 2),VMIX.SUB#11.FADER_OUT#3(VMIX 11 fader 3),VMIX.SUB#11.FADER_OUT#4(VMIX 11 fader 4),VMIX.SUB#11.FADER_OUT#5(VMIX 11 fader 5),VMIX.SUB#12.FADER_OUT#1(VMIX 12 fader 1),VMIX.SUB#12.FADER_OUT#2(VMIX 12 fader 2),VMIX.SUB#12.FADER_OUT#3(VMIX 12 fader 3),VMIX.SUB#12.FADER_OUT#4(VMIX 12 fader 4),VMIX.SUB#12.FADER_OUT#5(VMIX 12 fader 5),VMIX.SUB#13.FADER_OUT#1(VMIX 13 fader 1),VMIX.SUB#13.FADER_OUT#2(VMIX 13 fader 2),VMIX.SUB#13.FADER_OUT#3(VMIX 13 fader 3),VMIX.SUB#13.FADER_OUT#4(VMIX 13 fader 4),VMIX.SUB#13.FADER_OUT#5(VMIX 13 fader 5),VMIX.SUB#14.FADER_OUT#1(VMIX 14 fader 1),VMIX.SUB#14.FADER_OUT#2(VMIX 14 fader 2),VMIX.SUB#14.FADER_OUT#3(VMIX 14 fader 3),VMIX.SUB#14.FADER_OUT#4(VMIX 14 fader 4),VMIX.SUB#14.FADER_OUT#5(VMIX 14 fader 5),VMIX.SUB#15.FADER_OUT#1(VMIX 15 fader 1),VMIX.SUB#15.FADER_OUT#2(VMIX 15 fader 2),VMIX.SUB#15.FADER_OUT#3(VMIX 15 fader 3),VMIX.SUB#15.FADER_OUT#4(VMIX 15 fader 4),VMIX.SUB#15.FADER_OUT#5(VMIX 15 fader 5),VMIX.SUB#16.FADER_OUT#1(VMIX 16 fader 1),VMIX.SUB#16.FADER_OUT#2(VMIX 16 fader 2),VMIX.SUB#16.FADER_OUT#3(VMIX 16 fader 3),VMIX.SUB#16.FADER_OUT#4(VMIX 16 fader 4),VMIX.SUB#16.FADER_OUT#5(VMIX 16 fader 5),VMODE#1(V-Mode 1),VMODE#2(V-Mode 2),VMODE#3(V-Mode 3),VMODE#4(V-Mode 4),VMODE#5(V-Mode 5),VMODE#6(V-Mode 6),VMODE#7(V-Mode 7),VMODE#8(V-Mode 8),VMODE#9(V-Mode 9),VMODE#10(V-Mode 10),VMODE#11(V-Mode 11),VMODE#12(V-Mode 12),VMODE#13(V-Mode 13),VMODE#14(V-Mode 14),VMODE#15(V-Mode 15),VMODE#16(V-Mode 16),EXTERNAL(EXT)", IsSimpleUi:=True, UiDescription:="The input type used by this vmode")> _
        Public Property IN_SELECT As String
            Get
                Dim l_Value As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) = True Then
                    l_Value = Me.m_In_Select
                    m_ThreadLocker.ExitReadLock()
                End If

                Return l_Value

            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                    Me.m_In_Select = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
#End Region

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()

            ' Sets both fields to String.Empty under the write lock, so a new object reads ""
            ' instead of Nothing before any value arrives.
            If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                m_Audio_Mode = String.Empty
                m_In_Select = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <param name="identifier">
        ''' Unique object identifier.
        ''' </param>
        Public Sub New(identifier As String)
            ' Runs the parameterless constructor first, so the fields are initialized before Id is
            ' set.
            Me.New()

            Me.Id = identifier
        End Sub

#End Region

#Region "GetSeeds"

        ''' <summary>
        ''' Instance shortcut that passes this object to the shared overload.
        ''' </summary>
        Public Function GetSeeds() As List(Of String)
            Return GetSeeds(Me)
        End Function

        Public Shared Function GetSeeds(vmodeChannel As VMODE) As List(Of String)

            Dim id As String
            Dim propNames As List(Of String)
            Dim l_Seeds As New List(Of String)
            Dim propList As String

            ' The addressed id is the runtime type name, the LWCP id separator and Id; with Id "3"
            ' it is "VMODE", the separator, then "3".
            id = String.Format("{0}{1}{2}", vmodeChannel.GetType.Name, LwcpMessage.GetIdSeparator(), vmodeChannel.Id)

            ' The comma-joined names of all SapProperty-decorated properties become the list of
            ' properties the request asks for.
            propNames = StaticObject.GetSapDecoratedPropertyNames(vmodeChannel, True)
            propList = String.Join(",", propNames.ToArray)
            ' Produces exactly one CRLF-terminated line of the form "<Get> <id>
            ' <prop1,prop2,...>".
            l_Seeds.Add(String.Format("{0} {1} {2}", LwcpMessage.Operations.Get, id, propList) & ControlChars.CrLf)

            Return l_Seeds

        End Function

#End Region

#Region "Get/Set Property Value By Name"

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)

            Dim l_Changed As Boolean = False
            ' The incoming value goes through LwcpMessageProperty.CleanString before it is
            ' compared or stored, so stored values are the cleaned form.
            Dim l_CleanValue = LwcpMessageProperty.CleanString(value)
            Dim l_PropertyName As String = PropertyName

            If String.Equals(l_PropertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase) Then
                ' Writes and flags a change only when the value differs, so sending the same value
                ' again reports nothing. This path writes AUDIO_MODE even though its attribute
                ' marks it RO.
                If Me.AUDIO_MODE <> l_CleanValue Then
                    Me.AUDIO_MODE = l_CleanValue
                    l_Changed = True
                End If

            ElseIf String.Equals(l_PropertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase) Then
                If Me.IN_SELECT <> l_CleanValue Then
                    Me.IN_SELECT = l_CleanValue
                    l_Changed = True
                End If

            ElseIf String.Equals(l_PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(l_PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectFullName is matched above but has no action, so that name and any
                ' unmatched name leave l_Changed False.
                If Me.Name <> l_CleanValue Then
                    Me.Name = l_CleanValue
                    l_Changed = True
                End If

            ElseIf String.Equals(l_PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Me.Id <> l_CleanValue Then
                    Me.Id = l_CleanValue
                    l_Changed = True
                End If

            End If

            ' An empty list means nothing changed; otherwise the one-item list holds the name
            ' exactly as the caller spelled it, not normalized.
            If Not l_Changed Then
                Return New List(Of String)
            Else
                Return New List(Of String) From {PropertyName}
            End If

        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim retVal As Object = Nothing

            ' Select Case True runs the first Case whose comparison is True; all comparisons
            ' ignore case.
            Select Case True

                Case String.Equals(propertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.AUDIO_MODE

                Case String.Equals(propertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.IN_SELECT

                Case String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.FullName

                Case String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.Name

                Case String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.Id

                Case String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.Children

                Case String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.Properties

                Case String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.ObjectProperties

            End Select

            ' Anything still Nothing goes to the base lookup, including names not listed here such
            ' as ObjectChildren. The two settings start as "" and therefore do not fall through.
            If retVal Is Nothing Then
                retVal = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return retVal

        End Function

#End Region

    End Class
End Namespace
