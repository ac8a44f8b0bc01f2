' Represents a qualifier of a StackingEvent: a typed item with name, description, disabled flag, a
' Negation flag exposed inversely as DesiredState, and free-form traits read and written through
' GetTrait and SetTrait. Its role is fixed as Qualifier, and its Index is its position in the
' parent event's Qualifiers list. ToXML writes an element named after the type with the fixed
' fields, State and the traits, and Ingest_FromXML reads that shape back. Copying wraps qualifiers
' in a temporary StackingEvent, and pasting takes them back out of the first parsed event.
Imports System.Xml.Linq
Imports System.ComponentModel

Namespace File.StackingEvents
  Public Class StackingEventQualifier
    Inherits StackingEventFactorBase

    Protected l_Negation As Boolean

    Public Overrides ReadOnly Property Index As Integer
      Get
        Dim i As Integer = -1
        If Me.Parent IsNot Nothing Then
          ' Returns -1 without a parent or when the parent's list lacks this item; DirectCast
          ' throws if the parent is not a StackingEvent.
          i = DirectCast(Me.Parent, StackingEvent).Qualifiers.IndexOf(Me)
        End If
        Return i
      End Get
    End Property

    Public Overrides ReadOnly Property Role As StackingEventFactorBaseRole
      Get
        Return StackingEventFactorBaseRole.Qualifier
      End Get
    End Property

    Public Overrides Property FullRole As StackingEventFactorFullRole
      Get
        Return StackingEventFactorFullRole.Qualifier
      End Get
      Set(ByVal value As StackingEventFactorFullRole)
        ' Can't change qualfier role
      End Set
    End Property

    Public Property DesiredState As Boolean
      Get
        Return Not Me.l_Negation
      End Get
      Set(ByVal value As Boolean)
        ' Stored inverted in l_Negation; either setter raises both names because each property
        ' mirrors the other.
        Me.l_Negation = Not value
        OnPropertyChanged(New PropertyChangedEventArgs("DesiredState"))
        OnPropertyChanged(New PropertyChangedEventArgs("Negation"))
      End Set
    End Property
    Public Property Negation As Boolean
      Get
        Return l_Negation
      End Get
      Set(ByVal value As Boolean)
        l_Negation = value
        OnPropertyChanged(New PropertyChangedEventArgs("Negation"))
        OnPropertyChanged(New PropertyChangedEventArgs("DesiredState"))
      End Set
    End Property

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(Type As String)
      MyBase.New(Type)
    End Sub

    Public Sub New(xmlElementName As String, ByRef typesList As List(Of StackingEventFactorType))
      MyBase.New(xmlElementName, typesList)
    End Sub

    Public Overrides Function ToXML() As XElement
      Dim xml As XElement
      xml = StackingEventQualifier.ToXML(Me)

      Return xml
    End Function
    Public Overrides Function Clone() As Object
      Return Clone(Me)
    End Function
    Public Function CloneQualifier() As StackingEventQualifier
      Return Clone(Me)
    End Function
    Public Overrides Function CloneFactor() As IStackingEventFactor
      Return Clone(Me)
    End Function
    Public Overrides Function ToCopy() As String
      Dim str As String,
        SEQs() As StackingEventQualifier = {Me},
        xe As XElement

      xe = StackingEventQualifier.ToCopy(SEQs)
      str = xe.ToString

      Return str
    End Function

    ''' <summary>
    ''' Copies the fixed fields, DesiredState, the type and each trait that GetTraits("*") returns
    ''' with its value, then stamps LastModified to now.
    ''' </summary>
    Public Overloads Shared Function Clone(source As StackingEventQualifier) As StackingEventQualifier
      Dim target As New StackingEventQualifier, trait As String

      With target
        .Name = source.Name
        .Description = source.Description
        .Disabled = source.Disabled
        .DesiredState = source.DesiredState
        .strType = source.Type

        For Each trait In source.GetTraits("*")
          .SetTrait(trait, source.GetTrait(trait))
        Next

        .Set_LastModified()

      End With
      Return target
    End Function
    Public Shared Sub AddToParent(ByRef parent As StackingEvent, ByRef qualifier As StackingEventQualifier, Optional index As Integer = -1)
      If parent IsNot Nothing Then
        If qualifier IsNot Nothing Then
          ' An index below zero or past the last position appends; otherwise Insert places it
          ' there. With 3 qualifiers, index 2 inserts before the last one and index 3 appends. A
          ' Nothing parent or qualifier is ignored.
          If index < 0 OrElse index > parent.Qualifiers.Count - 1 Then
            parent.Qualifiers.Add(qualifier)
          Else
            parent.Qualifiers.Insert(index, qualifier)
          End If
        End If
      End If
    End Sub

    Public Shared Function Ingest_FromPaste(source As String) As List(Of StackingEventQualifier)

      Dim target As New List(Of StackingEventQualifier)
      '  Parse out the list, but don't include the container SE
      Dim events As StackingEvent() = StackingEvent.Ingest_FromPaste(source)

      ' Only the first pasted event counts, and its qualifiers are taken only when its
      ' ActionsIfMet is not Nothing; any other events are dropped, and otherwise an empty list
      ' comes back.
      If events.Count > 0 Then
        Dim host As StackingEvent = events.First
        If host IsNot Nothing AndAlso host.ActionsIfMet IsNot Nothing Then
          For Each actionQualifier In host.Qualifiers
            target.Add(actionQualifier)
          Next
        End If
      End If
      Return target
    End Function

    ''' <summary>
    ''' The element name becomes the type, with PanelButton read as UserButton. Known children match
    ''' case-insensitively and State sets DesiredState; any other child is stored as a trait under
    ''' its original-case name. Boolean.Parse throws on a Disabled or State value other than True or
    ''' False.
    ''' </summary>
    Public Shared Function Ingest_FromXML(source As XElement) As StackingEventQualifier

      Dim parsedElementName As String = source.Name.ToString, item As StackingEventQualifier, xe As XElement, trait As String
      Select Case parsedElementName
        Case "PanelButton"
          parsedElementName = "UserButton"
      End Select

      item = New StackingEventQualifier(parsedElementName)

      With item

        For Each xe In source.Elements
          trait = xe.Name.ToString.ToLower

          Select Case trait
            Case "name"
              .Name = xe.Value

            Case "description"
              .Description = xe.Value

            Case "disabled"
              .Disabled = Boolean.Parse(xe.Value)

            Case "state"
              .DesiredState = Boolean.Parse(xe.Value)

            Case Else
              .SetTrait(xe.Name.ToString, xe.Value)

          End Select

        Next

      End With

      Return item

    End Function
    Public Overloads Shared Function ToXML(ByRef source As StackingEventQualifier) As XElement

      Dim xe As XElement = New XElement(source.strType), trait As String, value As String

      StackingEventFactorBase.UxTweaks_BeforeToXml(CType(source, IStackingEventFactor))

      With xe
        .SetElementValue("Name", source.Name)
        .SetElementValue("Description", source.Description)
        .SetElementValue("Disabled", source.Disabled)
        .SetElementValue("State", source.DesiredState.ToString)

        For Each item As String In source.GetTraits("*")
          Select Case item
            ' State is already written from DesiredState above, so traits named State or Negation
            ' are skipped; any other trait sharing a fixed element's name, such as Name,
            ' overwrites that element through SetElementValue.
            Case "State", "Negation"

            Case Else
              trait = item
              value = source.GetTrait(item)

              .SetElementValue(trait, value)

          End Select
        Next

      End With

      Return xe

    End Function

    ''' <summary>
    ''' Wraps clones of the qualifiers, in order, in a new empty StackingEvent and returns that
    ''' event's XML, so copied text is an event container. Cloning keeps the originals out of the
    ''' temporary event's list.
    ''' </summary>
    Public Overloads Shared Function ToCopy(ByRef sources() As StackingEventQualifier) As XElement
      Dim stackingEvent As New StackingEvent, xe As XElement
      For Each qualifier As StackingEventQualifier In sources
        stackingEvent.Qualifiers.Add(qualifier.CloneQualifier)
      Next
      xe = stackingEvent.ToXML

      Return xe

    End Function
  End Class
End Namespace
