' Models a GPO entry inside a CFG message as an indexed element with two text properties, Name and
' SourceAddress, each behind the inherited reader/writer lock. A shared constructor builds paired,
' case-insensitive maps between wire attribute names (NAME, SRCA) and property names, exposed
' through overrides for the base class to use. Incoming values go through SetPropertyValueByName,
' which reports which property actually changed. Outgoing text, whether from ToString or a change
' command, is the base formatter's output prefixed with the CFG element name and a space.
Imports System.Xml.Serialization
Imports NLog
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwrp.Elements
Namespace Lwrp.Elements.SubElements.Cfg
    <SapObjectAttribute()>
    Public Class Gpo
        Inherits LwrpIndexedElement

#Region "Class Data"
        ''' <summary>
        ''' One logger shared by every Gpo instance, named after the class's full type name.
        ''' </summary>
        Private Shared m_Logger As Logger = NLog.LogManager.GetLogger(GetType(Gpo).FullName)
        Private m_SourceAddress As String
        Private m_Name As String
#End Region

#Region "Dictionaries"
        ''' <summary>
        ''' Both maps are shared, so all instances read the same tables and no per-object copies
        ''' exist.
        ''' </summary>
        Private Shared sm_AttributeToPropertyNameLookup As Dictionary(Of String, String)
        Private Shared sm_PropertyNameToAttributeLookup As Dictionary(Of String, String)

        Public Overrides ReadOnly Property AttributeToPropertyNameLookup() As Dictionary(Of String, String)
            Get
                Return sm_AttributeToPropertyNameLookup
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyNameToAttributeLookup() As Dictionary(Of String, String)
            Get
                Return sm_PropertyNameToAttributeLookup
            End Get
        End Property

        Shared Sub New()
            ' Lookups ignore case, so "srca" and "SRCA" both map to "SourceAddress".
            sm_AttributeToPropertyNameLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            sm_AttributeToPropertyNameLookup.Add("NAME", "Name")
            sm_AttributeToPropertyNameLookup.Add("SRCA", "SourceAddress")

            sm_PropertyNameToAttributeLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' The reverse map is built from the forward one so the two cannot drift apart; two
            ' attributes mapping to the same property would make Add throw here. Example: the
            ' entry "SRCA" -> "SourceAddress" becomes "SourceAddress" -> "SRCA".
            For Each di As KeyValuePair(Of String, String) In sm_AttributeToPropertyNameLookup
                sm_PropertyNameToAttributeLookup.Add(di.Value, di.Key)
            Next
        End Sub

#End Region

#Region "GPO Property"
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")>
        Public Overridable Property SourceAddress() As String
            Get
                Dim RetVal As String = String.Empty
                ' If the lock call returns False, the field is not read and the getter returns
                ' String.Empty.
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    RetVal = m_SourceAddress
                    m_ThreadLocker.ExitReadLock()
                End If

                Return RetVal
            End Get
            Set(value As String)
                ' If the write lock is not obtained, the assignment is silently skipped.
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_SourceAddress = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <FriendlyName()>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Overridable Property Name() As String
            Get
                Dim RetVal As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    RetVal = m_Name
                    m_ThreadLocker.ExitReadLock()
                End If
                Return RetVal
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_Name = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

#End Region


        ''' <summary>
        ''' These public names match the strings that SetPropertyValueByName and
        ''' GetPropertyValueByName compare against.
        ''' </summary>
        Public Shared sm_Name_PropertyName As String = "Name"
        Public Shared sm_SourceAddress_PropertyName As String = "SourceAddress"

        Public Overrides ReadOnly Property SapId As String
            Get
                ' The SAP identifier is the inherited PortId, so two GPOs on the same port share
                ' an id.
                Return Me.PortId
            End Get
        End Property

        Public Overrides ReadOnly Property FriendlyName As String
            Get
                ' Example: Name "Mic1" gives "Mic1 GPO"; an empty Name gives " GPO".
                Return String.Concat(Name, " GPO")
            End Get
        End Property

#Region "Constructor"
        Public Sub New()
            MyBase.New()
            m_Name = String.Empty
            m_SourceAddress = String.Empty
        End Sub
#End Region

        Public Overrides Function GetLwrpName() As String
            Return LwrpRoot.ElementNames.Gpo
        End Function

        Public Overloads Overrides Function ToString() As String
            Return ToString(Me)
        End Function

        ''' <summary>
        ''' Any element that is not a Gpo compares unequal, because RetVal keeps Boolean's default
        ''' of False.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal otherObject As ILwrpIndexedElement) As Boolean
            'If the type of the object is the same as this object, then cast it and call the base equals function for comparing
            Dim castObject As Pathfinder.Lwrp.Elements.SubElements.Cfg.Gpo = TryCast(otherObject, Pathfinder.Lwrp.Elements.SubElements.Cfg.Gpo)
            Dim RetVal As Boolean
            If (castObject IsNot Nothing) Then
                RetVal = Equals(Me, castObject)
            End If
            Return RetVal
        End Function

        Public Overloads Function Equals(ByVal otherObject As Pathfinder.Lwrp.Elements.SubElements.Cfg.Gpo) As Boolean
            Return MyBase.Equals(Me, otherObject)
        End Function

        Public Overloads Shared Function ToString(ByVal source As Pathfinder.Lwrp.Elements.SubElements.Cfg.Gpo) As String
            Dim RetVal As String = LwrpRoot.ElementNames.Cfg
            RetVal = String.Concat(RetVal, " ")
            ' The nested AttributeNames type is passed so the base formatter can take the wire
            ' names from it, with the GPO element name as the tag.
            RetVal = String.Concat(RetVal, LwrpIndexedElement.ToString(source, GetType(Pathfinder.Lwrp.Elements.SubElements.Cfg.Gpo.AttributeNames), LwrpRoot.ElementNames.Gpo, Nothing))
            Return RetVal
        End Function

        Public Overrides Function GenerateLwrpChangeCommand(propertyName As String, propertyValue As String) As String
            ' Adds the same CFG prefix as ToString, so change commands and full dumps share one
            ' format.
            Dim RetVal As String = LwrpRoot.ElementNames.Cfg
            RetVal = String.Concat(RetVal, " ")
            RetVal = String.Concat(RetVal, MyBase.GenerateLwrpChangeCommand(propertyName, propertyValue))
            Return RetVal
        End Function

