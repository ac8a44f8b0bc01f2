' Describes one trait of a factor type, built either from an id with placeholder fields or from
' the first row of a CachedGetList whose headers are matched without regard to case. Both paths
' end in SetupDefault, which derives DefaultValue from Value. StackingEventFactorBase passes each
' trait's Name and DefaultValue to SetTrait when a factor is built from its type.
Imports SeltaVo.Pathfinder.Net.Sap

Namespace File.StackingEvents

    Public Structure StackingEventFactorTrait

#Region "Members"
        Public ParentID As Integer
        Public Avail As Integer
        Public ID As Integer
        Public Caption As String
        Public Description As String
        Public Role As StackingEventFactorTypeRole
        Public Name As String
        ''' <summary>
        ''' Allowed values, split from the comma-separated Value column with empty entries dropped,
        ''' so "a,,b" gives {"a", "b"}; the first entry decides DefaultValue.
        ''' </summary>
        Public Value As String()
        Public Func As Boolean
        Public Excl As String()
        Public Rely As String()
        'the only one to add:
        Public DefaultValue As String
#End Region
#Region "Methods"
        ''' <summary>
        ''' Arrays start empty rather than Nothing, so SetupDefault finds no entries and leaves
        ''' DefaultValue as an empty string.
        ''' </summary>
        Public Sub New(id As Integer, Optional parentId As Integer = -1)
            Me.ParentID = parentId
            Me.Avail = 0
            Me.ID = id
            Me.Caption = "UnassignedName"
            Me.Description = ""
            Me.Role = StackingEventFactorTypeRole.B
            Me.Name = ""
            Me.Value = {}
            Me.Func = False
            Me.Excl = {}
            Me.Rely = {}
            Me.SetupDefault()
        End Sub
        ''' <summary>
        ''' Reads only row 0; with no rows the placeholder from New(-1, parentId) is returned
        ''' unchanged. The Name or Caption column fills Caption while XMLName fills Name, and
        ''' Integer.Parse or Boolean.Parse throw on text they cannot read.
        ''' </summary>
        Public Shared Function Ingest_FromCachedGetList(source As CachedGetList, Optional parentId As Integer = -1) As StackingEventFactorTrait
            Dim Qreturn As New StackingEventFactorTrait(-1, parentId)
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
                            Qreturn.Caption = tmpString
                        Case "Description".ToLower
                            Qreturn.Description = tmpString
                        Case "Type".ToLower, "Role".ToLower
                            Select Case tmpString.ToLower
                                Case "Q".ToLower
                                    Qreturn.Role = StackingEventFactorTypeRole.Q
                                Case "A".ToLower
                                    Qreturn.Role = StackingEventFactorTypeRole.A
                                Case "B".ToLower
                                    Qreturn.Role = StackingEventFactorTypeRole.B
                                ' Any letter other than Q, A or B leaves Role as it was, which is
                                ' B unless an earlier Type or Role column changed it.
                                Case Else
                                    Exit Select
                            End Select
                        Case "XMLName".ToLower
                            Qreturn.Name = tmpString
                        Case "Value".ToLower
                            Qreturn.Value = tmpString.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                        Case "Func".ToLower
                            Qreturn.Func = Boolean.Parse(tmpString)
                        Case "Excl".ToLower
                            Qreturn.Excl = tmpString.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                        Case "Rely".ToLower
                            Qreturn.Rely = tmpString.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                        Case Else
                            Exit Select
                    End Select
                Next
                ' Run again because the Value column may have replaced the empty array the
                ' constructor saw.
                Qreturn.SetupDefault()
            End If
            Return Qreturn
        End Function
        Private Sub SetupDefault()
            Me.DefaultValue = ""
            ' Only a first entry equal to No Change in any casing sets a default, always in this
            ' casing: {"no change", "On"} gives "No Change", while {"On", "Off"} gives an empty
            ' string.
            If Me.Value.Count > 0 Then
                If Me.Value.First.ToLower = "No Change".ToLower Then
                    Me.DefaultValue = "No Change"
                End If
            End If
        End Sub
#End Region

    End Structure
End Namespace
