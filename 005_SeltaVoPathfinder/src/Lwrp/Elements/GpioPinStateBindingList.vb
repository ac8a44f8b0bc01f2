Namespace Lwrp.Elements
  Public Class GpioPinStateBindingList
    Inherits ComponentModel.NotifyingList(Of GpioPinState)

    ''' <summary>
    ''' Replaces all the pins starting at startingPin with the values of Value. If the match is longer than the collection then extra members of the string
    ''' are added as new GpioPins at the appropriate place.
    ''' </summary>
    ''' <param name="value">A string with the GpioPinStates for setting the collection.</param>
    ''' <param name="startingPin">The index within the collection to start setting GpioPinState values.</param>
    ''' <remarks></remarks>
    Public Sub ReplacePins(value As String, Optional ByVal startingPin As Integer = 0)
      Dim working = value
      If startingPin = 0 OrElse startingPin < Count Then
        For index As Integer = 0 To value.Count - 1
          Dim posInList As Integer = index + startingPin
          If posInList >= Count Then
            Dim addingPin As New GpioPinState((posInList + 1).ToString)
            addingPin.PinState = value.Substring(index, 1)
            Add(addingPin)
          Else
            Me(posInList).PinState = value.Substring(index, 1)
          End If
        Next
      End If
    End Sub

    Public Overrides Function ToString() As String
      Return ToString(Me)
    End Function

    ''' <summary>
    ''' Pins are concatenated in list order.
    ''' </summary>
    Public Shared Overloads Function ToString(ByVal source As GpioPinStateBindingList) As String
      Dim returnValue As String = String.Empty
      For Each pinState In source
        returnValue += pinState.ToString
      Next
      Return returnValue
    End Function

    Public Shared Operator <>(ByVal listOne As GpioPinStateBindingList, ByVal listTwo As GpioPinStateBindingList) As Boolean
      Return Not listOne = listTwo
    End Operator

    ''' <summary>
    ''' The lists are equal only when the counts match and every PinState matches at the same index.
    ''' The loop stops at the first difference.
    ''' </summary>
    Public Shared Operator =(ByVal listOne As GpioPinStateBindingList, ByVal listTwo As GpioPinStateBindingList) As Boolean
      Dim retValue As Boolean = listOne.Count = listTwo.Count
      For index As Integer = 0 To listOne.Count - 1
        If Not retValue Then Exit For
        retValue = retValue And listOne.Item(index).PinState = listTwo.Item(index).PinState
      Next
      Return retValue
    End Operator

    Public Shared Function GetPinStateBindingList(ByVal value As String) As GpioPinStateBindingList
      Dim pin As GpioPinState
      Dim bindingList As New GpioPinStateBindingList
      For index As Integer = 0 To (value.Length - 1)
        pin = New GpioPinState((index + 1).ToString)
        pin.PinState = value.Substring(index, 1)
        bindingList.Add(pin)
      Next
      Return bindingList
    End Function

  End Class

End Namespace
