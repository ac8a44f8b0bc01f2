' VirtualIo keeps an ordered list of VirtualBaseIo items built from a comma-separated reference
' string. It rebuilds that string by joining the items in OrderIndex order, registers the list
' with the sub-object machinery and passes the list's add and remove events to the base handlers.
' VirtualSource is the source form: it reports IsSource true and IsDestination false. It also
' updates its name, description, path, device path and id from messages addressed to its own
' object path. Each constructor creates the list before any reference is parsed, because
' AddReferenceList writes into that list.
Imports SeltaVo.Core
Imports SeltaVo.Pathfinder
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Core


Namespace Routers.Virtual.IOs

    <SapObject()> _
    Public MustInherit Class VirtualIo

        Inherits BaseIO

        Implements IVirtualIo

        ''' <summary>
        ''' WithEvents lets the SubObjectAdded and SubObjectRemoved handlers below receive this
        ''' list's events; the list object is created inside the constructors.
        ''' </summary>
        Private WithEvents m_BaseIos As SapObjectList(Of VirtualBaseIo)
        <SapProperty(False, Nothing, False, False, "", True, "The string reference to the source UIDs.")> _
        Public ReadOnly Property Reference As String Implements IVirtualIo.Reference
            Get
                Dim result As String = String.Empty
                ' Sorting by OrderIndex restores the split order that AddReferenceList records, so
                ' "a,b,c" is rebuilt as "a,b,c" whatever order the list holds the items in; an
                ' empty list yields String.Empty.
                For Each Item In BaseIos.OrderBy(Function(baseIo) baseIo.OrderIndex)
                    If result = String.Empty Then
                        result = Item.Reference
                    Else
                        result &= "," & Item.Reference
                    End If
                Next
                Return result
            End Get
        End Property
        <SapProperty(False, Nothing, False)> _
     Public ReadOnly Property BaseIos As SapObjectList(Of VirtualBaseIo) Implements IVirtualIo.BaseIos
            Get
                Return m_BaseIos
            End Get
        End Property


        Public Sub New()
            ' The list is created only if the write lock is obtained, and the lock is released
            ' straight after the assignment.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then

                Me.m_BaseIos = New SapObjectList(Of VirtualBaseIo)
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub
        Public Sub New(id As Integer, name As String)
            MyBase.New(id, name)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_BaseIos = New SapObjectList(Of VirtualBaseIo)
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub
        Public Sub New(id As Integer, name As String, Description As String)
            MyBase.New(id, name, Description)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_BaseIos = New SapObjectList(Of VirtualBaseIo)
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub
        Public Sub New(id As Integer, name As String, Description As String, reference As String)
            MyBase.New(id, name, Description)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_BaseIos = New SapObjectList(Of VirtualBaseIo)
                m_ThreadLocker.ExitWriteLock()
            End If
            ' This call must follow the list creation above, since AddReferenceList calls TryAdd
            ' on m_BaseIos.
            AddReferenceList(reference)
        End Sub

        ''' <summary>
        ''' Both handlers pass False as the third argument to the shared base handlers, for this
        ''' list's add and remove events.
        ''' </summary>
        Private Sub m_BaseIos_SubObjectAdded(sender As Object, e As Sap2.SubObjectAddRemoveEventArgs) Handles m_BaseIos.SubObjectAdded
            _SubObjectAdded(sender, e, False)
        End Sub

        Private Sub m_BaseIos_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_BaseIos.SubObjectRemoved
            _SubObjectRemoved(sender, e, False)
        End Sub


        Public Sub AddReferenceList(ByVal reference As String) Implements IVirtualIo.AddReferenceList
            ' Splitting "x,y" gives VirtualBaseIo("x", 0) and VirtualBaseIo("y", 1), and an empty
            ' string gives one item with an empty reference. The TryAdd result is ignored, so a
            ' refused item is skipped while j still advances.
            Dim refs = reference.Split(","c)

            Dim j As Integer = 0
            For Each Item In refs
                m_BaseIos.TryAdd(New VirtualBaseIo(Item, j), Nothing)
                j += 1
            Next
        End Sub

        Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
            Dim Result = MyBase.GetSapSubObjectLists()
            ' Dictionary.Add throws if the base result already holds a "BaseIos" key.
            Result.Add("BaseIos", BaseIos)
            Return Result
        End Function

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Return MyBase.SetPropertyValueByName(PropertyName, value)
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing
            ' The name is matched without regard to case, and Reference is never Nothing, so the
            ' base lookup is never reached for this name.
            If String.Equals(propertyName, "Reference", StringComparison.OrdinalIgnoreCase) Then
                result = Reference
            End If
            If result Is Nothing Then result = MyBase.GetPropertyValueByName(propertyName)
            Return result
        End Function

    End Class


    <[SapObject]()>
    Public Class VirtualSource
        Inherits VirtualIo
        Implements IVirtualSource


        Public Sub New()
        End Sub
        Public Sub New(id As Integer, name As String)
            MyBase.New(id, name)

        End Sub
        Public Sub New(id As Integer, name As String, Description As String)
            MyBase.New(id, name, Description)

        End Sub
        Public Sub New(id As Integer, name As String, Description As String, reference As String)
            MyBase.New(id, name, Description, reference)

        End Sub


        Public Overrides Sub ProcessSapIoMessage(message As SapMessage)
            ' Messages for any other object path are ignored, and the match is case-insensitive.
            If String.Equals(message.ObjectPath, SapPath.ObjectPath, StringComparison.OrdinalIgnoreCase) Then
                Dim parsedPath As New PathIO

                Dim newID As Integer

                For Each item In message.GetPropertyList.Values
                    ' Names with empty cases, and names with no case at all, are read and ignored.
                    Select Case item.Name.ToLower
                        Case "address"
                        Case "name"
                            Name = item.Value
                        Case "lastcontact"
                        Case "routeriotype"
                        Case "routerlevel"
                        Case "path"
                            ' A value that fails to parse leaves the current Path unchanged.
                            If PathIO.TryParse(item.Value, parsedPath) Then
                                Me.Path = parsedPath
                            End If
                        Case "alias"
                        Case "description"
                            Description = item.Value
                        Case "sapdeviceiopath"
                            ' A blank or whitespace value keeps the previous SapDeviceIoPath and
                            ' does not clear it.
                            If Not String.IsNullOrWhiteSpace(item.Value) Then
                                SapDeviceIoPath = New SapMessageAsSapObject(SapMessage.Operations.Indi, item.Value, Nothing, Nothing)
                            End If
                        Case "hidden"
                        Case "classicid", "id"
                            ' "classicid" and "id" both set Id, and only positive integers are
                            ' taken, so "0" or "abc" leave Id as it was. When a message holds both
                            ' names, whichever comes later in the property list wins.
                            If Integer.TryParse(item.Value, newID) Then
                                If newID > 0 Then
                                    Id = newID

                                End If
                            End If

                    End Select
                Next

            End If
        End Sub

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Return MyBase.SetPropertyValueByName(PropertyName, value)
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing
            ' IsDestination and IsSource return boxed Booleans, which are never Nothing, so these
            ' two names never reach the base lookup.
            If String.Equals(propertyName, "IsDestination", StringComparison.OrdinalIgnoreCase) Then
                result = IsDestination
            ElseIf String.Equals(propertyName, "IsSource", StringComparison.OrdinalIgnoreCase) Then
                result = IsSource
            End If
            If result Is Nothing Then result = MyBase.GetPropertyValueByName(propertyName)
            Return result
        End Function

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.ReadOnly, SapPropertyAttribute.SyntaxTypes.Value, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property IsDestination As Boolean
            Get
                Return False
            End Get
        End Property
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.ReadOnly, SapPropertyAttribute.SyntaxTypes.Value, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property IsSource As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

End Namespace
