' Models one stacking event: a set of qualifiers combined by All or Any logic, plus four action
' lists for when the qualifiers are met or not met, two of them run after a delay. The five owned
' lists report their changes and counts up through this object, which calls Set_LastModified and
' re-raises them so bound views refresh. Shared methods build and read XML from an embedded
' template, clone deeply, parse pasted text that holds EventGroup blocks, and convert delays
' between TimeSpan values and captions such as "1.5 seconds". The factor methods use FullRole to
' send each lookup, insert, remove and name check to the matching list.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Xml.Linq
Imports System.Reflection
Imports System.IO

Namespace File.StackingEvents
    Partial Public Class StackingEvent
        Inherits StackingEventBase
        Implements IStackingEventUniqueListHost

        ''' <summary>
        ''' WithEvents lets the Handles clauses below attach to these lists. Each list is created
        ''' once in the constructor with this event passed as host and is never reassigned, so the
        ''' handlers stay attached.
        ''' </summary>
        Private WithEvents lstQualifiers As StackingEventUniqueList(Of StackingEventQualifier, StackingEvent)
        ''' <summary>
        ''' Met and NotMet actions come in pairs: immediate lists, and delayed lists whose wait is
        ''' IfMetDelay or IfNotMetDelay. In XML, each delay is stored inside its delayed container.
        ''' </summary>
        Private WithEvents lstActionsIfMet As StackingEventUniqueList(Of StackingEventAction, StackingEvent)
        Private WithEvents lstDelayedActionsIfMet As StackingEventUniqueList(Of StackingEventAction, StackingEvent)
        Private WithEvents lstActionsIfNotMet As StackingEventUniqueList(Of StackingEventAction, StackingEvent)
        Private WithEvents lstDelayedActionsIfNotMet As StackingEventUniqueList(Of StackingEventAction, StackingEvent)

#Region " Notifications "
        ''' <summary>
        ''' Raised for a change in any of the five child lists. This event is the sender and the
        ''' child's ListChangedEventArgs is passed through unchanged, so a listener only needs to
        ''' subscribe here.
        ''' </summary>
        Public Event ListItemChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
#Region " Child Notifications "
        ''' <summary>
        ''' Fired when a child list is reporting a change
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Friend Overloads Sub OnListChanged(ByVal e As ListChangedEventArgs)
            ' Set_LastModified runs before the event is raised, so handlers of ListItemChanged
            ' already see its effect.
            Set_LastModified()
            RaiseEvent ListItemChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Entry point the child lists can reach through the host interface. It leads into the same
        ''' path as the Handles-based handlers below.
        ''' </summary>
        Private Sub IStackingEventUniqueListHost_OnListChanged(e As ListChangedEventArgs) Implements IStackingEventUniqueListHost.OnListChanged
            Me.OnListChanged(e)
        End Sub
        ''' <summary>
        ''' All five ListChanged handlers do the same thing and differ only in which list they are
        ''' bound to.
        ''' </summary>
        Friend Sub Qualifiers_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles lstQualifiers.ListChanged
            OnListChanged(e)
        End Sub
        Friend Sub ActionsIfMet_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles lstActionsIfMet.ListChanged
            OnListChanged(e)
        End Sub
        Friend Sub DelayedActionsIfMet_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles lstDelayedActionsIfMet.ListChanged
            OnListChanged(e)
        End Sub
        Friend Sub ActionsIfNotMet_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles lstActionsIfNotMet.ListChanged
            OnListChanged(e)
        End Sub
        Friend Sub DelayedActionsIfNotMet_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles lstDelayedActionsIfNotMet.ListChanged
            OnListChanged(e)
        End Sub
#End Region

        ''' <summary>
        ''' Each list raises PropertyChanged for its own Count. The sender is compared by reference
        ''' to find which list it is, and the change is re-announced under this object's matching
        ''' property name. Example: adding to ActionsIfMet raises ActionsIfMet_Count. Other property
        ''' names from the lists are dropped.
        ''' </summary>
        Friend Sub OnListPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles lstQualifiers.PropertyChanged, lstActionsIfMet.PropertyChanged, lstDelayedActionsIfMet.PropertyChanged, lstActionsIfNotMet.PropertyChanged, lstDelayedActionsIfNotMet.PropertyChanged
            'Forward notifications regarding changes to the count property to reflect property item from this object
            If e.PropertyName = "Count" Then
                ' Select Case True takes the first Case whose expression is True. A sender that is
                ' none of the five lists raises nothing.
                Select Case True
                    Case sender Is lstQualifiers
                        OnPropertyChanged(New PropertyChangedEventArgs("Qualifiers_Count"))
                    Case sender Is lstActionsIfMet
                        OnPropertyChanged(New PropertyChangedEventArgs("ActionsIfMet_Count"))
                    Case sender Is lstDelayedActionsIfMet
                        OnPropertyChanged(New PropertyChangedEventArgs("DelayedActionsIfMet_Count"))
                    Case sender Is lstActionsIfNotMet
                        OnPropertyChanged(New PropertyChangedEventArgs("ActionsIfNotMet_Count"))
                    Case sender Is lstDelayedActionsIfNotMet
                        OnPropertyChanged(New PropertyChangedEventArgs("DelayedActionsIfNotMet_Count"))
                End Select

            End If
        End Sub

