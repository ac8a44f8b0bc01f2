' Holds a named group of stacking events that can be disabled, saved to and loaded from XML,
' cloned and copied as text. Setters go through OnPropertyChanged, which restamps LastModified and
' raises PropertyChanged. Changes in m_StackingEvents arrive via StackingEvents_ListChanged and
' OnListChanged, which restamp it and raise ListItemChanged. ToXML fills an embedded template and
' Ingest_FromXML reads elements back by lower-cased name; the file, paste, copy and clone methods
' build on these two. Since most changes restamp LastModified, a loader that restores a saved
' Version must do so after its last change.
Imports System.Xml.Linq
Imports System.IO
Imports System.Reflection
Imports System.ComponentModel

Namespace File.StackingEvents
  Public Class StackingEventGroup
    Implements IStackingEventBase, INotifyPropertyChanged, IStackingEventUniqueListHost
    Public Const Default_FileExtension As String = ".xml"

#Region "Member Variables"

    Protected m_Name As String = "New Group"

    Protected m_Description As String = ""

    Protected m_LastModified As DateTimeOffset

    Protected m_Disabled As Boolean = False

    Private m_SaveLocation As Uri

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region
#Region "Notification Events"

    Public Event ListItemChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)

    Private WithEvents m_StackingEvents As StackingEventUniqueList(Of StackingEvent, StackingEventGroup)

    ' Child objects (or more likely their properties within this class) raised NotifyPropertyChanged event, call OnPropertyChanged event so that property change of children moves further up the chain to where attached during inflation
    Protected Sub OnPropertyChanged(ByVal e As System.ComponentModel.PropertyChangedEventArgs)
      ' Set_LastModified raises a LastModified change itself, so skipping that name stops the two
      ' methods from calling each other forever.
      If Not e.PropertyName = "LastModified" Then Me.Set_LastModified()
      RaiseEvent PropertyChanged(Me, e)
    End Sub
    Friend Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs) Implements IStackingEventUniqueListHost.OnListChanged
      Set_LastModified()
      RaiseEvent ListItemChanged(Me, e)

    End Sub


    Friend Sub StackingEvents_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles m_StackingEvents.ListChanged
      OnListChanged(e)
    End Sub

    Friend Sub OnListPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles m_StackingEvents.PropertyChanged
      ' Only Count is forwarded, renamed to match the StackingEvents_Count property; like any
      ' other change it restamps LastModified.
      If e.PropertyName = "Count" Then OnPropertyChanged(New PropertyChangedEventArgs("StackingEvents_Count"))
    End Sub
#End Region

#Region "Text Properties"
    Public Property Name As String
      Get
        Return m_Name
      End Get
      Set(ByVal value As String)
        Dim rename As String = ""
        ' When StackingEventBase.ValidName returns False, the name it wrote into rename is stored
        ' instead; the change is raised even when the name is unchanged.
        m_Name = If(StackingEventBase.ValidName(value, rename),
                value,
                rename)

        OnPropertyChanged(New PropertyChangedEventArgs("Name"))
      End Set
    End Property

    Public Property Description As String Implements IStackingEventBase.Description
      Get
        Return m_Description
      End Get
      Set(ByVal value As String)
        Dim reDesc As String = ""
        m_Description = If(StackingEventBase.ValidDescription(value, reDesc),
                        value,
                        reDesc)

        OnPropertyChanged(New PropertyChangedEventArgs("Description"))
      End Set
    End Property


    ''' <summary>
    ''' Set only by Set_LastModified, or written straight to the field by Ingest_FromXML so that no
    ''' restamp happens.
    ''' </summary>
    Public ReadOnly Property LastModified As DateTimeOffset
      Get
        Return m_LastModified
      End Get
    End Property
#End Region

#Region "State Properties"
    Public Property Disabled As Boolean
      Get
        Return m_Disabled
      End Get
      Set
        m_Disabled = Value
        OnPropertyChanged(New PropertyChangedEventArgs("Disabled"))
        OnPropertyChanged(New PropertyChangedEventArgs("Enabled"))
      End Set
    End Property


    Public Property Enabled As Boolean
      Get
        Return Not Disabled
      End Get
      Set
        ' Goes through the Disabled setter, which already raises both names, so listeners get each
        ' name twice.
        Disabled = Not Value
        OnPropertyChanged(New PropertyChangedEventArgs("Enabled"))
        OnPropertyChanged(New PropertyChangedEventArgs("Disabled"))
      End Set
    End Property
#End Region

    Public Property SaveLocation As Uri
      Get
        Return m_SaveLocation
      End Get
      Set
        m_SaveLocation = Value
        OnPropertyChanged(New PropertyChangedEventArgs("SaveLocation"))
      End Set
    End Property

