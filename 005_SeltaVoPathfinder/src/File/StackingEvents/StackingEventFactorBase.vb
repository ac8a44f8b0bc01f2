Imports SeltaVo.Core

Namespace File.StackingEvents
    Public MustInherit Class StackingEventFactorBase
        Inherits StackingEventBase
        Implements IStackingEventFactor
        'declare prior to implementing members

#Region "Abstract properties"
        ''' <summary>
        ''' The role of this factor (Always Answer/Qualifier/State/Pointer)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property Role() As StackingEventFactorBaseRole Implements IStackingEventFactor.Role

        ''' <summary>
        ''' Allows for accessing the factor with it's specific typing, for proper modification.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Property FullRole() As StackingEventFactorFullRole Implements IStackingEventFactor.FullRole

        'clone should return an instance with it's own ID and index, but otherwise identical (except for "Sibling" collection, if that ever makes it's way into this class)
        ''' <summary>
        ''' Creates an identical factor object, with a new ID
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function CloneFactor() As IStackingEventFactor Implements IStackingEventFactor.CloneFactor

#End Region

#Region "Members"
        ''' <summary>
        ''' Kind stays "UnknownKind" when the parameterless constructor is used and no redefinition
        ''' follows.
        ''' </summary>
        Protected strType As String = "UnknownKind"
        ''' <summary>
        ''' Trait names are case-insensitive here, so "Color" and "color" address the same entry.
        ''' </summary>
        Protected sdtTraits As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
#End Region

#Region "Properties"
        ''' <summary>
        ''' Index in the parent collection
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Overrides ReadOnly Property Index() As Integer Implements IStackingEventFactor.Index

        ''' <summary>
        ''' Gets the Kind of stacking event this is. (operation, input, ects)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Type() As String Implements IStackingEventFactor.Type
            Get
                Return strType
            End Get
        End Property
#End Region

#Region "Methods"
        Public Sub New()
            Me.Set_LastModified()
        End Sub
        Public Sub New(type As String)
            Me.New()
            Me.strType = type
            Me.Set_LastModified()
        End Sub
        Public Sub New(xmlElementName As String, ByRef typeList As List(Of StackingEventFactorType))
            Me.New()
            Me.strType = xmlElementName
            Dim typeElement As StackingEventFactorType
            ' Role is MustOverride and is called here from the base constructor, so an override
            ' must not rely on fields the derived constructor sets. Element names match
            ' case-sensitively, and a type whose role is B matches any factor role.
            Dim qlist = From sekItem As StackingEventFactorType In typeList Where sekItem.XmlElementName = xmlElementName AndAlso (sekItem.Role = Me.Role OrElse sekItem.Role = StackingEventFactorTypeRole.B) Select sekItem
            'should return 2 at most, if not 1.
            If Not qlist Is Nothing AndAlso qlist.Count > 0 Then
                ' Only the first match supplies default traits; any second match is ignored.
                typeElement = qlist.First
                'check against the types list to get the defined traits (including name-value pair (and lists) and default value
                For Each ph As StackingEventFactorTrait In typeElement.Traits
                    Me.SetTrait(ph.Name, ph.DefaultValue)
                Next
            End If
            Me.Set_LastModified()
        End Sub
#Region "Factor-Specific Items"

        Public Function GetTraits(Optional matchString As String = "*") As List(Of String) Implements IStackingEventFactor.GetTraits
            Dim Qreturn As New List(Of String)
            ' Qualifiers always list "Negation" first, whatever matchString is, because it lives
            ' on the qualifier rather than in the dictionary. "State" is never listed.
            If Me.Role = StackingEventFactorBaseRole.Qualifier Then Qreturn.Add("Negation")
            For Each sngTrait As String In Me.sdtTraits.Keys
                ' VB Like pattern; the default "*" matches every stored name.
                If sngTrait Like matchString Then
                    Qreturn.Add(sngTrait)
                End If
            Next
            Return Qreturn
        End Function

        Public Function GetTrait(name As String) As String Implements IStackingEventFactor.GetTrait
            Dim ourself As IStackingEventFactor = Me
            Dim output As String = String.Empty
            ' A stored trait wins over the built-in State and Negation names. For a factor that is
            ' not a qualifier, those names and unknown names yield an empty string.
            If Me.sdtTraits.ContainsKey(name) Then
                output = Me.sdtTraits(name)
            ElseIf name.ToLower = "State".ToLower Then
                If Me.FullRole = StackingEventFactorFullRole.Qualifier Then output = DirectCast(ourself, StackingEventQualifier).DesiredState.ToString
            ElseIf name.ToLower = "Negation".ToLower Then
                If Me.FullRole = StackingEventFactorFullRole.Qualifier Then output = DirectCast(ourself, StackingEventQualifier).Negation.ToString
            End If
            Return (output)
        End Function

        Public Function SetTrait(name As String, value As String) As Boolean Implements IStackingEventFactor.SetTrait
            Dim ourself As IStackingEventFactor = Me
            Dim output As Boolean = False
            If Me.sdtTraits.ContainsKey(name) Then
                Me.sdtTraits(name) = value
                output = True
            ElseIf name.ToLower = "State".ToLower Then
                ' Boolean.Parse accepts only "True" or "False" in any case and throws
                ' FormatException otherwise. On non-qualifiers the value is dropped.
                If Me.FullRole = StackingEventFactorFullRole.Qualifier Then DirectCast(ourself, StackingEventQualifier).DesiredState = Boolean.Parse(value) : output = True
            ElseIf name.ToLower = "Negation".ToLower Then
                If Me.FullRole = StackingEventFactorFullRole.Qualifier Then DirectCast(ourself, StackingEventQualifier).Negation = Boolean.Parse(value) : output = True
            Else
                ' Unknown names are added, so SetTrait also creates traits.
                Me.sdtTraits.Add(name, value)
                output = True
            End If
            Return output
        End Function

        Public Function RedefineFactorType(newType As String, Optional discardedProperties As Dictionary(Of String, String) = Nothing) As Boolean Implements IStackingEventFactor.RedefineFactorType
            Dim output As Boolean = False
            If Not newType Is Nothing Then
                If Not discardedProperties Is Nothing Then
                    ' GetTraits includes "Negation" for qualifiers. Add throws ArgumentException
                    ' if the caller's dictionary already holds one of these names.
                    For Each sngProp As String In Me.GetTraits
                        discardedProperties.Add(sngProp, Me.GetTrait(sngProp))
                    Next
                End If
                ' A Nothing newType leaves the factor unchanged and returns False.
                Me.strType = newType
                Me.sdtTraits = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                output = True
                ' Only "Type" is announced; trait changes raise no separate notification.
                Me.OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Type"))
            End If
            Return output
        End Function
        Public Function RedefineFactorType(newType As StackingEventFactorType, Optional discardedProperties As Dictionary(Of String, String) = Nothing) As Boolean Implements IStackingEventFactor.RedefineFactorType
            Dim output As Boolean
            ' In VB a Nothing string equals "", so both empty and missing element names are
            ' rejected with no change.
            If Not newType.XmlElementName = "" Then
                output = Me.RedefineFactorType(newType.XmlElementName, discardedProperties)
                If output = True Then
                    If newType.Traits.Count > 0 Then
                        For Each sngTrait As StackingEventFactorTrait In newType.Traits
                            ' Add throws ArgumentException if the type lists the same trait name
                            ' twice.
                            Me.sdtTraits.Add(sngTrait.Name, sngTrait.DefaultValue)
                        Next
                    End If
                End If
            End If
            Return output
        End Function

        ''' <summary>
        ''' Similar to other item's "BeforeToXml", except we don't have to modify the XML. Not yet, anyhow.
        ''' </summary>
        ''' <param name="source"></param>
        ''' <remarks></remarks>
        Public Shared Sub UxTweaks_BeforeToXml(ByRef source As IStackingEventFactor)
            'convert user-buttons entitled "mod_" into being read-only (journal events only)
            If source.Type.ToLower = "UserButton".ToLower Then
                ' List.Contains is case-sensitive, so the trait must be stored under exactly
                ' "ButtonModule" to be found.
                If source.GetTraits("*").Contains("ButtonModule") Then
                    Dim sngTmp As String = source.GetTrait("ButtonModule")
                    If sngTmp.ToLower.StartsWith("mod_") Then
                        ' Drops the four-character prefix matched case-insensitively: "MOD_Print"
                        ' becomes "Print". Only one prefix is removed, so "mod_mod_x" becomes
                        ' "mod_x".
                        Dim sngNew As String = sngTmp.Substring(4)
                        source.SetTrait("ButtonModule", sngNew)
                    End If
                End If
            End If
            'all others are ignored at the moment.
        End Sub

        ''' <summary>
        ''' Ingest computer-generated copied data from this model.
        ''' </summary>
        ''' <param name="source"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Ingest_FromPaste(source As String) As List(Of StackingEventFactorBase)
            Return Nothing
        End Function

        ''' <summary>
        ''' Pulls in a single IStackingEventFactor object from the XML saved within a .sek file.
        ''' </summary>
        ''' <param name="source"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Ingest_FromXML(source As XElement) As StackingEventFactorBase
            Return Nothing
        End Function
#End Region

#End Region
    End Class
End Namespace