#Region "Implementation of ISapObject"
        ''' <summary>
        ''' MemberwiseClone copies field values, so the copy shares the lock object reference held
        ''' in the inherited field.
        ''' </summary>
        Public Overloads Function ShallowCopy() As Gpo
            ' Create new instance
            Return DirectCast(Me.MemberwiseClone(), Gpo)
        End Function

        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim PropertyChanged As Boolean = False
            ' The value is cleaned before comparing, so a raw value that differs only in what
            ' CleanString strips counts as unchanged.
            Dim DataItem As String = Lwcp.LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "SourceAddress", StringComparison.OrdinalIgnoreCase) Then
                If (Not SourceAddress = DataItem) Then
                    SourceAddress = DataItem
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                If (Not Name = DataItem) Then
                    Name = DataItem
                    PropertyChanged = True
                End If
            ElseIf String.Equals(PropertyName, "PortId", StringComparison.OrdinalIgnoreCase) Then
                If (Not PortId = DataItem) Then
                    PortId = DataItem
                    PropertyChanged = True
                End If
            End If

            Dim SetMessageList As List(Of String) = New List(Of String)
            ' The list holds the name exactly as the caller passed it, and only when a value
            ' really changed; unknown names and repeated values both yield an empty list.
            If (PropertyChanged = True) Then SetMessageList.Add(PropertyName)
            Return SetMessageList
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim RetObj As Object = Nothing
            If (String.Equals(propertyName, "SourceAddress", StringComparison.OrdinalIgnoreCase)) Then
                RetObj = SourceAddress
            ElseIf (String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase)) Then
                RetObj = Name
            ElseIf (String.Equals(propertyName, "PortId", StringComparison.OrdinalIgnoreCase)) Then
                RetObj = PortId
            End If
            ' Names not handled above, and any that return Nothing, fall through to the base
            ' lookup.
            If (RetObj Is Nothing) Then
                RetObj = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return RetObj
        End Function


        ''' <summary>
        ''' Holds the same wire strings as the shared dictionaries' keys and is read by type in
        ''' ToString.
        ''' </summary>
        Public Class AttributeNames
            Public Shared Property Name As String = "NAME"
            Public Shared Property SourceAddress As String = "SRCA"

        End Class
#End Region
    End Class
End Namespace
