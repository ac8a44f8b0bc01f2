' Wraps one reflected property of a SAP object together with its SapPropertyAttribute, and
' converts the property's value to and from its wire text. The constructor reads the attribute
' once; the attribute-backed properties and GetFormatInfo then read that cached attribute.
' GetValue and SetValue instead go through the wrapped IPropertyInfoExtended on the instance they
' are given. GetValue turns the current value into text by its runtime type and uses EscapeValue
' for strings and byte arrays. SetValue passes incoming text through UnescapeValue before
' converting it to the current value's type.
Imports SeltaVo.Pathfinder.Lwcp
Imports System.Text

Namespace Sap2

    <DebuggerDisplay("{Name}")> _
    Public Class SapPropertyInfo

        ''' <summary>
        ''' Set once in the constructor; GetValue and SetValue read and write the instance through
        ''' it.
        ''' </summary>
        Private m_PropertyInfo As IPropertyInfoExtended
        Private m_IsSapProperty As Boolean
        ''' <summary>
        ''' Assigned only when the property carries SapPropertyAttribute and otherwise left Nothing.
        ''' CanRead, CanWrite, Alias, the other attribute-backed properties and GetFormatInfo
        ''' therefore need IsSapProperty to be True.
        ''' </summary>
        Private m_SapPropertyAttribute As SapPropertyAttribute
        Private m_Name As String

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapPropertyInfo).Name)


        Public ReadOnly Property ClrPropertyInfo As IPropertyInfoExtended
            Get
                Return m_PropertyInfo
            End Get
        End Property

        Public ReadOnly Property IsSapProperty As Boolean
            Get
                Return m_IsSapProperty
            End Get
        End Property
        Public ReadOnly Property CanRead() As Boolean
            Get
                ' RO and RW both count as readable, and WO does not; CanWrite below mirrors this
                ' with WO and RW.
                Return m_SapPropertyAttribute.ReadWriteAbility = SapPropertyAttribute.ReadWriteAbilitys.RO OrElse m_SapPropertyAttribute.ReadWriteAbility = SapPropertyAttribute.ReadWriteAbilitys.RW
            End Get
        End Property
        Public ReadOnly Property CanWrite() As Boolean
            Get
                Return m_SapPropertyAttribute.ReadWriteAbility = SapPropertyAttribute.ReadWriteAbilitys.WO OrElse m_SapPropertyAttribute.ReadWriteAbility = SapPropertyAttribute.ReadWriteAbilitys.RW
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property
        Public ReadOnly Property [Alias]() As String
            Get
                Return m_SapPropertyAttribute.Alias
            End Get
        End Property

        Public ReadOnly Property SyntaxType() As SapPropertyAttribute.SyntaxTypes
            Get
                Return m_SapPropertyAttribute.SyntaxType
            End Get
        End Property

        Public ReadOnly Property SyntaxUsage() As String
            Get
                Return m_SapPropertyAttribute.SyntaxUsage
            End Get
        End Property

        Public ReadOnly Property DirectSubscriptionOnly() As Boolean
            Get
                Return m_SapPropertyAttribute.DirectSubscriptionOnly
            End Get
        End Property

        Public ReadOnly Property IsStable() As Boolean
            Get
                Return m_SapPropertyAttribute.IsStable
            End Get
        End Property

        Sub New(ByVal propertyInfo As IPropertyInfoExtended)
            m_PropertyInfo = propertyInfo

            ' Inherited attributes are not considered (inherit is False), both in this check and
            ' when the instance is fetched below.
            m_IsSapProperty = m_PropertyInfo.Info.IsDefined(GetType(SapPropertyAttribute), False)

            If m_IsSapProperty Then
                m_SapPropertyAttribute = CType(m_PropertyInfo.Info.GetCustomAttributes(GetType(SapPropertyAttribute), False)(0), SapPropertyAttribute)
            End If

            ' A non-empty Alias wins and otherwise the CLR name is used; for example, a property
            ' Level with Alias "lvl" is named "lvl", and without the attribute it is named
            ' "Level".
            m_Name = If(m_SapPropertyAttribute Is Nothing OrElse String.IsNullOrEmpty(m_SapPropertyAttribute.Alias), m_PropertyInfo.Name, m_SapPropertyAttribute.Alias)
        End Sub

        Public Sub SetValue(clientSettings As SapProtocolSettings, sapObject As Object, propertyValue As String)
            SetValue(Me, clientSettings, sapObject, propertyValue)
        End Sub

        Public Function GetValue(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object) As String
            Return GetValue(Me, clientSettings, sapObject)
        End Function

        Public Function GetFormatInfo(ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object) As String
            Return GetFormatInfo(Me, clientSettings, sapObject)
        End Function

        Private Shared Sub SetValue(ByVal info As SapPropertyInfo, ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object, ByVal propertyValue As String)
            If sapObject Is Nothing Then Throw New ArgumentNullException("sapObject")
            If info Is Nothing Then Throw New ArgumentNullException("info")
            If info.m_PropertyInfo Is Nothing Then Throw New InvalidOperationException("PropertyInfo is Nothing")
            ' Writability is checked on the CLR property itself, not on the attribute's
            ' ReadWriteAbility.
            If Not info.m_PropertyInfo.Info.CanWrite Then Throw New InvalidOperationException("PropertyInfo is read only")


            ' The target type is the runtime type of the current value, not the declared property
            ' type. A property that currently holds Nothing therefore cannot be set and throws
            ' here.
            Dim CurrentValue As Object = info.m_PropertyInfo.GetValue(sapObject)
            If CurrentValue Is Nothing Then Throw New InvalidOperationException("PropertyValue is Nothing")
            Dim PropertyType As System.Type = CurrentValue.GetType()

            ' Escapes are removed before conversion; for example, the wire text "a\"b" becomes
            ' a"b.
            Dim value As String = UnescapeValue(propertyValue)
            Dim o = LwcpMessageProperty.ConvertStringToObject(value, PropertyType)
            ' When ConvertStringToObject yields Nothing, the unescaped text itself is assigned as
            ' a String.
            If o IsNot Nothing Then
                info.m_PropertyInfo.SetValue(sapObject, o)
            Else
                Try
                    CurrentValue = value
                    info.m_PropertyInfo.SetValue(sapObject, CurrentValue)
                Catch ex As Exception

                End Try
            End If
        End Sub

        ''' <summary>
        ''' Get the value of a object instance's property and create an appropriate string for it.
        ''' </summary>
        Private Shared Function GetValue(ByVal info As SapPropertyInfo, ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object) As String
            Dim value As String = Nothing

            If sapObject Is Nothing Then Throw New ArgumentNullException("sapObject")
            If info Is Nothing Then Throw New ArgumentNullException("info")
            If info.m_PropertyInfo Is Nothing Then Throw New InvalidOperationException("PropertyInfo is Nothing")

            Dim PropertyValue As Object = info.m_PropertyInfo.GetValue(sapObject)
            ' A Nothing value becomes an empty string without the surrounding quotes the other
            ' types get.
            If PropertyValue Is Nothing Then
                value = String.Empty
            Else
                Dim PropertyType As System.Type = PropertyValue.GetType()

                If PropertyType IsNot Nothing Then
                    ' Dispatch is by the runtime type's full name. Strings and byte arrays go
                    ' through EscapeValue, and Boolean and Int32 are written bare. PathIO, Uri and
                    ' every other type are wrapped by Surround with the quote character straight
                    ' from ToString, with no escaping.
                    Select Case PropertyType.FullName
                        Case GetType(String).FullName
                            value = CType(PropertyValue, String)
                            value = EscapeValue(value)
                        Case GetType(Boolean).FullName
                            value = PropertyValue.ToString()
                        Case GetType(Int32).FullName
                            value = CType(PropertyValue, Int32).ToString()
                        Case GetType(Byte()).FullName
                            Dim SB As New StringBuilder()
                            Dim Bytes() As Byte = CType(PropertyValue, Byte())
                            If Bytes.Count() > 0 Then
                                SB.Append("[")
                                For Each b As Byte In Bytes
                                    ' Each byte is written in base 2 without leading zeros, and
                                    ' zero bytes are skipped. For {5, 0, 3} this builds "[", then
                                    ' "[101],", then "[11],". The trailing comma is then removed
                                    ' and "]" closes the list, giving [[101],[11]].
                                    Dim nBit As String = Convert.ToString(b, 2)
                                    If nBit <> "0" Then
                                        SB.Append("[")
                                        SB.Append(nBit)
                                        SB.Append("],")
                                    End If
                                Next
                                ' This removes the final comma. If every byte is zero, only the
                                ' opening "[" exists, so it is removed instead, and the length
                                ' check below leaves the result empty.
                                SB.Remove(SB.Length - 1, 1)

                                If SB.Length > 1 Then
                                    SB.Append("]")
                                End If
                            End If
                            value = SB.ToString()
                            value = EscapeValue(value)
                        Case GetType(PathIO).FullName
                            value = PropertyValue.ToString().Surround(ControlChars.Quote)
                        Case GetType(Uri).FullName
                            value = PropertyValue.ToString().Surround(ControlChars.Quote)
                        Case Else
                            sm_Logger.Log(NLog.LogLevel.Trace, "Getting Sap2 Property Value of Type: {0}", PropertyType.FullName)
                            value = PropertyValue.ToString().Surround(ControlChars.Quote)

                    End Select
                End If
            End If

            Return value
        End Function

        Private Shared Function GetFormatInfo(ByVal info As SapPropertyInfo, ByVal clientSettings As SapProtocolSettings, ByVal sapObject As Object) As String
            Dim SB As New StringBuilder()

            With SB
                ' The brackets hold a comma-separated list whose first entry, ReadWrite, is always
                ' present; each other entry appears only when set. For example, RW with no syntax
                ' type, IsStable set and alias "lvl" gives
                ' [ReadWrite=RW,IsStable=True,Alias="lvl"].
                .Append("[")

                .AppendFormat("ReadWrite={0}", info.m_SapPropertyAttribute.ReadWriteAbility)

                If SapPropertyAttribute.SyntaxTypes.None <> info.m_SapPropertyAttribute.SyntaxType Then
                    .Append(",")
                    .AppendFormat("SyntaxType={0}", info.m_SapPropertyAttribute.SyntaxType)
                End If

                If info.m_SapPropertyAttribute.IsStable Then
                    .Append(",")
                    .AppendFormat("IsStable={0}", info.m_SapPropertyAttribute.IsStable)
                End If

                If info.m_SapPropertyAttribute.DirectSubscriptionOnly Then
                    .Append(",")
                    .AppendFormat("DirectSubOnly={0}", info.m_SapPropertyAttribute.DirectSubscriptionOnly)
                End If

                If Not StringExtensions.IsNullOrEmpty(info.m_SapPropertyAttribute.Alias) Then
                    .Append(",")
                    .AppendFormat("Alias=""{0}""", info.m_SapPropertyAttribute.Alias)
                End If

                If Not StringExtensions.IsNullOrEmpty(info.m_SapPropertyAttribute.SyntaxUsage) Then
                    .Append(",")
                    .AppendFormat("SyntaxUsage=""{0}""", info.m_SapPropertyAttribute.SyntaxUsage)
                End If

                .Append("]")
            End With

            Return SB.ToString()
        End Function

        ''' <summary>
        ''' Reverses EscapeValue's backslash form: \\ yields \, \" yields ", a bare quote is
        ''' dropped, and a backslash before any other character is kept. For example, "a\"b\\c\d"
        ''' becomes a"b\c\d, and a lone trailing backslash is dropped.
        ''' </summary>
        Public Shared Function UnescapeValue(value As String) As String
            Dim ValueStringUnescaped As String = String.Empty
            Dim PrevCharIsBackSlash As Boolean
            Dim FilteredCharAppendNeeded As Boolean

            ' The value must not be Nothing, because For Each walks its characters.
            For Each c As Char In value
                FilteredCharAppendNeeded = False

                'When encountering a backslash and no previous backslash.
                If "\"c = c Then
                    If PrevCharIsBackSlash Then
                        'When encountering a backslash and the previous character is a backslash
                        FilteredCharAppendNeeded = True
                        ' Clearing the flag makes four backslashes decode to two. Without it, the
                        ' third backslash would be read as an escaped character and the result
                        ' would have three.
                        PrevCharIsBackSlash = False
                    Else
                        'Detect if current Character is a backslash.
                        PrevCharIsBackSlash = True
                    End If

                    'When a quote is encountered.
                ElseIf ControlChars.Quote = c Then
                    If PrevCharIsBackSlash Then
                        'When a quote is encountered and the previous character is a backslash.
                        FilteredCharAppendNeeded = True
                    End If

                    PrevCharIsBackSlash = False

                    'When a character that requires no filtering is encountered.
                Else
                    If PrevCharIsBackSlash Then ValueStringUnescaped &= "\"c
                    PrevCharIsBackSlash = False
                    FilteredCharAppendNeeded = True
                End If

                If FilteredCharAppendNeeded Then
                    ValueStringUnescaped &= c
                End If
            Next

            Return ValueStringUnescaped
        End Function

        ''' <summary>
        ''' Text containing CR or LF is wrapped in the LWCP encapsulation markers unchanged, with no
        ''' backslash escaping. Otherwise each \ and " gets a leading backslash and the result is
        ''' wrapped by Surround with the quote character, so a"b becomes "a\"b".
        ''' </summary>
        Public Shared Function EscapeValue(value As String) As String
            Dim ValueStringEscaped As String

            If value.Contains(ControlChars.Cr) OrElse value.Contains(ControlChars.Lf) Then
                'The string contains carriage returns or line feeds, the we will place it in encapsulation characters.
                ValueStringEscaped = String.Format("{0}{1}{2}", LwcpMessageProperty.BeginEncap, value, LwcpMessageProperty.EndEncap)
            Else
                'Still escaping process the string with backslashes before enclosing in quotes.
                If value.Contains(ControlChars.Quote) OrElse value.Contains("\"c) Then
                    ValueStringEscaped = String.Empty

                    Dim EscapeCharNeeded As Boolean

                    For Each c As Char In value
                        EscapeCharNeeded = ("\"c = c OrElse ControlChars.Quote = c)

                        If EscapeCharNeeded Then ValueStringEscaped &= "\"

                        ValueStringEscaped &= c
                    Next

                    ValueStringEscaped = ValueStringEscaped.Surround(ControlChars.Quote)
                Else
                    ValueStringEscaped = value.Surround(ControlChars.Quote)
                End If
            End If

            Return ValueStringEscaped
        End Function

    End Class

End Namespace
