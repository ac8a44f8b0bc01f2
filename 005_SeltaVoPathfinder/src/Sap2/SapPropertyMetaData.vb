' Holds the metadata for one property, taken from a SapPropertyAttribute and optionally a
' SapSubObjectListAttribute, and exposes each setting as a read-only property with a fallback when
' no attribute was supplied. A missing attribute gives False, an empty string, SyntaxTypes.None or
' an empty type array instead of an exception, so callers can query any instance. Flags that do
' not come from the attribute live in their own fields: friendly name, assume successful set, push
' on reconnect and the two cluster flags. They are set by the constructors or, for the cluster
' flags, by setters. GetFormatInfo writes the attribute's non-default settings as a bracketed text
' summary.
Namespace Sap2


    Public Class SapPropertyMetaData

        'from this atribute we pull other metadata
        Private m_SapPropertyAttribute As SapPropertyAttribute
        'Name of the property
        Public ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property
        Private m_Name As String

        ''' <summary>
        ''' True only when an attribute exists and its ReadWriteAbility is RO or RW. Together with
        ''' CanWrite: RW gives True for both, RO gives CanRead True and CanWrite False, WO gives the
        ''' reverse, and any other value gives False for both.
        ''' </summary>
        Public ReadOnly Property CanRead As Boolean
            Get
                If m_SapPropertyAttribute IsNot Nothing Then
                    If m_SapPropertyAttribute.ReadWriteAbility <> SapPropertyAttribute.ReadWriteAbilitys.RO AndAlso
                      m_SapPropertyAttribute.ReadWriteAbility <> SapPropertyAttribute.ReadWriteAbilitys.RW Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            End Get
        End Property
        ''' <summary>
        ''' True only when an attribute exists and its ReadWriteAbility is WO or RW. An RO property
        ''' or a missing attribute reads False.
        ''' </summary>
        Public ReadOnly Property CanWrite As Boolean
            Get
                If m_SapPropertyAttribute IsNot Nothing Then
                    If m_SapPropertyAttribute.ReadWriteAbility <> SapPropertyAttribute.ReadWriteAbilitys.WO AndAlso
                      m_SapPropertyAttribute.ReadWriteAbility <> SapPropertyAttribute.ReadWriteAbilitys.RW Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            End Get
        End Property

        'Does the property have an alias. Low richness objects may use this
        'and high will prefer name
        Public ReadOnly Property [Alias] As String
            Get
                If m_SapPropertyAttribute IsNot Nothing Then
                    Return m_SapPropertyAttribute.Alias
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        Public ReadOnly Property SyntaxType As SapPropertyAttribute.SyntaxTypes
            Get
                If m_SapPropertyAttribute IsNot Nothing Then
                    Return m_SapPropertyAttribute.SyntaxType
                Else
                    Return SapPropertyAttribute.SyntaxTypes.None
                End If
            End Get
        End Property
        'may be used for different purposes
        'low description might be syntax example but high description may use it as human usage
        Public ReadOnly Property SyntaxUsage As String
            Get
                If m_SapPropertyAttribute IsNot Nothing Then
                    Return m_SapPropertyAttribute.SyntaxUsage
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property DirectSubscriptionOnly As Boolean
            Get
                ' AndAlso short-circuits, so the attribute is only dereferenced when it is
                ' present. IsStable and IsSimpleUi use the same pattern.
                Return m_SapPropertyAttribute IsNot Nothing AndAlso m_SapPropertyAttribute.DirectSubscriptionOnly
            End Get
        End Property
        Public ReadOnly Property IsStable As Boolean
            Get
                Return m_SapPropertyAttribute IsNot Nothing AndAlso m_SapPropertyAttribute.IsStable
            End Get
        End Property
        Public ReadOnly Property IsFriendlyName As Boolean
            Get
                ' Needs both an attribute and the constructor flag, so isFriendlyName = True
                ' passed with a Nothing attribute still reads False.
                Return m_SapPropertyAttribute IsNot Nothing AndAlso m_IsFriendlyName
            End Get
        End Property
        Public ReadOnly Property IsSimpleUi As Boolean
            Get
                Return m_SapPropertyAttribute IsNot Nothing AndAlso m_SapPropertyAttribute.IsSimpleUi
            End Get
        End Property
        Public ReadOnly Property UiDescription As String
            Get
                If m_SapPropertyAttribute IsNot Nothing Then
                    Return m_SapPropertyAttribute.UiDescription
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        Public ReadOnly Property UiAlias As String
            Get
                If m_SapPropertyAttribute IsNot Nothing Then
                    Return m_SapPropertyAttribute.UiAlias
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        Private m_SapSubobjectList As SapSubObjectListAttribute = Nothing
        Private m_IsFriendlyName As Boolean
        ''' <summary>
        ''' Only the four-argument constructor can set m_SapSubobjectList, so instances built by the
        ''' other constructors always report False.
        ''' </summary>
        Public ReadOnly Property IsSubObjectList As Boolean
            Get
                Dim re As Boolean = False
                If m_SapSubobjectList IsNot Nothing Then
                    re = True
                End If
                Return re
            End Get
        End Property
        Public ReadOnly Property InitTypes As Type()
            Get
                If m_SapSubobjectList IsNot Nothing Then
                    Return m_SapSubobjectList.SubObjectInitableTypes
                Else
                    ' A new empty array is returned on each call when there is no sub-object list
                    ' attribute, so callers can enumerate without a null check.
                    Return New Type() {}
                End If
            End Get
        End Property
        Public ReadOnly Property NonInitTypes As Type()
            Get
                If m_SapSubobjectList IsNot Nothing Then
                    Return m_SapSubobjectList.SubObjectNonInitableTypes
                Else
                    Return New Type() {}
                End If
            End Get
        End Property

        Public ReadOnly Property HasPropertyAttribute As Boolean
            Get
                If m_SapPropertyAttribute IsNot Nothing Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Only the five-argument constructor sets this and PushOnReconnect. Other constructors
        ''' leave both False.
        ''' </summary>
        Public ReadOnly Property AssumeSuccessfulSet As Boolean
            Get
                Return m_AssumeSuccessfulSet
            End Get
        End Property
        Private m_AssumeSuccessfulSet As Boolean

        Public ReadOnly Property PushOnReconnect As Boolean
            Get
                Return m_PushOnReconnect
            End Get
        End Property
        Private m_PushOnReconnect As Boolean

        ''' <summary>
        ''' Unlike most members here, the two cluster flags have setters, so they can change after
        ''' construction. Both default to False.
        ''' </summary>
        Public Property ClusterNoSync As Boolean
            Get
                Return m_ClusterNoSync
            End Get
            Set(value As Boolean)
                m_ClusterNoSync = value
            End Set
        End Property
        Private m_ClusterNoSync As Boolean = False

        Public Property ClusterSetsLastUpdate As Boolean
            Get
                Return m_ClusterSetsLastUpdate
            End Get
            Set(value As Boolean)
                m_ClusterSetsLastUpdate = value
            End Set
        End Property
        Private m_ClusterSetsLastUpdate As Boolean = False


        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapPropertyMetaData).Name)

        ''' <summary>
        ''' The attribute may be Nothing, and every attribute-backed property then returns its
        ''' fallback.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal propertyAttributes As SapPropertyAttribute, ByVal isFriendlyName As Boolean)


            m_Name = name
            m_SapPropertyAttribute = propertyAttributes
            m_IsFriendlyName = isFriendlyName


        End Sub
        ''' <summary>
        ''' The sub-object list attribute is stored alongside the property attribute.
        ''' AssumeSuccessfulSet and PushOnReconnect stay False.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal propertyAttributes As SapPropertyAttribute, ByVal isFriendlyName As Boolean, ByVal sapSubObjectList As SapSubObjectListAttribute)
            m_SapSubobjectList = sapSubObjectList

            m_Name = name
            m_SapPropertyAttribute = propertyAttributes
            m_IsFriendlyName = isFriendlyName

        End Sub
        ''' <summary>
        ''' Chains to the three-argument constructor first, so m_SapSubobjectList stays Nothing and
        ''' IsSubObjectList is False.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal propertyAttributes As SapPropertyAttribute, ByVal isFriendlyName As Boolean, ByVal assumeSuccessfulSet As Boolean, ByVal pushOnReconnect As Boolean)
            Me.New(name, propertyAttributes, isFriendlyName)
            m_AssumeSuccessfulSet = assumeSuccessfulSet
            m_PushOnReconnect = pushOnReconnect
        End Sub
        ''' <summary>
        ''' Builds a summary of the attribute's settings. ReadWrite always comes first, and every
        ''' other entry is added only when it is non-default, each preceded by a comma. Example: RW
        ''' with Alias "lvl" and IsStable True gives [ReadWrite=RW,IsStable=True,Alias="lvl"].
        ''' String values are wrapped in double quotes but not escaped.
        ''' </summary>
        Public Function GetFormatInfo() As String
            Dim sb As New Text.StringBuilder

            If m_SapPropertyAttribute IsNot Nothing Then

                With sb
                    .Append("[")
                    ' AppendFormat writes the enum by its member name, such as RO, RW or WO.
                    .AppendFormat("ReadWrite={0}", m_SapPropertyAttribute.ReadWriteAbility)
                    If SapPropertyAttribute.SyntaxTypes.None <> m_SapPropertyAttribute.SyntaxType Then
                        .Append(",")
                        .AppendFormat("SyntaxType={0}", m_SapPropertyAttribute.SyntaxType)
                    End If
                    If m_SapPropertyAttribute.IsStable Then
                        .Append(",")
                        .AppendFormat("IsStable={0}", m_SapPropertyAttribute.IsStable)
                    End If
                    If m_SapPropertyAttribute.DirectSubscriptionOnly Then
                        .Append(",")
                        .AppendFormat("DirectSubOnly={0}", m_SapPropertyAttribute.DirectSubscriptionOnly)
                    End If
                    If Not StringExtensions.IsNullOrEmpty(m_SapPropertyAttribute.Alias) Then
                        .Append(",")
                        .AppendFormat("Alias=""{0}""", m_SapPropertyAttribute.Alias)
                    End If
                    If Not StringExtensions.IsNullOrEmpty(m_SapPropertyAttribute.SyntaxUsage) Then
                        .Append(",")
                        .AppendFormat("SyntaxUsage=""{0}""", m_SapPropertyAttribute.SyntaxUsage)
                    End If
                    If m_SapPropertyAttribute.IsSimpleUi Then
                        .Append(",")
                        .AppendFormat("IsSimpleUi={0}", m_SapPropertyAttribute.IsSimpleUi)
                    End If
                    If Not StringExtensions.IsNullOrEmpty(m_SapPropertyAttribute.UiDescription) Then
                        .Append(",")
                        .AppendFormat("UiDescription=""{0}""", m_SapPropertyAttribute.UiDescription)
                    End If
                    If Not StringExtensions.IsNullOrEmpty(m_SapPropertyAttribute.UiAlias) Then
                        .Append(",")
                        .AppendFormat("UiAlias=""{0}""", m_SapPropertyAttribute.UiAlias)
                    End If
                    .Append("]")
                End With
            End If
            ' With no attribute the builder is never written to, so the result is an empty string
            ' rather than "[]".
            Return sb.ToString

        End Function
    End Class
End Namespace
