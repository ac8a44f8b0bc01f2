' Models one action of a stacking event, which belongs in one of four action lists according to
' its full role: immediate or delayed, and if-met or if-not-met. FullRole drives both Index, which
' finds the action in the matching list of its parent, and ToCopy, which sorts actions into the
' matching lists of a new StackingEvent before serializing that event. Reading XML renames several
' element names to type names and stores every unrecognised child element as a trait. Writing XML
' emits the name, description, disabled flag and the traits. Clone copies fields and traits into a
' new instance, and paste ingestion collects the actions of the first parsed event.
Namespace File.StackingEvents
Partial Public Class StackingEventAction
	Inherits StackingEventFactorBase

    Public Overrides ReadOnly Property Index As Integer
        Get
            ' The result stays -1 when there is no parent or when FullRole is not one of the four
            ' action roles; IndexOf also gives -1 when the action is not in the list it searches.
            Dim i As Integer = -1

            If Me.Parent Is Nothing Then Return i

            ' Only the list named by FullRole is searched, so changing FullRole without moving the
            ' action between the parent's lists makes Index return -1; the CType casts need the
            ' parent to be a StackingEvent.
            Select Case Me.FullRole
                Case StackingEventFactorFullRole.IfMetAction
                    i = CType(Me.Parent, StackingEvent).ActionsIfMet.IndexOf(Me)
                Case StackingEventFactorFullRole.DelayedIfMetAction
                    i = CType(Me.Parent, StackingEvent).DelayedActionsIfMet.IndexOf(Me)
                Case StackingEventFactorFullRole.IfNotMetAction
                    i = CType(Me.Parent, StackingEvent).ActionsIfNotMet.IndexOf(Me)
                Case StackingEventFactorFullRole.DelayedIfNotMetAction
                    i = CType(Me.Parent, StackingEvent).DelayedActionsIfNotMet.IndexOf(Me)
            End Select

            Return i

        End Get
    End Property

    Public Overrides ReadOnly Property Role As StackingEventFactorBaseRole
        Get
            Return StackingEventFactorBaseRole.Action
        End Get
    End Property

    ''' <summary>
    ''' New actions start as immediate if-met actions.
    ''' </summary>
    Private m_FullRole As StackingEventFactorFullRole = StackingEventFactorFullRole.IfMetAction
    Public Overrides Property FullRole As StackingEventFactorFullRole
        Get
            Return m_FullRole
        End Get
        Set(value As StackingEventFactorFullRole)
            ' Qualifier is ignored without an error, yet PropertyChanged still fires, so listeners
            ' get a FullRole notice even when nothing changed.
            If value <> StackingEventFactorFullRole.Qualifier Then m_FullRole = value
            OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("FullRole"))
        End Set
    End Property
    Public Property Delayed As Boolean
        Get
            ' Delayed has no field of its own; it is read from FullRole, so the two can never
            ' disagree.
            Return If(Me.FullRole = StackingEventFactorFullRole.DelayedIfMetAction OrElse Me.FullRole = StackingEventFactorFullRole.DelayedIfNotMetAction, True, False)
        End Get
        Set(value As Boolean)
            ' Setting True maps IfMet to DelayedIfMet and IfNotMet to DelayedIfNotMet; roles that
            ' are already delayed stay as they are. Each FullRole change raises its own FullRole
            ' notice before the Delayed notice fires.
            If value = True Then
                If Me.FullRole = StackingEventFactorFullRole.IfMetAction Then
                    Me.FullRole = StackingEventFactorFullRole.DelayedIfMetAction
                ElseIf Me.FullRole = StackingEventFactorFullRole.IfNotMetAction Then
                    Me.FullRole = StackingEventFactorFullRole.DelayedIfNotMetAction
                End If
            Else
                If Me.FullRole = StackingEventFactorFullRole.DelayedIfMetAction Then
                    Me.FullRole = StackingEventFactorFullRole.IfMetAction
                ElseIf Me.FullRole = StackingEventFactorFullRole.DelayedIfNotMetAction Then
                    Me.FullRole = StackingEventFactorFullRole.IfNotMetAction
                End If
            End If
            OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Delayed"))
        End Set
    End Property
    ''' <summary>
    ''' The delay amount is kept separately from Delayed, so a non-delayed action can still hold a
    ''' nonzero Delay.
    ''' </summary>
    Private m_DelayAmount As TimeSpan
    Public Property Delay As TimeSpan
        Get
            Return m_DelayAmount
        End Get
        Set(value As TimeSpan)
            m_DelayAmount = value
            OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Delay"))
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(type As String)
        MyBase.new(type)

    End Sub

    Public Sub New(ByVal xmlElementName As String, ByRef typesList As System.Collections.Generic.List(Of StackingEventFactorType))
        MyBase.new(xmlElementName, typesList)

    End Sub

#Region "XML serializing"

    Public Overloads Overrides Function ToXML() As XElement
        Return StackingEventAction.ToXML(Me)
    End Function

#End Region

#Region "Cloning functions"

    Public Overloads Overrides Function Clone() As Object
        Return StackingEventAction.Clone(Me)
    End Function

    Public Overloads Function CloneAction() As StackingEventAction
        Return StackingEventAction.Clone(Me)
    End Function

    ''' <summary>
    ''' Creates a new object that is a copy of the current instance.
    ''' </summary>
    ''' <returns>
    ''' A new object that is a copy of this instance.
    ''' </returns>
    Public Overrides Function CloneFactor() As IStackingEventFactor
        Return StackingEventAction.Clone(Me)
    End Function

#End Region

#Region "Object Conversion functions"

    Public Overloads Overrides Function ToCopy() As String
        ' The single action is wrapped in an array, so the text is the XML of a whole
        ' StackingEvent that holds only this action.
        Return StackingEventAction.ToCopy(New StackingEventAction() {Me}).ToString()
    End Function

    ''' <summary>
    ''' Clone assigns no Parent, so Index on the copy returns -1 until some code places the copy in
    ''' an event. Traits are copied by listing every name with "*" and setting each one.
    ''' </summary>
    Public Overloads Shared Function Clone(source As StackingEventAction) As StackingEventAction
        Dim rv As New StackingEventAction()
        Dim trait As String
        With rv
            .Name = source.Name
            .Description = source.Description
            .Disabled = source.Disabled
            .Delay = source.Delay
            .FullRole = source.FullRole
            .strType = source.Type

            For Each trait In source.GetTraits("*")
                .SetTrait(trait, source.GetTrait(trait))
            Next

            ' Clears the last-modified stamp so the copy does not carry the source's stamp.
            .Set_LastModified(Nothing)

        End With
        Return rv

    End Function

    Public Shared Function Ingest_FromPaste(source As String) As List(Of StackingEventAction)
        Dim rv As New List(Of StackingEventAction)

        ' Only the first parsed event is used, and any later events in the pasted text are
        ' dropped. The actions come back in this order: if-met, if-not-met, delayed if-met,
        ' delayed if-not-met.
        Dim srcs As StackingEvent() = SeltaVo.Pathfinder.File.StackingEvents.StackingEvent.Ingest_FromPaste(source)
        ' Text that parses to no events gives an empty list.
        If srcs.Count > 0 Then
            Dim src As StackingEvent = srcs.First
            If Not src Is Nothing Then
                If Not src.ActionsIfMet Is Nothing Then
                    For Each a As StackingEventAction In src.ActionsIfMet
                        rv.Add(a)
                    Next
                    For Each a As StackingEventAction In src.ActionsIfNotMet
                        rv.Add(a)
                    Next
                    For Each a As StackingEventAction In src.DelayedActionsIfMet
                        rv.Add(a)
                    Next
                    For Each a As StackingEventAction In src.DelayedActionsIfNotMet
                        rv.Add(a)
                    Next
                End If
            End If
        End If


        Return rv

    End Function

    Public Shared Function Ingest_FromXML(ByVal source As XElement) As StackingEventAction
        Dim typestring As String = source.Name.ToString()
        Dim elementname As String
        Dim hasGpoState As Boolean
        ' For example, "Button" becomes "UserButton", "ActivateRoute" becomes "Route", and
        ' "GPIOState" becomes "GPOStateChange" if it contains a GPOState element at any depth,
        ' otherwise "GPIStateChange"; every other name is kept as it is.
        Select Case typestring
            Case "PanelButton", "Button"
                typestring = "UserButton"
            Case "GPIOState"
                hasGpoState = source.Descendants("GPOState").Count > 0
                If hasGpoState Then
                    typestring = "GPOStateChange"
                Else
                    typestring = "GPIStateChange"
                End If
            Case "ActivateRoute"
                typestring = "Route"
        End Select
        ' Nothing in the XML sets FullRole or Delay, so the result is always an immediate if-met
        ' action with a zero delay until the caller changes it.
        Dim rv As StackingEventAction = New StackingEventAction(typestring)

        For Each element As XElement In source.Elements
            ' Matching uses the lowercased name, so "Name" and "NAME" both match; traits keep the
            ' element's original casing.
            elementname = element.Name.ToString.ToLower
            Select Case elementname
                Case "name"
                    rv.Name = element.Value
                Case "description"
                    rv.Description = element.Value
                Case "disabled"
                    ' Boolean.Parse accepts only true or false (in any case), so any other text
                    ' throws a FormatException and stops the whole read.
                    rv.Disabled = Boolean.Parse(element.Value)
                Case Else
                    rv.SetTrait(element.Name.ToString, element.Value)
            End Select
        Next
        Return rv

    End Function

    ''' <summary>
    ''' Converts the original data to valid XML
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks>This is to assist with translation</remarks>
    Public Overloads Shared Function ToXML(ByRef source As StackingEventAction) As XElement
        ' The element name comes from strType, so a "Button" element read earlier is written back
        ' as "UserButton".
        Dim element As XElement = New XElement(source.strType)
        Dim trait As String
        Dim value As String

        ' Called before any values are read, so anything it changes on the source shows up in the
        ' output.
        StackingEventFactorBase.UxTweaks_BeforeToXml(CType(source, IStackingEventFactor))

        With element
            .SetElementValue("Name", source.Name)
            .SetElementValue("Description", source.Description)
            ' The Boolean is written as True or False text, which Boolean.Parse in Ingest_FromXML
            ' can read back.
            .SetElementValue("Disabled", source.Disabled)

            For Each trait In source.GetTraits("*")
                ' The State and Negation traits are left out. This method writes neither Delay nor
                ' FullRole, so they are not kept in the element.
                If trait <> "State" AndAlso trait <> "Negation" Then
                    value = source.GetTrait(trait)
                    .SetElementValue(trait, value)
                End If
            Next
        End With

        Return element

    End Function

    ''' <summary>
    ''' Converts a group of StackingEventFactor objects to a collection of XML which can be copied to the clipboard
    ''' </summary>
    ''' <param name="sources">The objects to convert</param>
    ''' <returns>An XML element that can be converted to string</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ToCopy(ByRef sources As StackingEventAction()) As XElement
        ' Each action is placed in the list of the new event that matches its FullRole, so the
        ' serialized event keeps the role through the list an action appears in.
        Dim se As New StackingEvent()
        Dim element As XElement
        For Each source As StackingEventAction In sources
            Select Case source.FullRole
                Case StackingEventFactorFullRole.IfMetAction
                    se.ActionsIfMet.Add(source)
                Case StackingEventFactorFullRole.DelayedIfMetAction
                    se.DelayedActionsIfMet.Add(source)
                Case StackingEventFactorFullRole.IfNotMetAction
                    se.ActionsIfNotMet.Add(source)
                Case StackingEventFactorFullRole.DelayedIfNotMetAction
                    se.DelayedActionsIfNotMet.Add(source)
            End Select
        Next
        element = se.ToXML
        Return element
    End Function

#End Region


End Class

End Namespace