#End Region

        ''' <summary>
        ''' Computed on each read from the parent group rather than stored, so it follows reordering
        ''' in the parent.
        ''' </summary>
        Public Overrides ReadOnly Property Index As Integer
            Get
                Return GetIndexInParent()
            End Get
        End Property

        ''' <summary>
        ''' Defaults to All. Ingest_FromXML and ToXML store it as the boolean IfAnyQualifier, so
        ''' after an XML round trip only Any or All remains.
        ''' </summary>
        Private ltpLogic As QualifierLogicType = QualifierLogicType.All
        Public Property Logic As QualifierLogicType
            Get
                Return ltpLogic
            End Get
            Set(value As QualifierLogicType)
                ' Events fire only on a real change. Logic_Caption is raised too because it is
                ' derived from the same field.
                If value <> ltpLogic Then
                    ltpLogic = value
                    OnPropertyChanged(New PropertyChangedEventArgs("Logic"))
                    OnPropertyChanged(New PropertyChangedEventArgs("Logic_Caption"))
                End If
            End Set
        End Property
        Public Property Logic_Caption As String
            Get
                ' "G" gives the enum member name, e.g. All or Any, which is the text the setter
                ' parses back.
                Return ltpLogic.ToString("G")
            End Get
            Set(value As String)
                Dim result As QualifierLogicType
                Dim parsed As Boolean
                Try
                    ' Enum.Parse with ignoreCase True accepts any casing, so "any" becomes Any. It
                    ' also accepts a numeric string. Text that names no member throws, the
                    ' exception is caught here, and Logic stays unchanged.
                    result = CType([Enum].Parse(GetType(QualifierLogicType), value, True), QualifierLogicType)
                    parsed = True
                Catch ex As Exception
                    parsed = False
                End Try
                If parsed Then
                    If result <> ltpLogic Then
                        Logic = result
                        OnPropertyChanged(New PropertyChangedEventArgs("Logic"))
                        OnPropertyChanged(New PropertyChangedEventArgs("Logic_Caption"))
                    End If
                End If
            End Set
        End Property
        Private bolRunOnStart As Boolean = False
        Public Property RunOnStart As Boolean
            Get
                Return bolRunOnStart
            End Get
            Set(value As Boolean)
                ' Unlike Logic, this setter and the Abort setters raise PropertyChanged even when
                ' the value is the same.
                bolRunOnStart = value
                OnPropertyChanged(New PropertyChangedEventArgs("RunOnStart"))
            End Set
        End Property
        ''' <summary>
        ''' Both delays start at 5000 ms in the constructor. The TimeSpan setters store any value as
        ''' given; only the caption setters pass through the 1 to 60000 ms clamp in
        ''' Import_DelayCaption.
        ''' </summary>
        Private tspDelayIfMet As TimeSpan
        Public Property IfMetDelay As TimeSpan
            Get
                Return tspDelayIfMet
            End Get
            Set(value As TimeSpan)
                tspDelayIfMet = value
                OnPropertyChanged(New PropertyChangedEventArgs("IfMetDelay"))
                OnPropertyChanged(New PropertyChangedEventArgs("IfMetDelay_Caption"))
            End Set
        End Property
        Public Property IfMetDelay_Caption As String
            Get
                ' Shows the stored delay through Export_DelayCaption, e.g. the default 5000 ms
                ' reads "5 seconds".
                Return Export_DelayCaption(tspDelayIfMet)
            End Get
            Set(value As String)
                ' Example: "half a second" stores 500 ms; "2 min" computes 120000 ms and is
                ' clamped to 60000.
                IfMetDelay = Import_DelayCaption(value)
                OnPropertyChanged(New PropertyChangedEventArgs("IfMetDelay_Caption"))
                OnPropertyChanged(New PropertyChangedEventArgs("IfMetDelay"))
            End Set
        End Property
        Private tspDelayIfNotMet As TimeSpan
        Public Property IfNotMetDelay As TimeSpan
            Get
                Return tspDelayIfNotMet
            End Get
            Set(value As TimeSpan)
                tspDelayIfNotMet = value
                OnPropertyChanged(New PropertyChangedEventArgs("IfNotMetDelay"))
                OnPropertyChanged(New PropertyChangedEventArgs("IfNotMetDelay_Caption"))
            End Set
        End Property
        Public Property IfNotMetDelay_Caption As String
            Get
                Return Export_DelayCaption(tspDelayIfNotMet)
            End Get
            Set(value As String)
                ' Same conversion as IfMetDelay_Caption, e.g. "750" parses directly as 750 ms.
                IfNotMetDelay = Import_DelayCaption(value)
                OnPropertyChanged(New PropertyChangedEventArgs("IfNotMetDelay_Caption"))
                OnPropertyChanged(New PropertyChangedEventArgs("IfNotMetDelay"))
            End Set
        End Property
        ''' <summary>
        ''' Serialized as the AbortDelayedMet element. Ingest_FromXML reads it back with
        ''' Boolean.TryParse, so unreadable text yields False.
        ''' </summary>
        Private bolAbortDelayedMet As Boolean = False
        Public Property AbortDelayedMet As Boolean
            Get
                Return bolAbortDelayedMet
            End Get
            Set(value As Boolean)
                bolAbortDelayedMet = value
                OnPropertyChanged(New PropertyChangedEventArgs("AbortDelayedMet"))
            End Set
        End Property
        Private bolAbortDelayedNotMet As Boolean = False
        Public Property AbortDelayedNotMet As Boolean
            Get
                Return bolAbortDelayedNotMet
            End Get
            Set(value As Boolean)
                bolAbortDelayedNotMet = value
                OnPropertyChanged(New PropertyChangedEventArgs("AbortDelayedNotMet"))
            End Set
        End Property

        ''' <summary>
        ''' Returns the owned list itself. Adding to or removing from it here triggers the change
        ''' and count notifications above.
        ''' </summary>
        Public ReadOnly Property Qualifiers As StackingEventUniqueList(Of StackingEventQualifier, StackingEvent)
            Get
                Return lstQualifiers
            End Get
        End Property
        ''' <summary>
        ''' Bindable count. Its change notification comes from OnListPropertyChanged forwarding the
        ''' list's Count.
        ''' </summary>
        Public ReadOnly Property Qualifiers_Count As Integer
            Get
                Return lstQualifiers.Count
            End Get
        End Property
        Public ReadOnly Property ActionsIfMet As StackingEventUniqueList(Of StackingEventAction, StackingEvent)
            Get
                Return lstActionsIfMet
            End Get
        End Property
        Public ReadOnly Property ActionsIfMet_Count As Integer
            Get
                Return lstActionsIfMet.Count
            End Get
        End Property
        Public ReadOnly Property DelayedActionsIfMet As StackingEventUniqueList(Of StackingEventAction, StackingEvent)
            Get
                Return lstDelayedActionsIfMet
            End Get
        End Property
        Public ReadOnly Property DelayedActionsIfMet_Count As Integer
            Get
                Return lstDelayedActionsIfMet.Count
            End Get
        End Property
        Public ReadOnly Property ActionsIfNotMet As StackingEventUniqueList(Of StackingEventAction, StackingEvent)
            Get
                Return lstActionsIfNotMet
            End Get
        End Property
        Public ReadOnly Property ActionsIfNotMet_Count As Integer
            Get
                Return lstActionsIfNotMet.Count
            End Get
        End Property
        Public ReadOnly Property DelayedActionsIfNotMet As StackingEventUniqueList(Of StackingEventAction, StackingEvent)
            Get
                Return lstDelayedActionsIfNotMet
            End Get
        End Property
        Public ReadOnly Property DelayedActionsIfNotMet_Count As Integer
            Get
                Return lstDelayedActionsIfNotMet.Count
            End Get
        End Property

#Region " Constructor "
        ''' <summary>
        ''' MyBase.New runs first, then every list is created with Me as host, both delays are set,
        ''' and the modification stamp is taken before the count handlers are attached.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            lstQualifiers = New StackingEventUniqueList(Of StackingEventQualifier, StackingEvent)(Me)
            lstActionsIfMet = New StackingEventUniqueList(Of StackingEventAction, StackingEvent)(Me)
            lstDelayedActionsIfMet = New StackingEventUniqueList(Of StackingEventAction, StackingEvent)(Me)
            lstActionsIfNotMet = New StackingEventUniqueList(Of StackingEventAction, StackingEvent)(Me)
            lstDelayedActionsIfNotMet = New StackingEventUniqueList(Of StackingEventAction, StackingEvent)(Me)

            ' 5000 ms shows as "5 seconds". Ingest_FromXML overwrites it only when a DelayTime
            ' element is present.
            tspDelayIfMet = TimeSpan.FromMilliseconds(5000)
            tspDelayIfNotMet = TimeSpan.FromMilliseconds(5000)

            Set_LastModified()

            AddHandler lstQualifiers.PropertyChanged, AddressOf OnListPropertyChanged
            AddHandler lstActionsIfMet.PropertyChanged, AddressOf OnListPropertyChanged
            AddHandler lstDelayedActionsIfMet.PropertyChanged, AddressOf OnListPropertyChanged
            AddHandler lstActionsIfNotMet.PropertyChanged, AddressOf OnListPropertyChanged
            AddHandler lstDelayedActionsIfNotMet.PropertyChanged, AddressOf OnListPropertyChanged
        End Sub

        ''' <summary>
        ''' Chains to the parameterless constructor so the lists exist before Name is assigned.
        ''' </summary>
        Public Sub New(name As String)
            Me.New()
            Me.Name = name
        End Sub
#End Region

        ''' <summary>
        ''' Sends a name check to the list that matches the item's FullRole and returns that list's
        ''' UniqueName verdict; that list also fills conformedName. An item that is not an
        ''' IStackingEventFactor, or whose role is none of the five, returns False with a
        ''' placeholder text in conformedName. The item is ByRef by the interface signature but is
        ''' not reassigned here.
        ''' </summary>
        Public Overloads Function UniqueItemName(ByRef item As IStackingEventUniqueListItem, nameToValidate As String, Optional ByRef conformedName As String = "") As Boolean Implements IStackingEventUniqueListHost.UniqueItemName
            Dim factor As IStackingEventFactor = TryCast(item, IStackingEventFactor)
            Dim result As Boolean = False

            If factor Is Nothing Then
                conformedName = "Invalid_StackingEventFactor"
            Else
                ' The item's FullRole, not its runtime type, selects the list. An action whose
                ' FullRole differs from the list that holds it is checked against the other list.
                Select Case factor.FullRole
                    Case StackingEventFactorFullRole.Qualifier
                        result = lstQualifiers.UniqueName(nameToValidate, conformedName)
                    Case StackingEventFactorFullRole.IfMetAction
                        result = lstActionsIfMet.UniqueName(nameToValidate, conformedName)
                    Case StackingEventFactorFullRole.DelayedIfMetAction
                        result = lstDelayedActionsIfMet.UniqueName(nameToValidate, conformedName)
                    Case StackingEventFactorFullRole.IfNotMetAction
                        result = lstActionsIfNotMet.UniqueName(nameToValidate, conformedName)
                    Case StackingEventFactorFullRole.DelayedIfNotMetAction
                        result = lstDelayedActionsIfNotMet.UniqueName(nameToValidate, conformedName)
                    Case Else
                        conformedName = "Invalid_StackingEventFactor_FullRole"
                End Select
            End If

            Return result
        End Function

        ''' <summary>
        ''' The instance Clone, CloneEvent, ToXML and ToCopy all delegate to the Shared overloads
        ''' below with this event. CloneEvent only adds the typed return.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Return Clone(Me)
        End Function
        Public Function CloneEvent() As StackingEvent
            Return Clone(Me)
        End Function
        Public Overrides Function ToXML() As XElement
            Return ToXML(Me)
        End Function
        Public Overrides Function ToCopy() As String
            Return ToCopy({Me})
        End Function

        ''' <summary>
        ''' First looks for this exact object, then falls back to a lookup by Name, so a parent list
        ''' holding an entry of the same name still yields a position. Returns -1 when there is no
        ''' parent or neither lookup succeeds. Expects Parent to be a StackingEventGroup.
        ''' </summary>
        Private Function GetIndexInParent() As Integer
            Dim result As Integer

            If Me.Parent Is Nothing Then
                result = -1
            Else
                Dim parentGroup As StackingEventGroup = TryCast(m_Parent, StackingEventGroup)
                If parentGroup.StackingEvents.Contains(Me) Then
                    result = parentGroup.StackingEvents.IndexOf(Me)
                ElseIf parentGroup.StackingEvents.Contains(Me.Name) Then
                    result = parentGroup.StackingEvents.IndexOf(parentGroup.StackingEvents.GetItem(Me.Name))
                Else
                    result = -1
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns the chosen list's items as an array. An unknown selector gives an empty array
        ''' rather than Nothing, so callers can loop without a check.
        ''' </summary>
        Public Function Get_FactorItems(selector As StackingEventFactorFullRole) As IStackingEventFactor()
            Dim result() As IStackingEventFactor
            Select Case selector
                Case StackingEventFactorFullRole.Qualifier
                    result = Me.Qualifiers.ToArray
                Case StackingEventFactorFullRole.IfMetAction
                    result = Me.ActionsIfMet.ToArray
                Case StackingEventFactorFullRole.DelayedIfMetAction
                    result = Me.DelayedActionsIfMet.ToArray
                Case StackingEventFactorFullRole.IfNotMetAction
                    result = Me.ActionsIfNotMet.ToArray
                Case StackingEventFactorFullRole.DelayedIfNotMetAction
                    result = Me.DelayedActionsIfNotMet.ToArray
                Case Else
                    ' ReDim with an upper bound of -1 makes a zero-length array.
                    ReDim result(-1)
            End Select

            Return result
        End Function

        ''' <summary>
        ''' Bounds are checked here. A negative index, an index at or past Count, or an unknown
        ''' selector returns Nothing instead of throwing. Example: with 2 qualifiers, index 1
        ''' returns the second and index 2 returns Nothing.
        ''' </summary>
        Public Function Get_FactorItem(selector As StackingEventFactorFullRole, index As Integer) As IStackingEventFactor
            Dim result As IStackingEventFactor = Nothing

            If index >= 0 Then
                Select Case selector
                    Case StackingEventFactorFullRole.Qualifier
                        If index < Qualifiers.Count Then
                            result = Qualifiers(index)
                        End If
                    Case StackingEventFactorFullRole.IfMetAction
                        If index < ActionsIfMet.Count Then
                            result = ActionsIfMet(index)
                        End If
                    Case StackingEventFactorFullRole.DelayedIfMetAction
                        If index < DelayedActionsIfMet.Count Then
                            result = DelayedActionsIfMet(index)
                        End If
                    Case StackingEventFactorFullRole.IfNotMetAction
                        If index < ActionsIfNotMet.Count Then
                            result = ActionsIfNotMet(index)
                        End If
                    Case StackingEventFactorFullRole.DelayedIfNotMetAction
                        If index < DelayedActionsIfNotMet.Count Then
                            result = DelayedActionsIfNotMet(index)
                        End If
                End Select
            End If

            Return result
        End Function
        ''' <summary>
        ''' Name-based counterpart. A missing name returns whatever each list's GetItem gives, and
        ''' an unknown selector gives Nothing.
        ''' </summary>
        Public Function Get_FactorItem(selector As StackingEventFactorFullRole, name As String) As IStackingEventFactor
            Dim result As IStackingEventFactor

            Select Case selector
                Case StackingEventFactorFullRole.Qualifier
                    result = Qualifiers.GetItem(name)
                Case StackingEventFactorFullRole.IfMetAction
                    result = ActionsIfMet.GetItem(name)
                Case StackingEventFactorFullRole.DelayedIfMetAction
                    result = DelayedActionsIfMet.GetItem(name)
                Case StackingEventFactorFullRole.IfNotMetAction
                    result = ActionsIfNotMet.GetItem(name)
                Case StackingEventFactorFullRole.DelayedIfNotMetAction
                    result = DelayedActionsIfNotMet.GetItem(name)
                Case Else
                    result = Nothing
            End Select

            Return result
        End Function

        ''' <summary>
        ''' Unlike Get_FactorItem, the index goes to the list unchecked, so range handling is the
        ''' list's own. An unknown selector does nothing.
        ''' </summary>
        Public Sub RemoveAt_FactorItem(selector As StackingEventFactorFullRole, index As Integer)

            Select Case selector
                Case StackingEventFactorFullRole.Qualifier
                    Qualifiers.RemoveAt(index)
                    Exit Select
                Case StackingEventFactorFullRole.IfMetAction
                    ActionsIfMet.RemoveAt(index)
                    Exit Select
                Case StackingEventFactorFullRole.DelayedIfMetAction
                    DelayedActionsIfMet.RemoveAt(index)
                    Exit Select
                Case StackingEventFactorFullRole.IfNotMetAction
                    ActionsIfNotMet.RemoveAt(index)
                    Exit Select
                Case StackingEventFactorFullRole.DelayedIfNotMetAction
                    DelayedActionsIfNotMet.RemoveAt(index)
                    Exit Select
            End Select
        End Sub

        ''' <summary>
        ''' TryCast yields Nothing for an item of another concrete type, and that Nothing is what
        ''' reaches Insert. The item's FullRole is left as it is, and an unknown selector inserts
        ''' nothing.
        ''' </summary>
        Public Sub Insert_FactorItem(selector As StackingEventFactorFullRole, index As Integer, item As IStackingEventFactor)
            Select Case selector
                Case StackingEventFactorFullRole.Qualifier
                    Qualifiers.Insert(index, TryCast(item, StackingEventQualifier))
                    Exit Select
                Case StackingEventFactorFullRole.IfMetAction
                    ActionsIfMet.Insert(index, TryCast(item, StackingEventAction))
                    Exit Select
                Case StackingEventFactorFullRole.DelayedIfMetAction
                    DelayedActionsIfMet.Insert(index, TryCast(item, StackingEventAction))
                    Exit Select
                Case StackingEventFactorFullRole.IfNotMetAction
                    ActionsIfNotMet.Insert(index, TryCast(item, StackingEventAction))
                    Exit Select
                Case StackingEventFactorFullRole.DelayedIfNotMetAction
                    DelayedActionsIfNotMet.Insert(index, TryCast(item, StackingEventAction))
                    Exit Select
            End Select
        End Sub

