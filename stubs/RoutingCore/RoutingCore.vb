' Stand-in for the routing server behind the core server (not the real one): the managers
' Routers#0, LegacyPanels#0, Scenes#0 and Clustering#0, read from a data file and served by the
' core server's SAP interpreter like any other manager. Each line of the file is an object path
' and its properties in SAP syntax ("Routers#0.AxiaAudioRouter#1 Name=Studio"); lines starting
' with ' are comments. Objects are made along the path as needed. A set over SAP changes the
' stored value, and the interpreter indicates it to the subscribers; so it does for an object
' made or removed (init, del) under a manager's objects. The objects under Devices#0
' are the routing server's devices; the core server's start puts them in its own Devices manager.
Imports SeltaVo.Pathfinder.Sap2

Public Class StandInObject
    Inherits SapObject
    Implements SeltaVo.Pathfinder.DeviceManagement.IDevice

    Public Property DeviceId As Guid = Guid.NewGuid Implements SeltaVo.Pathfinder.DeviceManagement.IDevice.DeviceId

    Private ReadOnly m_Name As String
    Private ReadOnly m_Id As String
    Private ReadOnly m_Properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Order As New List(Of String)
    Protected ReadOnly m_Children As New List(Of ISapObject)

    Public Sub New(name As String, id As String)
        m_Name = name
        m_Id = id
    End Sub

    Public Overrides Function GetSapObjectName() As String
        Return m_Name
    End Function

    Public Overrides ReadOnly Property SapId As String
        Get
            Return m_Id
        End Get
    End Property

    ''' <summary>
    ''' The child of that name and id; Nothing when there is none.
    ''' </summary>
    Public Function FindChild(name As String, id As String) As StandInObject
        SyncLock m_Children
            Return m_Children.Cast(Of StandInObject).FirstOrDefault(Function(c) String.Equals(c.m_Name, name, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(c.m_Id, id, StringComparison.OrdinalIgnoreCase))
        End SyncLock
    End Function

    ''' <summary>
    ''' The child of that name and id, made and added when missing.
    ''' </summary>
    Public Function Child(name As String, id As String) As StandInObject
        SyncLock m_Children
            Dim found As StandInObject = FindChild(name, id)
            If found IsNot Nothing Then Return found
            Dim made As New StandInObject(name, id)
            AddHandler made.SubObjectAdded, Sub(sender, e) _SubObjectAdded(sender, e)
            AddHandler made.SubObjectRemoved, Sub(sender, e) _SubObjectRemoved(sender, e)
            m_Children.Add(made)
            Return made
        End SyncLock
    End Function

    Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
        SyncLock m_Children
            Return m_Children.ToList()
        End SyncLock
    End Function

    Public Overrides Function GetPropertyNames() As List(Of String)
        SyncLock m_Properties
            Return m_Order.ToList()
        End SyncLock
    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        SyncLock m_Properties
            Dim value As String = Nothing
            If m_Properties.TryGetValue(propertyName, value) Then Return value
        End SyncLock
        Return MyBase.GetBasePropertyValueByName(propertyName)
    End Function

    Public Overrides Function SetPropertyValueByName(propertyName As String, value As String) As List(Of String)
        Dim changed As New List(Of String)
        Dim clean As String = SeltaVo.Pathfinder.Lwcp.LwcpMessageProperty.CleanString(value)
        SyncLock m_Properties
            Dim old As String = Nothing
            If Not m_Properties.TryGetValue(propertyName, old) Then m_Order.Add(propertyName)
            If old <> clean OrElse old Is Nothing Then
                m_Properties(propertyName) = clean
                changed.Add(propertyName)
            End If
        End SyncLock
        Return changed
    End Function
    ''' <summary>
    ''' Carries out an init or del of an object under this one, as the core's start hands them on
    ''' (an intercept): "init Routers#0.VirtualRouter name=X" makes VirtualRouter#n, n the id
    ''' property (a VirtualBaseIo's: its OrderIndex, which 007 deletes it by), else the next free
    ''' number where the ids are numbers, else the name; "del
    ''' Routers#0.VirtualRouter#n" removes it. A virtual source or destination made with a level
    ''' gets its Path (of that level and its id) and ClassicId. The core indicates either to the
    ''' subscribers; an init asking for $INDI is answered with the new object (a get of it).
    ''' </summary>
    Public Function InitOrDelete(message As SapMessage) As InterceptResult
        Dim path As IList(Of String) = message.GetEnumeratedObjectPath(False)
        Dim parent As StandInObject = Me
        For Each part As String In path.Skip(1).Take(path.Count - 2)
            Dim partName As SeltaVo.Pathfinder.Lwcp.LwcpMessageObjectFullName = SeltaVo.Pathfinder.Lwcp.LwcpMessageObjectFullName.Parse(part)
            parent = parent.FindChild(partName.Name, If(partName.Id, String.Empty).Trim("["c, "]"c))
            If parent Is Nothing Then Return New InterceptResult(False, False)
        Next
        Dim name As SeltaVo.Pathfinder.Lwcp.LwcpMessageObjectFullName = SeltaVo.Pathfinder.Lwcp.LwcpMessageObjectFullName.Parse(path.Last)
        Dim id As String = If(name.Id, String.Empty).Trim("["c, "]"c)
        Dim child As StandInObject = parent.FindChild(name.Name, id)
        If {SapMessage.Operations.Del, SapMessage.Operations.Nuke}.Contains(message.Operation, StringComparer.OrdinalIgnoreCase) Then
            If child Is Nothing Then Return New InterceptResult(False, False)
            SyncLock parent.m_Children
                parent.m_Children.Remove(child)
            End SyncLock
            parent._SubObjectRemoved(parent, New SubObjectAddRemoveEventArgs(child, New List(Of ISapObject), Nothing, message))
            Return New InterceptResult(False, False)
        End If
        Dim given As Dictionary(Of String, SapMessageProperty) = message.GetPropertyList
        If id = String.Empty AndAlso given.ContainsKey("id") Then id = given("id").Value
        If id = String.Empty AndAlso name.Name = "VirtualBaseIo" AndAlso given.ContainsKey("OrderIndex") Then id = given("OrderIndex").Value
        If id = String.Empty Then
            Dim children As List(Of ISapObject) = parent.GetSapSubObjects(False, False)
            Dim numbers = children.Select(Function(c) c.SapId).Where(Function(i) i.All(AddressOf Char.IsDigit))
            id = If(numbers.Count = children.Count, (numbers.Select(AddressOf Integer.Parse).DefaultIfEmpty(0).Max + 1).ToString, If(given.ContainsKey("Name"), given("Name").Value, String.Empty))
        End If
        If String.IsNullOrEmpty(id) OrElse parent.FindChild(name.Name, id) IsNot Nothing Then Return New InterceptResult(False, False)
        child = parent.Child(name.Name, id)
        For Each p As SapMessageProperty In given.Values
            child.SetPropertyValueByName(p.Name, p.Value)
        Next
        If name.Name.StartsWith("Virtual") AndAlso (name.Name.EndsWith("Source") OrElse name.Name.EndsWith("Destination")) AndAlso given.ContainsKey("level") Then
            child.SetPropertyValueByName("Path", New SeltaVo.Pathfinder.Net.PathIO With {.Level = given("level").Value, .Direction = If(name.Name.EndsWith("Source"), SeltaVo.Pathfinder.Net.PathIO.PathIODirectionType.src, SeltaVo.Pathfinder.Net.PathIO.PathIODirectionType.dst), .HostIOID = id, .IOType = SeltaVo.Pathfinder.SystemIoTypes.Virtual}.ToString)
            child.SetPropertyValueByName("ClassicId", id)
        End If
        parent._SubObjectAdded(parent, New SubObjectAddRemoveEventArgs(child, New List(Of ISapObject), Nothing, message))
        If Not message.SystemItem_Indi Then Return New InterceptResult(False, False)
        message.SystemItem_Indi = False
        message.Operation = SapMessage.Operations.Get
        message.ObjectPath = String.Join(SapMessage.GetObjectSeparator, path.Take(path.Count - 1).Concat({child.GetSapObjectNameWithId}))
        message.PropertyList.Clear()
        Return New InterceptResult(True, False)
    End Function

End Class

''' <summary>
''' A top object of the data file (Routers#0, Scenes#0, ...), always ready.
''' </summary>
Public Class StandInManager
    Inherits StandInObject
    Implements IManager

    Public Event ReadyStateChanged(sender As Object, e As ReadyStateChangedEventArgs) Implements IManager.ReadyStateChanged

    Public Sub New(name As String, id As String)
        MyBase.New(name, id)
    End Sub

    Public Property Ready As Boolean = True Implements IManager.Ready

    ''' <summary>
    ''' The managers the data file describes, in the order they first appear.
    ''' </summary>
    Public Shared Function Load(dataFile As String) As IList(Of StandInManager)
        Dim managers As New List(Of StandInManager)
        For Each line As String In IO.File.ReadAllLines(dataFile)
            If String.IsNullOrWhiteSpace(line) OrElse line.TrimStart().StartsWith("'") Then Continue For
            Dim message As SapMessage = SapMessage.Parse("indi " & line.Trim() & vbCrLf)
            Dim path As IList(Of String) = message.GetEnumeratedObjectPath(False)
            Dim target As StandInObject = Nothing
            For Each part As String In path
                Dim name As SeltaVo.Pathfinder.Lwcp.LwcpMessageObjectFullName = SeltaVo.Pathfinder.Lwcp.LwcpMessageObjectFullName.Parse(part)
                Dim id As String = If(String.IsNullOrEmpty(name.Id), "0", name.Id)
                If id.StartsWith("[") AndAlso id.EndsWith("]") Then id = id.Substring(1, id.Length - 2)
                If target Is Nothing Then
                    Dim manager As StandInManager = managers.FirstOrDefault(Function(m) String.Equals(m.GetSapObjectName, name.Name, StringComparison.OrdinalIgnoreCase))
                    If manager Is Nothing Then
                        manager = New StandInManager(name.Name, id)
                        managers.Add(manager)
                    End If
                    target = manager
                Else
                    target = target.Child(name.Name, id)
                End If
            Next
            For Each p As SapMessageProperty In message.GetPropertyList.Values
                target.SetPropertyValueByName(p.Name, p.Value)
            Next
        Next
        Return managers
    End Function
End Class