#Region "Stacking Events"
    Public ReadOnly Property StackingEvents As StackingEventUniqueList(Of StackingEvent, StackingEventGroup)
      Get
        Return m_StackingEvents
      End Get
    End Property
    Public ReadOnly Property StackingEvents_Count As Integer
      Get
        Return Me.m_StackingEvents.Count
      End Get
    End Property
#End Region


#Region "Construct/Inflate/Deflate"
    Public Sub New()
      m_StackingEvents = New StackingEventUniqueList(Of StackingEvent, StackingEventGroup)(Me)
      ' Placeholder until a file path is set; ToXML never writes it.
      m_SaveLocation = New Uri("file://New_StackingEvent_Group")
      Me.Set_LastModified()
    End Sub
    Public Sub Set_LastModified(Optional Value As DateTimeOffset = Nothing) Implements IStackingEventBase.Set_LastModified
      ' Nothing is the default DateTimeOffset, so both an omitted argument and an explicit
      ' DateTimeOffset.MinValue give the current time.
      If Value = Nothing Then
        m_LastModified = DateTimeOffset.Now
      Else
        m_LastModified = Value
      End If
      OnPropertyChanged(New PropertyChangedEventArgs("LastModified"))
    End Sub
    Public Function UniqueItemName(ByRef sender As IStackingEventUniqueListItem, nameToValidate As String, Optional ByRef conformedName As String = "") As Boolean Implements IStackingEventUniqueListHost.UniqueItemName
      ' sender is unused; the list alone decides uniqueness and returns any conformed name in
      ' conformedName.
      Return m_StackingEvents.UniqueName(nameToValidate, conformedName)
    End Function
    Public Function Clone() As Object Implements IStackingEventBase.Clone
      Return Clone(Me)
    End Function
    Public Function CloneGroup() As StackingEventGroup
      Return Clone(Me)
    End Function
    Public Function ToXML() As XElement Implements IStackingEventBase.ToXML
      Return ToXML(Me)
    End Function
    Public Function ToCopy() As String Implements IStackingEventBase.ToCopy
      Return ToCopy({Me})
    End Function
    Public Shared Function Ingest_FromFile(source As FileInfo) As StackingEventGroup
      Dim xe As XElement, message As String = ""
      ' A load failure is not thrown. The caller gets a placeholder group named
      ' "Ingest_From_File_Failed" whose description holds the path and the failure, and never Nothing.
      Try
        xe = XElement.Load(source.FullName)
      Catch ex As Exception
        xe = Nothing
        message = String.Format("{0}{3}File path: {1}{3}Failure: {2}",
                                                    "Ingest from Stacking Event Group file has failed:",
                                                    source.FullName,
                                                    ex.Message,
                                                    ControlChars.CrLf)
      End Try
      If xe Is Nothing Then
        Dim d As New StackingEventGroup
        d.Name = "Ingest_From_File_Failed"
        d.Description = String.Format("file://{0}{1}{2}", source.FullName, ControlChars.CrLf, message)
        Return d
      Else
        Dim g As StackingEventGroup = Ingest_FromXML(xe)
        ' Adding the events and setting SaveLocation restamp LastModified to now, so the Version
        ' read from the file is put back afterwards.
        g.SaveLocation = New Uri(String.Format("file://{0}", source.FullName))
        Dim stamp As DateTimeOffset
        ' When Version is absent or unparsable, LastModified stays at the moment SaveLocation was
        ' set; DateTimeOffset.TryParse keeps any offset in the text.
        If xe.Element("Version") IsNot Nothing AndAlso DateTimeOffset.TryParse(xe.Element("Version").Value, stamp) Then g.Set_LastModified(stamp)

        Return g
      End If
    End Function
    ''' <summary>
    ''' Builds a group from the children of source, whose own name is not checked. Child names match
    ''' case-insensitively and unknown ones are skipped. Boolean.Parse throws on a Disabled value
    ''' other than True or False, and EventGroup children are added in document order.
    ''' </summary>
    Public Shared Function Ingest_FromXML(source As XElement) As StackingEventGroup
      Dim grp As New StackingEventGroup, item As StackingEvent, itemType As String, xe As XElement

      With grp

        For Each xe In source.Elements

          itemType = xe.Name.ToString.ToLower

          Select Case itemType
            Case "name"
              .Name = xe.Value

            Case "description"
              .Description = xe.Value

            Case "disabled"
              .Disabled = Boolean.Parse(xe.Value)

            Case "eventgroup"
              item = StackingEvent.Ingest_FromXML(xe)
              If item IsNot Nothing Then .StackingEvents.Add(item)

            Case "version"
              Dim tmp As DateTime
              If Date.TryParse(xe.Value, tmp) Then
                ' Any Name, Description, Disabled or EventGroup element after Version restamps
                ' this again, so the value survives only when Version comes last among them.
                .m_LastModified = CType(tmp, DateTimeOffset)
              End If

          End Select

        Next

      End With
      Return grp
    End Function

    ''' <summary>
    ''' Parses each &lt;StackEvent&gt;...&lt;/StackEvent&gt; fragment of free text in order,
    ''' skipping the text between fragments. Only the exact opening tag without attributes is found,
    ''' and XElement.Parse throws on a malformed fragment because nothing catches it here.
    ''' </summary>
    Public Shared Function Ingest_FromPaste(source As String) As StackingEventGroup()
      'Mine string for groups
      Dim startPos As Integer,
        stopPos As Integer,
        subString As String,
        workingString As String = source,
        workingList As New List(Of StackingEventGroup),
        item As StackingEventGroup

      While workingString.Contains("<StackEvent>")
        startPos = workingString.IndexOf("<StackEvent>")

        stopPos = 0

        If workingString.IndexOf("</StackEvent>", startPos) >= 0 Then

          stopPos = workingString.IndexOf("</StackEvent>", startPos)
          stopPos += "</StackEvent>".Length

          subString = workingString.Substring(startPos, stopPos - startPos)

          item = StackingEventGroup.Ingest_FromXML(XElement.Parse(subString))

          If item IsNot Nothing Then workingList.Add(item)

        End If
        ' With no closing tag, stopPos becomes Length-1 and the test below empties workingString:
        ' for 'ab<StackEvent>', Length 14 gives stopPos 13, and 13 < 13 fails. After a parsed
        ' fragment, searching resumes at its end.
        If stopPos <= 0 Then stopPos = workingString.Length - 1

        If stopPos < workingString.Length - 1 Then
          workingString = workingString.Substring(stopPos)
        Else
          workingString = ""
        End If
      End While

      Return workingList.ToArray
    End Function
    ''' <summary>
    ''' Loads the embedded template on every call. It must hold an EventGroup element with an
    ''' element before it, or the lookups below throw; when Description is empty, whatever the
    ''' template holds for Description stays.
    ''' </summary>
    Public Shared Function ToXML(source As StackingEventGroup) As XElement
      Dim xd As XDocument,
        xe As XElement

      Using xr As New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("SeltaVo.Pathfinder.File.StackingEventGroup-Template.xml"))
        xd = XDocument.Parse(xr.ReadToEnd())
      End Using

      xe = xd.Root

      With xe
        .SetElementValue("Name", source.Name)
        If Not source.Description = String.Empty Then .SetElementValue("Description", source.Description)
        .SetElementValue("Disabled", source.Disabled)

        ' The placeholder marks where events go: the element before it becomes the anchor, the
        ' placeholder is removed, and each event is added after the anchor, which then moves to
        ' the added event to keep list order. Siblings Disabled, EventGroup, Version with events
        ' A, B give Disabled, A, B, Version.
        Dim groupBase = .Element("EventGroup"), insertionPoint = groupBase.ElementsBeforeSelf.Last

        groupBase.Remove()

        For Each item In source.StackingEvents
          insertionPoint.AddAfterSelf(StackingEvent.ToXML(item))
          insertionPoint = insertionPoint.ElementsAfterSelf.First
        Next

        ' Written in the current culture's format, which both ingest methods parse back with
        ' culture-sensitive TryParse.
        .SetElementValue("Version", source.LastModified.ToString)

      End With
      Return xe
    End Function

    ''' <summary>
    ''' The copy shares SaveLocation, gets each event through CloneEvent, and ends with a fresh
    ''' LastModified rather than the source's.
    ''' </summary>
    Public Shared Function Clone(ByRef source As StackingEventGroup) As StackingEventGroup
      Dim target As New StackingEventGroup,
        element1 As StackingEvent

      With target
        .Name = source.Name
        .Description = source.Description
        .Disabled = source.Disabled
        .SaveLocation = source.SaveLocation

        For Each item In source.StackingEvents
          element1 = item.CloneEvent
          .StackingEvents.Add(element1)
        Next

        .Set_LastModified()

      End With
      Return target
    End Function
    ''' <summary>
    ''' Each group's XML is followed by CR LF; an empty array gives an empty string.
    ''' </summary>
    Public Shared Function ToCopy(ByRef sources As StackingEventGroup()) As String
      Dim target As String = ""
      For Each member As StackingEventGroup In sources
        target += ToXML(member).ToString
        target += Char.ConvertFromUtf32(13) & Char.ConvertFromUtf32(10)
      Next
      Return target
    End Function
#End Region
  End Class
End Namespace
