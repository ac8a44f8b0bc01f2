' Holds a device's address, netmask, gateway and hostname as strings guarded by m_ThreadLocker,
' and converts them to and from attribute text. A shared constructor fills a case-insensitive
' attribute-to-property table and builds its reverse. GenerateLwrpChangeCommand uses that reverse
' table to turn one property change into a command line, while ToString reflects over
' AttributeNames to write every non-empty value. SetPropertyValueByName and GetPropertyValueByName
' give access by name, the shared *_IsValid functions test text through two private checkers, and
' the = operator compares all four values.
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Sap2.SapPropertyAttribute

Namespace Lwrp.Elements

    ''' <summary>
    ''' Class which holds the principal information of an ip for a device. 
    ''' </summary>
    <SapObjectAttribute()>
    Public Class Ip
        Inherits LwrpElement

        ''' <summary>
        ''' Shared initializers run first, so the table exists here. Its keys are lowercase
        ''' attribute names, but lookups ignore case. The reverse table, mapping for example
        ''' "Gateway" to "gateway", is built only after every pair is in.
        ''' </summary>
        Shared Sub New()
            sm_AttributeToPropertyNameLookup.Add("address", "IpAddress")
            sm_AttributeToPropertyNameLookup.Add("netmask", "Netmask")
            sm_AttributeToPropertyNameLookup.Add("gateway", "Gateway")
            sm_AttributeToPropertyNameLookup.Add("hostname", "Hostname")
            sm_PropertyNameToAttributeLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each kvp As KeyValuePair(Of String, String) In sm_AttributeToPropertyNameLookup
                sm_PropertyNameToAttributeLookup.Add(kvp.Value, kvp.Key)
            Next
        End Sub

        ''' <summary>
        ''' All four fields end as String.Empty, set under the write lock.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_IpAddress = String.Empty
                Me.m_Netmask = String.Empty
                Me.m_Gateway = String.Empty
                Me.m_Hostname = "Unknown-1984"
                Me.m_Hostname = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub
        ''' <summary>
        ''' Me.New() runs first and empties every field; the arguments then replace those values in
        ''' a second locked block, and Nothing arguments are stored as given.
        ''' </summary>
        Public Sub New(address As String, netmask As String, gateway As String, hostname As String)
            Me.New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_IpAddress = address
                Me.m_Netmask = netmask
                Me.m_Gateway = gateway
                Me.m_Hostname = hostname
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' One logger, named after this type, is shared by all instances; only HostnameChecker
        ''' writes to it.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(Ip).FullName)

#Region "Data Members - AttributeNames"
        ''' <summary>
        ''' Property names here must match Ip's public property names exactly. ToString looks up the
        ''' instance property by this name and writes this property's value as the attribute key.
        ''' </summary>
        Public Class AttributeNames
            Public Shared Property IpAddress As String = "address"
            Public Shared Property Netmask As String = "netmask"
            Public Shared Property Gateway As String = "gateway"
            Public Shared Property Hostname As String = "hostname"
        End Class
        Private Shared sm_AttributeToPropertyNameLookup As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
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

#End Region

#Region "Properties"
        <SapProperty(ReadWriteAbilitys.RO, SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property IpAddress As String
            Get
                ' Each getter in this class copies its field under the read lock and returns
                ' String.Empty if the lock is not obtained.
                Dim sapVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    sapVal = m_IpAddress
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sapVal
            End Get
            Set(value As String)
                ' Each setter stores its value only if the write lock is obtained; otherwise the
                ' value is dropped without notice.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_IpAddress = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_IpAddress As String
        <SapProperty(ReadWriteAbilitys.RO, SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property Netmask As String
            Get
                Dim sapVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    sapVal = m_Netmask
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sapVal
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Netmask = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_Netmask As String
        <SapProperty(ReadWriteAbilitys.RO, SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property Gateway As String
            Get
                Dim sapVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    sapVal = m_Gateway
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sapVal
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Gateway = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_Gateway As String
        <SapProperty(ReadWriteAbilitys.RO, SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property Hostname As String
            Get
                Dim sapVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    sapVal = m_Hostname
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sapVal
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Hostname = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Private m_Hostname As String

#End Region

#Region "Equals"
        ''' <summary>
        ''' Delegates to the shared overload.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ToString(Me)
        End Function
        Public Overrides Function GetLwrpName() As String
            Return LwrpRoot.ElementNames.Ip
        End Function
        ''' <summary>
        ''' IP pairs its keys and values with a space, as ToString writes them: IP address 10.0.0.5.
        ''' </summary>
        Public Overrides Function GenerateLwrpChangeCommand(propertyName As String, propertyValue As String) As String
            Dim attributeName As String = String.Empty
            If Not PropertyNameToAttributeLookup.TryGetValue(propertyName, attributeName) Then Return String.Empty
            Return String.Format("{0} {1} {2}", GetLwrpName(), attributeName, propertyValue)
        End Function
        Public Overloads Shared Function ToString(source As Ip) As String
            Dim output As String = LwrpRoot.ElementNames.Ip

            ' Loop over each Attribute and add the Attribute if the property is not null

            Dim typeOfAttributeNames As Type = GetType(AttributeNames)
            For Each field As System.Reflection.PropertyInfo In typeOfAttributeNames.GetProperties()
                If field IsNot Nothing Then
                    Dim matchingProperty As System.Reflection.PropertyInfo = source.GetType().GetProperty(field.Name)
                    If matchingProperty IsNot Nothing Then
                        Dim value As Object = matchingProperty.GetValue(source, New Object() {})
                        If value IsNot Nothing Then
                            Dim PropertyValue As String = value.ToString()
                            If Not String.IsNullOrEmpty(PropertyValue) Then
                                ' field is a shared property, so the target passed to GetValue is
                                ' ignored and the result is the attribute key, such as "hostname".
                                output += String.Format(" {0} {1}", field.GetValue(field, New Object() {}), PropertyValue)
                            End If
                        End If
                    End If
                End If
            Next field
            output += ControlChars.CrLf

            Return output
        End Function

        Public Shared Operator <>(ip As Ip, ip2 As Ip) As Boolean
            ' Built on =, so both operators agree, including when either side is Nothing.
            Return Not ip = ip2
        End Operator
        Public Shared Operator =(ip As Ip, ip2 As Ip) As Boolean
            ' Two Nothing values are equal, and exactly one Nothing is not.
            If ip Is Nothing OrElse ip2 Is Nothing Then Return ip Is ip2
            Dim returnValue As Boolean = True
            ' And does not short-circuit, so all four getters run even after a mismatch. VB's
            ' string = treats Nothing and "" as equal.
            returnValue = returnValue And ip.IpAddress = ip2.IpAddress
            returnValue = returnValue And ip.Netmask = ip2.Netmask
            returnValue = returnValue And ip.Gateway = ip2.Gateway
            returnValue = returnValue And ip.Hostname = ip2.Hostname
            Return returnValue
        End Operator

        Private Shared Function IpAddressChecker(address As String) As Boolean
            Dim returnValue As Boolean = True

            ' had to rewrite these tests. Couldn't get iptions.isvalid working everywhere after we changed out ioptions library.
            returnValue = returnValue AndAlso address.Length <= 15
            returnValue = returnValue AndAlso address.Length >= 7
            returnValue = returnValue AndAlso address.Count(Function(c) c = "."c) = 3

            Return returnValue

        End Function
        ''' <summary>
        ''' Needs a length from 1 to maxLength and every character to match likeString through VB's
        ''' Like, one character at a time; the default pattern allows letters, digits, dot and
        ''' hyphen. For example, "node-1.local" passes, "node_1" fails on "_", and "" fails on
        ''' length, so Like never runs for it.
        ''' </summary>
        Private Shared Function HostnameChecker(hostname As String, Optional maxLength As Integer = 255, Optional likeString As String = "[a-zA-Z0-9.-]") As Boolean
            Dim returnValue As Boolean = True
            returnValue = returnValue AndAlso hostname.Length > 0
            returnValue = returnValue AndAlso hostname.Length <= maxLength

            ' do wildcard test last, because it throws an exception when it breaks.
            Try
                returnValue = returnValue AndAlso hostname.All(Function(c) c.ToString Like likeString)
            Catch ex As Exception
                sm_Logger.Error($"HostName Checker Error - {ex.Message} HostnameArgument={hostname}")
                System.Threading.Thread.Sleep(10 * 1000)
                System.Diagnostics.Debugger.Break()
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Address checker
        ''' </summary>
        ''' <param name="address"></param>
        ''' <returns></returns>
        Public Shared Function Address_IsValid(address As String) As Boolean
            Return IpAddressChecker(address)
        End Function
        ''' <summary>
        ''' netmask checker
        ''' </summary>
        ''' <param name="netmask"></param>
        ''' <returns></returns>
        Public Shared Function Netmask_IsValid(netmask As String) As Boolean
            ' Netmask and gateway use the same shape test as the address.
            Return IpAddressChecker(netmask)
        End Function
        ''' <summary>
        ''' gateway checker
        ''' </summary>
        ''' <param name="gateway"></param>
        ''' <returns></returns>
        Public Shared Function Gateway_IsValid(gateway As String) As Boolean
            Return IpAddressChecker(gateway)
        End Function
        ''' <summary>
        ''' Hostname checker
        ''' </summary>
        ''' <param name="hostname"></param>
        ''' <returns></returns>
        Public Shared Function Hostname_IsValid(hostname As String) As Boolean
            ' Gives the same result as the three-argument overload for a device outside its list:
            ' at most 255 characters.
            Return HostnameChecker(hostname, 255, "[a-zA-Z0-9.-]")
        End Function

        ''' <summary>
        ''' The lowered devicename is compared with four Ver.DeviceNames values. A match limits the
        ''' hostname to 12 characters, and every other device allows 255. For example, a
        ''' 13-character hostname fails for a listed device but passes for any other.
        ''' </summary>
        Public Shared Function Hostname_IsValid(hostname As String, devicename As String, deviceVersion As String) As Boolean
            Dim returnValue As Boolean = True
            Dim temp As String
            temp = devicename.ToLower
            Select Case temp
                Case Ver.DeviceNames.AnalogAudioNode, Ver.DeviceNames.MicrophoneAudioNode, Ver.DeviceNames.AESAudioNode, Ver.DeviceNames.PowerStationIO
                    returnValue = HostnameChecker(hostname, 12, "[a-zA-Z0-9.-]")
                Case Else
                    returnValue = HostnameChecker(hostname, 255, "[a-zA-Z0-9.-]")
            End Select
            Return returnValue
        End Function

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' gets a Sap Object Name
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function GetSapObjectName() As String
            ' Returns the runtime type name, so a subclass reports its own name rather than "Ip".
            Return Me.GetType.Name
        End Function

        ''' <summary>
        ''' Matches case-insensitively against the four property names and stores the cleaned value
        ''' only when it differs. The result holds PropertyName as passed, or is empty. Unlike Inp,
        ''' this never calls the base, so an unknown name also gives an empty list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim isChanged As Boolean = False
            Dim cleanValue As String = Lwcp.LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, NameOf(IpAddress), StringComparison.OrdinalIgnoreCase) Then
                If IpAddress <> cleanValue Then
                    Me.IpAddress = cleanValue
                    isChanged = True
                End If
            ElseIf String.Equals(PropertyName, NameOf(Netmask), StringComparison.OrdinalIgnoreCase) Then
                If Netmask <> cleanValue Then
                    Me.Netmask = cleanValue
                    isChanged = True
                End If
            ElseIf String.Equals(PropertyName, NameOf(Gateway), StringComparison.OrdinalIgnoreCase) Then
                If Gateway <> cleanValue Then
                    Me.Gateway = cleanValue
                    isChanged = True
                End If
            ElseIf String.Equals(PropertyName, NameOf(Hostname), StringComparison.OrdinalIgnoreCase) Then
                If Hostname <> cleanValue Then
                    Me.Hostname = cleanValue
                    isChanged = True
                End If
            End If

            Dim returnValue As List(Of String) = New List(Of String)
            If (isChanged) Then
                returnValue.Add(PropertyName)
            End If
            Return returnValue
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            If String.Equals(propertyName, NameOf(IpAddress), StringComparison.OrdinalIgnoreCase) Then
                returnValue = IpAddress
            ElseIf String.Equals(propertyName, NameOf(Netmask), StringComparison.OrdinalIgnoreCase) Then
                returnValue = Netmask
            ElseIf String.Equals(propertyName, NameOf(Gateway), StringComparison.OrdinalIgnoreCase) Then
                returnValue = Gateway
            ElseIf String.Equals(propertyName, NameOf(Hostname), StringComparison.OrdinalIgnoreCase) Then
                returnValue = Hostname
            End If

            ' An unknown name, or a matched property whose value is Nothing, falls back to the
            ' base.
            If returnValue Is Nothing Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function
#End Region

    End Class

End Namespace
