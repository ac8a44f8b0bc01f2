Namespace Lwrp.Elements

''' <summary>
''' Items are looked up through an index on PortId, which the constructor registers.
''' </summary>
Public Class LwrpIndexedElementList(Of T As {New, ILwrpIndexedElement})
    Inherits Sap2.SapObjectList(Of T)
    Implements ILwrpIndexedElementList

#Region " Constants & Statics "

#End Region

#Region " Properties "
    Default Public Overloads Property Item(identifier As String) As T
        Get
            Return GetItem(Me, identifier)
        End Get
        Set(value As T)
            ' Replacement happens only when an item with this identifier already exists and its
            ' removal succeeds. Otherwise the assignment does nothing. The new item keeps its own
            ' PortId; identifier only selects what is removed.
            Dim myItemThatKnowsItsOwnName = GetItem(identifier)
            If myItemThatKnowsItsOwnName IsNot Nothing Then
                If TryRemove(myItemThatKnowsItsOwnName, Nothing) Then
                    TryAdd(value, Nothing)
                End If
            End If
        End Set
    End Property
#End Region

#Region " Constructors "

    Sub New()
        Me.AddIndex(LwrpIndexedElement.sm_PortId_PropertyName)
    End Sub

#End Region

#Region " Methods "

#Region " Inherits & Overloads "
    ''' <summary>
    ''' Creates an sap Object Of the type contained by this list
    ''' </summary>
    ''' <param name="identifier">The identifier of the object to create</param>
    ''' <returns>a new Sap Object which can be added to the list</returns>
    Public Overridable Function CreateItem_Object(identifier As String) As Object Implements ILwrpIndexedElementList.CreateItem
        ' Creates the item only. It is not added to this list.
        Return CreateItem(identifier)
    End Function
    ''' <summary>
    ''' Get an existng object From this list if it exists 
    ''' </summary>
    ''' <param name="identifier">The identifier Of the object to retrieve from the list</param>
    ''' <returns>the object which matches the identifier</returns>
    Public Overloads Function GetItem_Object(identifier As String) As Object Implements ILwrpIndexedElementList.GetItem
        Return GetItem(Me, identifier)
    End Function
#End Region

    Public Overloads Function ContainsItem(identifier As String) As Boolean
        Return ContainsItem(Me, identifier)
    End Function
    Public Overloads Function GetItem(identifier As String) As T
        Return GetItem(Me, identifier)
    End Function
    Public Overrides Function ToString() As String
        Return ToString(Me)
    End Function
    Public Overloads Function ToString(identifier As String) As String
        Return ToString(Me, identifier)
    End Function
    Public Overloads Function ToString(item As T) As String
        Return ToString(Me, item)
    End Function


    ''' <summary>
    '''   Creates an sap Object Of the type contained by this list
    ''' </summary>
    ''' <param name="identifier">The identifier of the object to create</param>
    ''' <returns>a new Sap Object which can be added to the list</returns>
    Public Overloads Shared Function CreateItem(identifier As String) As T
        ' The New constraint on T allows construction here, and PortId is the only member set.
        Dim myObjectValue As New T
        myObjectValue.PortId = identifier
        Return myObjectValue
    End Function
    ''' <summary>
    ''' Check if an item exists in the list
    ''' </summary>
    ''' <param name="identifier">Th identifier of the item to check for</param>
    ''' <returns>true if there already is an item which contains that identifier, else false</returns>
    Public Overloads Shared Function ContainsItem(ByRef source As LwrpIndexedElementList(Of T),
                                         identifier As String) _
                                         As Boolean
        Return GetItem(source, identifier) IsNot Nothing
    End Function
    ''' <summary>
    ''' Gets an object of the type defined from the list
    ''' </summary>
    ''' <param name="identifier">The identifier of the object to retrieve</param>
    ''' <returns>the sap object which matches the identifier</returns>
    ''' <remarks>returns nothing when the identifier was not found or none is provided</remarks>
    Public Overloads Shared Function GetItem(ByRef source As LwrpIndexedElementList(Of T),
                                        identifier As String) _
                                        As T
        Dim myReturn As Object
        Dim myReturnVal As T = Nothing
        ' Returns Nothing when no item has this PortId.
        myReturn = source.FindItemByIndex(LwrpIndexedElement.sm_PortId_PropertyName, identifier)
        If myReturn IsNot Nothing Then
            myReturnVal = CType(myReturn, T)
        End If
        Return myReturnVal
    End Function
    ''' <summary>
    ''' Creates a string such that it contains information for each element contained by this list
    ''' </summary>
    ''' <param name="identifier">The identifier Of an element in the list to convert to a string</param>
    ''' <returns>a string contains a single element which matches the identifier provided or empty if nothing found</returns>
    Public Overloads Shared Function ToString(ByRef source As LwrpIndexedElementList(Of T),
                                               identifier As String) As String
        Dim myReturn As String = String.Empty
        Dim myInstance = source.GetItem(identifier)
        ' Returns an empty string when no item matches the identifier.
        If source.Contains(myInstance) Then
            myReturn = myInstance.ToString
        End If
        Return myReturn
    End Function
    Public Overloads Shared Function ToString(ByRef source As LwrpIndexedElementList(Of T),
                                              target As T) As String
        Dim myReturn As String = String.Empty
        If source.Contains(target) Then
            myReturn = target.ToString
        End If
        Return myReturn
    End Function


    ''' <summary>
    ''' Creates a string such that it contains information for each element contained by this list
    ''' </summary>
    Public Overloads Shared Function ToString(source As LwrpIndexedElementList(Of T)) As String
        Dim myReturn As String = ""
        ' Each element's ToString ends with CRLF, so the result has one line per element.
        For Each element As T In source
            myReturn &= element.ToString
        Next
        Return myReturn
    End Function
    Public Shared Operator <>(listOne As LwrpIndexedElementList(Of T), listTwo As LwrpIndexedElementList(Of T)) As Boolean
        Return Not (listOne = listTwo)
    End Operator
    Public Shared Operator =(listOne As LwrpIndexedElementList(Of T), listTwo As LwrpIndexedElementList(Of T)) As Boolean
        ' Both lists must be non-null. Items are compared by position, in a snapshot of each list
        ' (the lists have no positional indexer: an Integer binds to the identifier indexer).
        Dim itemsOne As T() = listOne.ToArray()
        Dim itemsTwo As T() = listTwo.ToArray()
        Dim myHasEveryElementChanged = itemsOne.Length = itemsTwo.Length
        For index = 0 To itemsOne.Length - 1
            If myHasEveryElementChanged Then
                myHasEveryElementChanged = myHasEveryElementChanged AndAlso itemsOne(index).Equals(itemsTwo(index))
            Else
                Exit For
            End If
        Next
        Return myHasEveryElementChanged
    End Operator

#End Region

End Class
End Namespace