#Region " Shared Methods "
        ''' <summary>
        ''' Builds a new event from an EventGroup element by reading each child by its lowercased
        ''' name. Order does not matter, unknown names are skipped, and a repeated list element adds
        ''' to the same list. Boolean.Parse and Integer.Parse throw on bad text, so one malformed
        ''' value stops the whole import.
        ''' </summary>
        Public Shared Function Ingest_FromXML(source As XElement) As StackingEvent
            Dim element As XElement
            Dim elementName As String
            Dim qualifier As StackingEventQualifier
            Dim action As StackingEventAction
            Dim result As New StackingEvent

            With result
                For Each element In source.Elements
                    ' Lowercasing makes matching case-insensitive: <RunOnStart> and <runonstart>
                    ' both match. A namespaced name renders as {namespace}local and matches no
                    ' case.
                    elementName = element.Name.ToString.ToLower
                    Select Case elementName
                        Case "name"
                            .Name = element.Value
                        Case "description"
                            .Description = element.Value
                        Case "disabled"
                            .Disabled = Boolean.Parse(element.Value)
                        Case "ifanyqualifier"
                            ' IfAnyQualifier True means Any, and False means All, mirroring ToXML.
                            .Logic = If(Boolean.Parse(element.Value), QualifierLogicType.Any, QualifierLogicType.All)
                        Case "runonstart"
                            .RunOnStart = Boolean.Parse(element.Value)
                        Case "qualifiers"
                            For Each subelement In element.Elements
                                ' Qualifiers keep whatever FullRole
                                ' StackingEventQualifier.Ingest_FromXML gives them. Each action
                                ' below has its role set here, because the same action parser
                                ' serves four lists.
                                qualifier = StackingEventQualifier.Ingest_FromXML(subelement)
                                .lstQualifiers.Add(qualifier)
                            Next
                        ' Both spellings are accepted, so files that use the form without the
                        ' second i still load.
                        Case "actionsifqualifiersmet", "actionsifqualifersmet"
                            For Each subelement In element.Elements
                                action = StackingEventAction.Ingest_FromXML(subelement)
                                action.FullRole = StackingEventFactorFullRole.IfMetAction
                                .lstActionsIfMet.Add(action)
                            Next
                        Case "actionsifqualifiersnotmet", "actionsifqualifersnotmet"
                            For Each subelement In element.Elements
                                action = StackingEventAction.Ingest_FromXML(subelement)
                                action.FullRole = StackingEventFactorFullRole.IfNotMetAction
                                .lstActionsIfNotMet.Add(action)
                            Next
                        Case "delayedactionsifmet"
                            For Each subelement In element.Elements
                                ' DelayTime sits inside the delayed container next to the actions
                                ' and holds whole milliseconds; every other child is parsed as an
                                ' action. Example: <DelayTime>2500</DelayTime> sets IfMetDelay to
                                ' 2.5 seconds without the caption clamp.
                                If subelement.Name.ToString.ToLower = "delaytime" Then
                                    .IfMetDelay = TimeSpan.FromMilliseconds(Integer.Parse(subelement.Value.ToString))
                                Else
                                    action = StackingEventAction.Ingest_FromXML(subelement)
                                    action.FullRole = StackingEventFactorFullRole.DelayedIfMetAction
                                    .lstDelayedActionsIfMet.Add(action)
                                End If
                            Next
                        Case "delayedactionsifnotmet"
                            For Each subelement In element.Elements
                                If subelement.Name.ToString.ToLower = "delaytime" Then
                                    .IfNotMetDelay = TimeSpan.FromMilliseconds(Integer.Parse(subelement.Value.ToString))
                                Else
                                    action = StackingEventAction.Ingest_FromXML(subelement)
                                    action.FullRole = StackingEventFactorFullRole.DelayedIfNotMetAction
                                    .lstDelayedActionsIfNotMet.Add(action)
                                End If
                            Next
                        Case "abortdelayedmet"
                            ' Passing a property ByRef makes VB copy the value in and write the
                            ' result back after the call. TryParse writes False on failure, so
                            ' unreadable text sets the flag to False instead of throwing.
                            Boolean.TryParse(element.Value, result.AbortDelayedMet)
                        Case "abortdelayednotmet"
                            Boolean.TryParse(element.Value, result.AbortDelayedNotMet)

                    End Select
                Next element
            End With

            Return result
        End Function

        ''' <summary>
        ''' Scans pasted text for each &lt;EventGroup&gt;...&lt;/EventGroup&gt; block, parses it
        ''' with Ingest_FromXML and returns the events in text order; text between blocks is
        ''' ignored. The opening tag must appear exactly as &lt;EventGroup&gt;, with no attributes.
        ''' XElement.Parse throws on a block that is not well-formed.
        ''' </summary>
        Public Shared Function Ingest_FromPaste(source As String) As StackingEvent()
            Dim result = New List(Of StackingEvent)
            Dim copy As String = source
            Dim startPos, endPos As Integer

            While copy.Contains("<EventGroup>")
                startPos = copy.IndexOf("<EventGroup>")
                endPos = 0
                If copy.IndexOf("</EventGroup>", startPos) >= 0 Then
                    'We have at least one group remaining
                    endPos = copy.IndexOf("</EventGroup>", startPos)
                    ' 8 + 5 is the 13 characters of </EventGroup>, so endPos lands just past the
                    ' closing tag and the Substring covers the whole element. Example: a closing
                    ' tag starting at 40 gives endPos 53.
                    endPos += 8 + 5 'Width "</EventGroup>"
                    Dim copyGroup As String = copy.Substring(startPos, endPos - startPos)

                    Dim gGroup As StackingEvent = StackingEvent.Ingest_FromXML(XElement.Parse(copyGroup))
                    If gGroup IsNot Nothing Then
                        result.Add(gGroup)
                    End If
                End If

                ' endPos stays 0 when an opening tag has no closing tag. Setting it to the last
                ' index sends the next branch to empty the text, which ends the loop instead of
                ' finding the same unmatched tag again.
                If endPos <= 0 Then
                    endPos = copy.Length - 1
                End If
                If endPos < copy.Length - 1 Then
                    ' Keeping only the text after the block lets the next IndexOf find the
                    ' following group.
                    copy = copy.Substring(endPos)
                Else
                    'We ate everything
                    copy = ""
                End If
            End While

            Return result.ToArray
        End Function

        ''' <summary>
        ''' Fills an EventGroup element taken from the embedded template resource, so element order
        ''' and fixed markup come from the template and only values and child lists are written
        ''' here. The returned element still belongs to the parsed template document. LINQ to XML
        ''' copies an element that already has a parent when it is added elsewhere, as ToCopy does.
        ''' </summary>
        Public Overloads Shared Function ToXML(source As StackingEvent) As XElement
            ' An empty XNamespace leaves every name unqualified, which is what the lowercased
            ' local-name matching in Ingest_FromXML expects.
            Dim ns As XNamespace = ""
            Dim nsName_Event As XName = ns.GetName("StackEvent")
            Dim nsName_Group As XName = ns.GetName("EventGroup")
            Dim nsName_Name As XName = ns.GetName("Name")
            Dim nsName_Description As XName = ns.GetName("Description")
            Dim nsName_Disabled As XName = ns.GetName("Disabled")
            Dim nsName_Logic As XName = ns.GetName("IfAnyQualifier")
            Dim nsName_AbortDelayedMet As XName = ns.GetName("AbortDelayedMet")
            Dim nsName_AbortDelayedNotMet As XName = ns.GetName("AbortDelayedNotMet")
            Dim nsName_RunOnStart As XName = ns.GetName("RunOnStart")
            Dim nsName_DelayedActionsIfMet As XName = ns.GetName("DelayedActionsIfMet")
            ' The same DelayTime name is used inside both delayed containers.
            Dim nsName_DelayedActionsIfMetDelay As XName = ns.GetName("DelayTime")
            Dim nsName_DelayedActionsIfNotMet As XName = ns.GetName("DelayedActionsIfNotMet")
            Dim nsName_Qualifiers As XName = ns.GetName("Qualifiers")
            Dim nsName_ActionsIfMet As XName = ns.GetName("ActionsIfQualifiersMet")
            Dim nsName_ActionsIfNotMet As XName = ns.GetName("ActionsIfQualifiersNotMet")


            Dim result As XDocument
            ' The resource name must match the embedded template exactly;
            ' GetManifestResourceStream returns Nothing when it does not.
            Using sr As New StreamReader(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("SeltaVo.Pathfinder.File.StackingEventGroup-Template.xml"))
                result = XDocument.Parse(sr.ReadToEnd)
            End Using

            ' Takes the first EventGroup under the StackEvent root; First throws if the template
            ' has none.
            Dim root = result.Elements(nsName_Event).Descendants(nsName_Group).First

            With root
                ' VB's Value on an element sequence sets the first matching element, so each of
                ' these lines relies on the template containing that element.
                .Elements(nsName_Name).Value = source.Name
                .Elements(nsName_Description).Value = source.Description
                .Elements(nsName_Disabled).Value = source.Disabled.ToString
                ' Logic is written as the boolean IfAnyQualifier: True for Any and False for any
                ' other value.
                .Elements(nsName_Logic).Value = (source.Logic = QualifierLogicType.Any).ToString
                .Elements(nsName_AbortDelayedMet).Value = (source.AbortDelayedMet).ToString
                .Elements(nsName_AbortDelayedNotMet).Value = (source.AbortDelayedNotMet).ToString
                .Elements(nsName_RunOnStart).Value = (source.RunOnStart).ToString

                ' Delays are written as total milliseconds, e.g. 5000 for the default.
                ' Ingest_FromXML reads them back with Integer.Parse.
                .Elements(nsName_DelayedActionsIfMet).Elements(nsName_DelayedActionsIfMetDelay).Value = (source.tspDelayIfMet.TotalMilliseconds).ToString
                .Elements(nsName_DelayedActionsIfNotMet).Elements(nsName_DelayedActionsIfMetDelay).Value = (source.tspDelayIfNotMet.TotalMilliseconds).ToString

                Dim container As String
                Dim subelement As XElement
                Dim collection As XElement

                'Qualifiers
                container = "Qualifiers"
                ' Each factor's own ToXML is appended after whatever the template already holds in
                ' the container. In the delayed containers, that places the actions after
                ' DelayTime.
                collection = .Elements(nsName_Qualifiers).First
                If collection IsNot Nothing Then
                    For Each qualifier In source.lstQualifiers
                        subelement = qualifier.ToXML
                        collection.Add(subelement)
                    Next
                End If

                'Actions if Met
                For Each qualifier In source.lstActionsIfMet
                    subelement = qualifier.ToXML
                    collection = .Elements(nsName_ActionsIfMet).First
                    container = "ActionsIfQualifiersMet"
                    If collection IsNot Nothing Then
                        collection.Add(subelement)
                    End If
                Next

                'Delayed Actions if Met
                For Each qualifier In source.lstDelayedActionsIfMet
                    subelement = qualifier.ToXML
                    collection = .Elements(nsName_DelayedActionsIfMet).First
                    container = "DelayedActionsIfMet"
                    If collection IsNot Nothing Then
                        collection.Add(subelement)
                    End If
                Next

                'Actions if Not Met
                For Each qualifier In source.lstActionsIfNotMet
                    subelement = qualifier.ToXML
                    collection = .Elements(nsName_ActionsIfNotMet).First
                    container = "ActionsIfQualifiersNotMet"
                    If collection IsNot Nothing Then
                        collection.Add(subelement)
                    End If
                Next

                'Delayed Actions if Not Met
                For Each qualifier In source.lstDelayedActionsIfNotMet
                    subelement = qualifier.ToXML
                    collection = .Elements(nsName_DelayedActionsIfNotMet).First
                    container = "DelayedActionsIfNotMet"
                    If collection IsNot Nothing Then
                        collection.Add(subelement)
                    End If
                Next

            End With

            Return root
        End Function

        ''' <summary>
        ''' Deep copy: settings are copied through the public setters, and each child is replaced by
        ''' its CloneQualifier or CloneAction result in the same list. Parent is not copied.
        ''' </summary>
        Public Overloads Shared Function Clone(source As StackingEvent) As StackingEvent
            Dim result As New StackingEvent

            With result
                .Name = source.Name
                .Description = source.Description
                .Disabled = source.Disabled
                .Logic = source.Logic
                .RunOnStart = source.RunOnStart
                .IfMetDelay = source.IfMetDelay
                .IfNotMetDelay = source.IfNotMetDelay
                .AbortDelayedMet = source.AbortDelayedMet
                .AbortDelayedNotMet = source.AbortDelayedNotMet

                Dim subqualifier2 As StackingEventQualifier
                For Each subelement In source.lstQualifiers
                    subqualifier2 = subelement.CloneQualifier
                    .lstQualifiers.Add(subqualifier2)
                Next

                Dim subaction2 As StackingEventAction
                For Each subelement In source.lstActionsIfMet
                    subaction2 = subelement.CloneAction
                    .lstActionsIfMet.Add(subaction2)
                Next
                For Each subelement In source.lstDelayedActionsIfMet
                    subaction2 = subelement.CloneAction
                    .lstDelayedActionsIfMet.Add(subaction2)
                Next
                For Each subelement In source.lstActionsIfNotMet
                    subaction2 = subelement.CloneAction
                    .lstActionsIfNotMet.Add(subaction2)
                Next
                For Each subelement In source.lstDelayedActionsIfNotMet
                    subaction2 = subelement.CloneAction
                    .lstDelayedActionsIfNotMet.Add(subaction2)
                Next

                ' Runs after all the Adds, so the clone's modification stamp reflects its finished
                ' content.
                .Set_LastModified()
            End With

            Return result
        End Function

        ''' <summary>
        ''' Builds clipboard text. RemoveAll empties the template root of children and attributes,
        ''' then one EventGroup per event is added in array order; Ingest_FromPaste reads this text
        ''' back. The array is ByRef only by declaration and is not reassigned.
        ''' </summary>
        Public Overloads Shared Function ToCopy(ByRef sources() As StackingEvent) As String
            Dim result As String
            Dim xdDocument As XDocument

            ' Same template as ToXML, but only its root element is kept.
            Using sr As New StreamReader(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("SeltaVo.Pathfinder.File.StackingEventGroup-Template.xml"))
                xdDocument = XDocument.Parse(sr.ReadToEnd)
            End Using

            Dim root As XElement = xdDocument.Root
            With root
                .RemoveAll()
                For Each event1 In sources
                    .Add(ToXML(event1))
                Next
                ' XElement.ToString gives indented XML of the root alone, without an XML
                ' declaration.
                result = root.ToString
            End With

            Return result
        End Function

        ''' <summary>
        ''' A negative or out-of-range index appends; otherwise the event is inserted at that
        ''' position. Example: with 3 events, index 1 inserts before the second, and index 3 or -1
        ''' appends. A Nothing parent or event does nothing.
        ''' </summary>
        Public Shared Sub AddToParent(ByRef parent As StackingEventGroup, ByRef [event] As StackingEvent, Optional index As Integer = -1)
            If parent IsNot Nothing AndAlso [event] IsNot Nothing Then
                If index < 0 OrElse index > parent.StackingEvents.Count - 1 Then
                    parent.StackingEvents.Add([event])
                Else
                    parent.StackingEvents.Insert(index, [event])
                End If
            End If
        End Sub

        ''' <summary>
        ''' Matches TotalMilliseconds against the cases in order, and the first match wins. The
        ''' exact values 250, 500, 750, 1000, 60000 and 3600000 get fixed words. Values that match
        ''' no case, or fail a divisibility test, keep the plain number, which Import_DelayCaption
        ''' reads back as milliseconds.
        ''' </summary>
        Public Shared Function Export_DelayCaption(value As TimeSpan) As String
            Dim result As String = value.TotalMilliseconds.ToString

            Select Case value.TotalMilliseconds
                ' The empty case keeps small values as the plain number, e.g. 100 stays "100".
                Case Is < 249 'OK, milliseconds
                Case 250
                    result = ".25 seconds"
                Case 500
                    result = ".5 seconds"
                Case 750
                    result = ".75 seconds"
                Case 1000
                    result = "1 second"
                Case 60000
                    result = "1 minute"
                Case 3600000
                    result = "1 hour"
                ' Example: 2500 gives "2.5 seconds", while 1005 fails the Mod 10 test and stays
                ' "1005". The decimal separator follows the current culture.
                Case 1001 To 59000
                    If value.Milliseconds < 60000 AndAlso value.TotalMilliseconds Mod 10 = 0 Then
                        result = String.Format("{0} seconds", value.TotalSeconds)
                    End If
                ' Reached only above 59000 when the value is not exactly 60000 or 3600000, since
                ' those cases come first. Example: 90000 gives "1.5 minutes", while 61234 stays
                ' "61234".
                Case Is > 59000
                    If value.Milliseconds < 86400000 AndAlso value.TotalMilliseconds Mod 100 = 0 Then
                        result = String.Format("{0} minutes", value.TotalMinutes)
                    End If
            End Select

            Return result
        End Function
        ''' <summary>
        ''' Parses a caption into a delay and then clamps it, so the result always lies between 1 ms
        ''' and 60000 ms. A plain number is taken as milliseconds. Otherwise a unit key picks the
        ''' scale and Import_DelayCaption_Prefix converts the text before it. Both parse steps use
        ''' the current culture.
        ''' </summary>
        Public Shared Function Import_DelayCaption(value As String) As TimeSpan
            Dim result As TimeSpan
            Dim numeric_prefix As Double
            ' A plain number is accepted before any unit scan: "750" is 750 ms, and "90000" is
            ' clamped to 60000.
            If Double.TryParse(value, numeric_prefix) Then
                result = TimeSpan.FromMilliseconds(numeric_prefix)
            Else
                Dim delimiter As String = " "
                ' Keys are lowercase to match lowerValue, and each maps a spelling to its TimeType
                ' scale.
                Dim KnownSuffixes As New Dictionary(Of String, TimeType)
                Dim lowerValue As String = value.ToLower

                With KnownSuffixes
                    .Add("ms", TimeType.Millisecond)
                    .Add("millisecond", TimeType.Millisecond)

                    .Add("s", TimeType.Second)
                    .Add("sec", TimeType.Second)
                    .Add("second", TimeType.Second)

                    .Add("m", TimeType.Minute)
                    .Add("min", TimeType.Minute)
                    .Add("minute", TimeType.Minute)

                    .Add("h", TimeType.Hour)
                    .Add("hr", TimeType.Hour)
                    .Add("hour", TimeType.Hour)
                End With

                Dim anIndex As Integer
                Dim tValue As TimeType
                ' A unit key matches if it appears anywhere in the lowered text. Longer keys are
                ' tried first, so "minutes" is a minute and not the "s" of a second.
                For Each tKey As String In KnownSuffixes.Keys.OrderByDescending(Function(k) k.Length)
                    ' Like with *key* is a substring test. Example: "half a second" contains no
                    ' "millisecond" but does contain "second", so the unit is seconds.
                    If lowerValue Like String.Format("*{0}*", tKey) Then
                        delimiter = tKey
                        tValue = KnownSuffixes(tKey)
                        Exit For
                    End If
                Next

                ' The prefix is everything before the first occurrence of the chosen unit key.
                ' For "2 min", the prefix is "2 ", which parses to 2, and the result is 2 minutes
                ' before clamping. Text with no unit is all prefix, in milliseconds.
                anIndex = lowerValue.IndexOf(delimiter)
                Dim prefix As String = If(anIndex < 0, value, value.Substring(0, anIndex))
                ' Example: for "Half a second" the prefix "Half a " trims and lowers to "half a",
                ' giving 0.5 and so 500 ms.
                numeric_prefix = Import_DelayCaption_Prefix(prefix)

                Select Case tValue
                    Case TimeType.Millisecond
                        result = TimeSpan.FromMilliseconds(numeric_prefix)
                    Case TimeType.Second
                        result = TimeSpan.FromSeconds(numeric_prefix)
                    Case TimeType.Minute
                        result = TimeSpan.FromMinutes(numeric_prefix)
                    Case TimeType.Hour
                        result = TimeSpan.FromHours(numeric_prefix)
                End Select

            End If

            ' Example: "1 hour" computes 3600000 ms and becomes 60000; "0", or a prefix that
            ' parses to 0, becomes 1 ms.
            If result.TotalMilliseconds > 60000 Then
                result = TimeSpan.FromMilliseconds(60000)
            ElseIf result.TotalMilliseconds < 1 Then
                result = TimeSpan.FromMilliseconds(1)
            End If

            Return result
        End Function
#End Region

#Region " Shared Helper Methods "
        ''' <summary>
        ''' Turns the words before the unit into a multiplier: "a" or "an" gives 1, "half a" or
        ''' "half an" gives 0.5, "quarter of a" or "quarter of an" gives 0.25, and anything else is
        ''' parsed as a number. Double.TryParse sets the result to 0 when it fails, so text like
        ''' "several" yields 0 and the caller's clamp lifts it to 1 ms. The Else branch parses the
        ''' untrimmed value, and the default number style allows surrounding spaces.
        ''' </summary>
        Private Shared Function Import_DelayCaption_Prefix(value As String) As Double
            Dim result As Double = 1
            Dim trimValue As String = value.Trim
            trimValue = trimValue.ToLower

            Select Case trimValue
                Case "a", "an"
                    result = 1
                Case "half a", "half an"
                    result = 0.5
                Case "quarter of a", "quarter of an"
                    result = 0.25
                Case Else
                    Double.TryParse(value, result)
            End Select

            Return result
        End Function
#End Region

    End Class
End Namespace
