Imports System.ComponentModel

Namespace File.StackingEvents
    ''' <summary>
    ''' A binding list of stacking-event items whose names are unique within it. Items added take
    ''' the list's host as their Parent (and a conformed name when theirs is taken); items removed
    ''' lose it. Count changes are raised as PropertyChanged.
    ''' </summary>
    Public Class StackingEventUniqueList(Of TItem As StackingEventBase, THost As IStackingEventUniqueListHost)
        Inherits BindingList(Of TItem)
        Implements INotifyPropertyChanged

        Private ReadOnly m_Host As THost

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New(host As THost)
            m_Host = host
        End Sub

        Public Function GetItem(name As String) As TItem
            Return Me.FirstOrDefault(Function(item) item.Name = name)
        End Function

        Public Overloads Function Contains(name As String) As Boolean
            Return GetItem(name) IsNot Nothing
        End Function

        ''' <summary>
        ''' True when no item holds the name; otherwise conformedName is the name with the first
        ''' free "_n" suffix.
        ''' </summary>
        Public Function UniqueName(name As String, ByRef conformedName As String) As Boolean
            Dim suffix As Integer = 1
            conformedName = name
            While Contains(conformedName)
                suffix += 1
                conformedName = String.Format("{0}_{1}", name, suffix)
            End While
            Return conformedName = name
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As TItem)
            Dim conformedName As String = ""
            If Not UniqueName(item.Name, conformedName) Then item.Name = conformedName
            MyBase.InsertItem(index, item)
            item.Parent = m_Host
            OnCountChanged()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item As TItem = Me(index)
            MyBase.RemoveItem(index)
            item.Parent = Nothing
            OnCountChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            Dim removed As TItem() = Me.ToArray()
            MyBase.ClearItems()
            For Each item As TItem In removed
                item.Parent = Nothing
            Next
            OnCountChanged()
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As TItem)
            Dim previous As TItem = Me(index)
            MyBase.SetItem(index, item)
            previous.Parent = Nothing
            item.Parent = m_Host
        End Sub

        Private Sub OnCountChanged()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Count"))
        End Sub
    End Class
End Namespace
