' Holds one indexed input element as five string values guarded by m_ThreadLocker, and maps those
' values between attribute names and property names. The shared constructor fills a
' case-insensitive attribute-to-property table and builds the reverse table from it; the
' overridden lookup properties hand both tables to the base class. Writes by name go through
' SetPropertyValueByName, which cleans the value, stores it only when it differs and reports the
' changed name, passing anything it did not change on to the base. Reads by name go through
' GetPropertyValueByName with the same fallback, and ToString hands the AttributeNames type to the
' base formatter.
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Sap2.SapPropertyAttribute

Namespace Lwrp.Elements
    Public Class Inp
        Inherits LwrpIndexedElement

        ''' <summary>
        ''' Shared variable initializers run before this body, so sm_AttributeToPropertyNameLookup
        ''' already exists here. The reverse table is built only after all five pairs are in, so a
        ''' new pair must be added above the loop. Both tables ignore case, so adding a key twice,
        ''' even as "Gain" and "GAIN", makes Add throw and the type fails to initialize.
        ''' </summary>
        Shared Sub New()
            sm_AttributeToPropertyNameLookup.Add("TYPE", "InputType")
            sm_AttributeToPropertyNameLookup.Add("NAME", "Name")
            sm_AttributeToPropertyNameLookup.Add("PHPW", "PhantomPower")
            sm_AttributeToPropertyNameLookup.Add("GAIN", "Gain")
            sm_AttributeToPropertyNameLookup.Add("SRCE", "SampleRateConverterEnable")
            sm_PropertyNameToAttributeLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Each pair is inverted, so ("PHPW", "PhantomPower") becomes ("PhantomPower", "PHPW").
            ' Two attributes mapped to the same property name would make this Add throw.
            For Each kvp As KeyValuePair(Of String, String) In sm_AttributeToPropertyNameLookup
                sm_PropertyNameToAttributeLookup.Add(kvp.Value, kvp.Key)
            Next
        End Sub

        ''' <summary>
        ''' Every value starts as String.Empty, set under the write lock; if the lock is not taken,
        ''' the fields stay Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_InputType = String.Empty
                m_Name = String.Empty
                m_PhantomPower = String.Empty
                m_Gain = String.Empty
                m_SampleRateConverterEnable = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Overrides Function GetLwrpName() As String
            Return LwrpRoot.ElementNames.Inp
        End Function

#Region "Data Members"
        ''' <summary>
        ''' Each property name here matches a public property of Inp, and its value is the attribute
        ''' key, the same pairs the shared constructor adds. ToString passes this type to the base
        ''' formatter, so keep it in step with those pairs.
        ''' </summary>
        Public Class AttributeNames
            Public Shared Property InputType As String = "TYPE"
            Public Shared Property Name As String = "NAME"
            Public Shared Property PhantomPower As String = "PHPW"
            Public Shared Property Gain As String = "GAIN"
            Public Shared Property SampleRateConverterEnable As String = "SRCE"
        End Class
        ''' <summary>
        ''' Keys are attribute names such as "SRCE" and values are property names. The table is
        ''' shared by all instances and read through AttributeToPropertyNameLookup.
        ''' </summary>
        Private Shared sm_AttributeToPropertyNameLookup As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Reverse of the table above, created in the shared constructor and Nothing until that
        ''' constructor has run.
        ''' </summary>
        Private Shared sm_PropertyNameToAttributeLookup As Dictionary(Of String, String)
        Public Overrides ReadOnly Property AttributeToPropertyNameLookup As System.Collections.Generic.Dictionary(Of String, String)
            Get
                Return sm_AttributeToPropertyNameLookup
            End Get
        End Property
        Public Overrides ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)
            Get
                Return sm_PropertyNameToAttributeLookup
            End Get
        End Property
        Private m_InputType As String
        <SapProperty(ReadWriteAbilitys.RO, SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:MIC(MIC),AES(AES)", IsSimpleUi:=True, UiDescription:="Whether the input type is Mic or Aes or Line(blank)")>
        Public Property InputType As String
            Get
                ' Each getter in this class follows this pattern: copy the field under the read
                ' lock, and return String.Empty if the lock is not obtained.
                Dim sapVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    sapVal = m_InputType
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sapVal
            End Get
            Set(value As String)
                ' Each setter follows this pattern: if the write lock is not obtained, the new
                ' value is dropped without any signal to the caller.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_InputType = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_Name As String
        <SapProperty(ReadWriteAbilitys.RO, SyntaxTypes.TXT, False, True, "", True, "", "")>
        Public Property Name As String
            Get
                Dim sapVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    sapVal = m_Name
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sapVal
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Name = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_PhantomPower As String
        <SapProperty(ReadWriteAbilitys.RW, SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:0(Off),1(On)", IsSimpleUi:=True, UiDescription:="Whether phantom power is on or off.")>
        Public Property PhantomPower As String
            Get
                Dim sapVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    sapVal = m_PhantomPower
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sapVal
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_PhantomPower = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Private m_Gain As String
        <SapProperty(ReadWriteAbilitys.RW, SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SyntaxTypes.NUM, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="-100.0,10.0,.1", IsSimpleUi:=True, UiDescription:="Input Gain")>
        Public Property Gain As String
            Get
                Dim sapVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    sapVal = m_Gain
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sapVal
            End Get
            Set(value As String)
                ' The text is stored as given; this class does no numeric parsing or range check
                ' on Gain.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Gain = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Private m_SampleRateConverterEnable As String
        <SapProperty(ReadWriteAbilitys.RW, SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="Single:0(Off),1(On)", IsSimpleUi:=True, UiDescription:="Whether the sample rate converter is enabled.")>
        Public Property SampleRateConverterEnable As String
            Get
                Dim sapVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    sapVal = m_SampleRateConverterEnable
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sapVal
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_SampleRateConverterEnable = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
#End Region

#Region "Properties"
        <SapProperty(ReadWriteAbilitys.RO, SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Overrides ReadOnly Property FriendlyName As String
            Get
                Return GetSapObjectNameWithId()
            End Get
        End Property
        ''' <summary>
        ''' The element's id is its PortId from the base, so two Inp objects on the same port report
        ''' the same SapId.
        ''' </summary>
        Public Overrides ReadOnly Property SapId As String
            Get
                Return Me.PortId
            End Get
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Delegates to the shared overload so both forms give the same text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ToString(Me)
        End Function

        Public Overloads Overrides Function Equals(otherObject As ILwrpIndexedElement) As Boolean
            ' Only another Inp is compared. Any other element type, or Nothing, reaches Return
            ' Nothing, which this Boolean function yields as False.
            Dim otherInp As Inp = TryCast(otherObject, Inp)
            If (Not otherInp Is Nothing) Then
                Return Equals(Me, otherInp)
            Else
                Return Nothing
            End If
        End Function

        Public Overloads Function Equals(otherObject As Inp) As Boolean
            Return Equals(Me, otherObject)
        End Function

        Public Overloads Shared Function ToString(source As Inp) As String
            Return LwrpIndexedElement.ToString(source, GetType(AttributeNames), LwrpRoot.ElementNames.Inp, Nothing)
        End Function

        ''' <summary>
        ''' MemberwiseClone copies each field, inherited ones included, by reference. The strings
        ''' are immutable, so a later set on either object does not reach the other, but any
        ''' reference-type field held by the base is shared between the copy and the original.
        ''' </summary>
        Public Function ShallowCopy() As Inp
            Return DirectCast(Me.MemberwiseClone(), Inp)
        End Function

        ''' <summary>
        ''' Matches PropertyName case-insensitively against the five property names, compares the
        ''' cleaned value with the current one and stores it only on a difference. For example, if
        ''' Gain is "0" and the call is ("gain", v) with v cleaning to "3.5", Gain becomes "3.5" and
        ''' the list holds "gain" exactly as passed.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Dim isChanged As Boolean = False
            Dim returnValue = New System.Collections.Generic.List(Of String)
            Dim cleanValue As String = Lwcp.LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, NameOf(InputType), StringComparison.OrdinalIgnoreCase) Then
                If InputType <> cleanValue Then
                    Me.InputType = cleanValue
                    isChanged = True
                End If
            ElseIf String.Equals(PropertyName, NameOf(Name), StringComparison.OrdinalIgnoreCase) Then
                If Name <> cleanValue Then
                    Me.Name = cleanValue
                    isChanged = True
                End If
            ElseIf String.Equals(PropertyName, NameOf(PhantomPower), StringComparison.OrdinalIgnoreCase) Then
                If PhantomPower <> cleanValue Then
                    Me.PhantomPower = cleanValue
                    isChanged = True
                End If
            ElseIf String.Equals(PropertyName, NameOf(Gain), StringComparison.OrdinalIgnoreCase) Then
                If Gain <> cleanValue Then
                    Me.Gain = cleanValue
                    isChanged = True
                End If
            ElseIf String.Equals(PropertyName, NameOf(SampleRateConverterEnable), StringComparison.OrdinalIgnoreCase) Then
                If SampleRateConverterEnable <> cleanValue Then
                    Me.SampleRateConverterEnable = cleanValue
                    isChanged = True
                End If
            End If

            ' An unchanged value and an unknown name both reach the base. The base receives the
            ' raw value rather than cleanValue, and its list becomes the result.
            If isChanged Then
                returnValue.Add(PropertyName)
            Else
                returnValue = MyBase.SetPropertyValueByName(PropertyName, value)
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Returns the current string of a matching property, compared case-insensitively.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            If String.Equals(propertyName, NameOf(InputType), StringComparison.OrdinalIgnoreCase) Then
                returnValue = InputType
            ElseIf String.Equals(propertyName, NameOf(Name), StringComparison.OrdinalIgnoreCase) Then
                returnValue = Name
            ElseIf String.Equals(propertyName, NameOf(PhantomPower), StringComparison.OrdinalIgnoreCase) Then
                returnValue = PhantomPower
            ElseIf String.Equals(propertyName, NameOf(Gain), StringComparison.OrdinalIgnoreCase) Then
                returnValue = Gain
            ElseIf String.Equals(propertyName, NameOf(SampleRateConverterEnable), StringComparison.OrdinalIgnoreCase) Then
                returnValue = SampleRateConverterEnable
            End If

            ' An unknown name, or a matched property whose field is Nothing, falls through to the
            ' base.
            If returnValue Is Nothing Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnValue
        End Function
#End Region

    End Class

End Namespace
