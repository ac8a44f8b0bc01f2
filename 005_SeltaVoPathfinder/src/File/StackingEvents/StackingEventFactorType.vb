' Describes a factor type: id, name, description, role, XML element name and trait list, each held
' in a private field behind a plain property. A type comes from New(id) with placeholders or from
' the first row of a CachedGetList, and leaves as an XElement, that element's text, or a clone.
' StackingEventFactorBase takes from a list of these the first whose XmlElementName matches and
' whose Role fits the factor, then seeds the factor's traits from its Traits. Neither the XML nor
' the clone carries the traits.
Imports SeltaVo.Pathfinder.Net.Sap

Namespace File.StackingEvents

    ''' <summary>
    ''' Assignment copies the fields but not the list lstTraits points to. An instance made without
    ''' New(id) holds Nothing in lstTraits and every string field, so Traits returns Nothing until
    ''' it is assigned.
    ''' </summary>
    Public Structure StackingEventFactorType
        Implements ICloneable

#Region "Members"
        Private intAvail As Integer, intID As Integer, strName As String, strDescription As String, scrRole As StackingEventFactorTypeRole
        Private strXmlElementName As String, lstTraits As List(Of StackingEventFactorTrait)
#End Region

#Region "Properties"

        Public Property Avail As Integer
            Get
                Return intAvail
            End Get
            Set(value As Integer)
                intAvail = value
            End Set
        End Property

        Public Property ID As Integer
            Get
                Return intID
            End Get
            Set(value As Integer)
                intID = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return strName
            End Get
            Set(value As String)
                strName = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return strDescription
            End Get
            Set(value As String)
                strDescription = value
            End Set
        End Property

        ''' <summary>
        ''' StackingEventFactorBase compares this with the factor's own role, and an entry with B is
        ''' accepted whatever that role is.
        ''' </summary>
        Public Property Role As StackingEventFactorTypeRole
            Get
                Return scrRole
            End Get
            Set(value As StackingEventFactorTypeRole)
                scrRole = value
            End Set
        End Property

        ''' <summary>
        ''' The name StackingEventFactorBase matches element names against, and the value
        ''' RedefineFactorType stores as a factor's Type.
        ''' </summary>
        Public Property XmlElementName As String
            Get
                Return strXmlElementName
            End Get
            Set(value As String)
                strXmlElementName = value
            End Set
        End Property

        Public Property Traits As List(Of StackingEventFactorTrait)
            Get
                ' Returns the stored list itself, so adding to the result changes this type and
                ' every copy holding that list.
                Return lstTraits
            End Get
            Set(value As List(Of StackingEventFactorTrait))
                ' Refills the existing list instead of replacing it, so every copy sharing it sees
                ' the change. The incoming items are copied first, so assigning the getter's own
                ' list keeps its contents. A list is created when lstTraits was never created.
                Dim items As StackingEventFactorTrait() = value.ToArray()
                If lstTraits Is Nothing Then lstTraits = New List(Of StackingEventFactorTrait)
                lstTraits.Clear()
                For Each phh As StackingEventFactorTrait In items
                    lstTraits.Add(phh)
                Next
            End Set
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' Description and Role are not set here, so Description stays Nothing and Role keeps the
        ''' enum's zero value.
        ''' </summary>
        Public Sub New(id As Integer)
            Me.intAvail = 0
            Me.intID = id
            Me.strName = "Name_Not_Assigned"
            Me.strXmlElementName = "UnassignedType"
            Me.lstTraits = New List(Of StackingEventFactorTrait)
        End Sub

        ''' <summary>
        ''' Delegates to the shared Clone, so the copy gets a new, empty trait list.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return Clone(Me)
        End Function
        Public Function ToXML() As XElement
            Return ToXML(Me)
        End Function
        Public Function ToCopy() As String
            Return ToCopy(Me)
        End Function


        ''' <summary>
        ''' The type as an element whose children carry the columns Ingest_FromCachedGetList reads.
        ''' </summary>
        Public Shared Function ToXML(source As StackingEventFactorType) As XElement
            ' An enum given as XElement content is written by member name, such as Q, the letter
            ' Ingest_FromCachedGetList reads back. Traits are not written, so a round trip yields
            ' an empty trait list.
            Return New XElement("StackingEventFactorType", New XElement("Avail", source.Avail), New XElement("ID", source.ID),
                                New XElement("Name", source.Name), New XElement("Description", source.Description),
                                New XElement("Role", source.Role), New XElement("XMLName", source.XmlElementName))
        End Function

        Public Shared Function ToCopy(source As StackingEventFactorType) As String
            ' XElement.ToString indents by default, so the copied text spans several lines.
            Return ToXML(source).ToString()
        End Function

        Public Shared Function Clone(ByRef source As StackingEventFactorType) As StackingEventFactorType
            ' Keeps the same ID but builds a new empty list, so the clone shares no traits with
            ' the source; the ByRef parameter is only read.
            Dim Qreturn As New StackingEventFactorType(source.ID)
            Qreturn.intAvail = source.intAvail
            Qreturn.strName = source.strName
            Qreturn.strDescription = source.strDescription
            Qreturn.scrRole = source.scrRole
            Qreturn.strXmlElementName = source.strXmlElementName
            Return Qreturn
        End Function

        ''' <summary>
        ''' Reads only row 0 and never fills Traits. A B in the Type or Role column becomes the role
        ''' argument: with role Q a B row gives Role Q, and the default B changes nothing. Other
        ''' letters leave Role as New(-1) set it.
        ''' </summary>
        Public Shared Function Ingest_FromCachedGetList(source As CachedGetList, Optional role As StackingEventFactorTypeRole = StackingEventFactorTypeRole.B) As StackingEventFactorType
            Dim Qreturn As New StackingEventFactorType(-1)
            Dim tmpString As String, tmpDRow As DataRow, tmpInt As Integer

            If source.RowCount > 0 Then
                Dim columns As List(Of String) = source.GetHeaders
                tmpDRow = source.GetDataRows.Item(0)
                For Each phh As String In columns
                    ' IndexOf returns the first matching header, so a header listed twice makes
                    ' both passes read the first column's value.
                    tmpInt = columns.IndexOf(phh)
                    tmpString = tmpDRow(tmpInt).ToString
                    Select Case phh.ToLower
                        Case "Avail".ToLower
                            Qreturn.Avail = Integer.Parse(tmpString)
                        Case "ID".ToLower
                            Qreturn.ID = Integer.Parse(tmpString)
                        Case "Name".ToLower, "Caption".ToLower
                            Qreturn.Name = tmpString
                        Case "Description".ToLower
                            Qreturn.Description = tmpString
                        Case "Type".ToLower, "Role".ToLower
                            Select Case tmpString.ToLower
                                Case "Q".ToLower
                                    Qreturn.Role = StackingEventFactorTypeRole.Q
                                Case "A".ToLower
                                    Qreturn.Role = StackingEventFactorTypeRole.A
                                Case "B".ToLower
                                    Qreturn.Role = role
                                Case Else
                                    Exit Select
                            End Select
                        Case "XMLName".ToLower
                            Qreturn.XmlElementName = tmpString
                        Case Else
                            Exit Select
                    End Select
                Next
            End If
            Return Qreturn
        End Function


#End Region

    End Structure
End Namespace
