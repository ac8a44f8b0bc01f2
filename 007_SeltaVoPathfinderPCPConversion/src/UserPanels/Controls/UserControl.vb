' Represents one control on a legacy user panel as a SapObject holding a name, a Sap path and a
' list of UserPanelProperty items. Name and SapPath are read and written under one
' ReaderWriterLockSlim, and a change raises both the SapObject property-changed notification and
' PanelControlChanged after the lock is released. Instances come from CreateControl, which works
' from a Sap message under a LegacyPanels/LegacyPanel path, or from FromXml, which works from a
' Control element. Both factories pick a class in this namespace by its name through reflection.
' ProcessSapUserPanelMessage later applies incoming property values, and value changes on
' contained properties are relayed as this control's PanelControlChanged.
Imports System.Threading
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Pathfinder.Core
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Sap

Namespace UserPanels.Controls
    <SapObjectAttribute()> _
    Public Class UserControl
        Inherits SapObject
        Implements IUserControl

        ''' <summary>
        ''' Property name that ProcessSapUserPanelMessage and GetPropertyValue match
        ''' case-insensitively to send a value to Name instead of the Properties list, so a list
        ''' entry called "Name" can never be reached through those two methods.
        ''' </summary>
        Public Shared sm_Name_PropertyName As String = "Name"

        ''' <summary>
        ''' Guards m_Name and m_SapPath; built with the default no-recursion policy, and every wait
        ''' uses timeout -1, meaning wait without limit, so the locked branches run in normal use.
        ''' </summary>
        Private m_ThreadLocker As New ReaderWriterLockSlim
        Private m_Name As String
        Private m_SapPath As SapMessageAsSapObject 'Never a null reference
        ''' <summary>
        ''' WithEvents lets the Handles clauses below attach to this list; it is assigned once in
        ''' New, which is when that hookup happens.
        ''' </summary>
        Private WithEvents m_Properties As SapObjectList(Of UserPanelProperty)

        ''' <summary>
        ''' Raised for a change to Name or SapPath and for a Value change on any contained property,
        ''' always with this control as the args' control and the changed property's name.
        ''' </summary>
        Public Event PanelControlChanged As EventHandler(Of PanelControlChangedEventArgs) Implements IUserControl.PanelControlChanged

        ''' <summary>
        ''' The name of the panel control.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute()> _
        Public Property Name() As String Implements IUserControl.Name
            Get
                ' String.Empty is returned only if the read lock is not taken; otherwise the
                ' stored name is returned as is.
                Dim ret As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_Name
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ret
            End Get
            Set(ByVal value As String)
                Dim update As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' VB string equality treats Nothing and "" as equal, so assigning Nothing to
                    ' an empty name changes nothing and raises no events.
                    If Not m_Name = value Then
                        m_Name = value
                        update = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                ' Events fire after ExitWriteLock because a handler that reads Name or SapPath on
                ' this thread would otherwise re-enter a no-recursion lock and throw.
                If update Then
                    Call OnSapObjectPropertyChanged("Name", Nothing)
                    Call OnPanelControlChanged(New PanelControlChangedEventArgs(Nothing, Me, "Name"))
                End If
            End Set
        End Property

        ''' <summary>
        ''' The Sap path associated with this user control.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute()> _
        Public Property SapPath() As SapMessageAsSapObject Implements IUserControl.SapPath
            Get
                ' The freshly made default is returned only when the read lock fails; otherwise
                ' the stored m_SapPath is returned.
                Dim ret As New SapMessageAsSapObject
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_SapPath
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ret
            End Get
            Set(ByVal value As SapMessageAsSapObject)
                Dim update As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' Change is judged by SapMessage.IsEquivalentTo rather than by reference, so
                    ' assigning an equivalent path leaves the field unchanged and raises nothing.
                    If Not SapMessage.IsEquivalentTo(m_SapPath, value) Then
                        m_SapPath = value
                        update = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                If update Then
                    Call OnSapObjectPropertyChanged("SapPath", Nothing)
                    Call OnPanelControlChanged(New PanelControlChangedEventArgs(Nothing, Me, "SapPath"))
                End If
            End Set
        End Property

        ''' <summary>
        ''' A list of properties for this panel control.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapSubObjectList()> _
        Public ReadOnly Property Properties() As SapObjectList(Of UserPanelProperty) Implements IUserControl.Properties
            Get
                Return m_Properties
            End Get
        End Property

        ''' <summary>
        ''' The control is identified in the Sap tree by its Name, so renaming it changes its id.
        ''' </summary>
        Public Overrides ReadOnly Property SapId() As String
            Get
                Return Name
            End Get
        End Property

        ''' <summary>
        ''' Creates a new panel control.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' The Properties list is created here, which attaches the three list handlers below
            ' before any property can be added.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Name = String.Empty
                m_SapPath = New SapMessageAsSapObject
                m_Properties = New SapObjectList(Of UserPanelProperty)
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Private Sub m_Properties_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles m_Properties.SubObjectAdded
            Call _SubObjectAdded(sender, e, False)
        End Sub

        Private Sub m_Properties_SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles m_Properties.SubObjectRemoved
            Call _SubObjectRemoved(sender, e, False)
        End Sub

        ''' <summary>
        ''' Keeps ControlPropertyChanged subscribed to exactly the UserPanelProperty items in the
        ''' list: added ones gain the handler and deleted ones lose it. Other change types and
        ''' non-property items are ignored.
        ''' </summary>
        Private Sub m_Properties_CollectionChanged(ByVal sender As Object, ByVal e As Collections.ISACollectionChangedEventArgs) Handles m_Properties.CollectionChanged
            If Not e.ChangedItem Is Nothing Then
                Dim property_ As UserPanelProperty = TryCast(e.ChangedItem, UserPanelProperty)
                If Not property_ Is Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        AddHandler property_.PanelControlChanged, AddressOf ControlPropertyChanged
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        RemoveHandler property_.PanelControlChanged, AddressOf ControlPropertyChanged
                    End If
                End If
            End If
        End Sub

        Private Sub ControlPropertyChanged(ByVal sender As Object, ByVal e As PanelControlChangedEventArgs)
            ' UserPanelProperty raises its event with Nothing as the control, so the args are
            ' rebuilt with Me. For example, a "Color" value change surfaces here as
            ' PanelControlChanged with (Nothing, Me, "Color").
            Call OnPanelControlChanged(New PanelControlChangedEventArgs(Nothing, Me, e.PropertyName))
        End Sub

        Private Sub OnPanelControlChanged(ByVal e As PanelControlChangedEventArgs)
            RaiseEvent PanelControlChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Process a SapMessage to process a user control value change.
        ''' </summary>
        ''' <param name="message"></param>
        ''' <remarks></remarks>
        Public Overridable Sub ProcessSapUserPanelMessage(ByVal message As SapMessage) Implements IUserControl.ProcessSapUserPanelMessage
            Dim messagePath As IList(Of String) = message.GetEnumeratedObjectPath(True)
            Dim messageFullName As Lwcp.LwcpMessageObjectFullName = Lwcp.LwcpMessageObjectFullName.Parse(messagePath.Last)
            'ignores the object ID right now
            If SapMessage.EquateObjectPaths(message.ObjectPath, SapPath.ObjectPath) Then
                ' Runs only for a message whose object path equates to SapPath. A "Name" entry in
                ' any case renames the control. Any other entry updates the list property of that
                ' name, or adds a new one whose OriginatingValue is the incoming value.
                For Each property_ As SapMessageProperty In message.GetPropertyList.Values
                    If String.Equals(property_.Name, sm_Name_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                        Name = property_.Value
                    Else
                        Dim userPanelProperty As UserPanelProperty = m_Properties.GetProperty(property_.Name)
                        If userPanelProperty Is Nothing Then
                            userPanelProperty = New UserPanelProperty(property_.Name, property_.Value)
                            ' Adding fires CollectionChanged, which subscribes the new property,
                            ' so its later Value changes are relayed.
                            m_Properties.TryAdd(userPanelProperty, Nothing)
                        Else
                            ' The Value setter raises PanelControlChanged only when the value
                            ' differs, and the event reaches this control's listeners through
                            ' ControlPropertyChanged.
                            userPanelProperty.Value = property_.Value
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Filters a message down to just the properties.
        ''' </summary>
        ''' <param name="message"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function ToControlSapMessage(ByVal message As SapMessage) As SapMessageAsSapObject
            ' Nothing is returned unless the path has more than two segments, with the first
            ' starting "LegacyPanels" and the second starting "LegacyPanel". A path with four
            ' segments is cut to its first three, joined by the object separator, and turned into
            ' an Indi message with no properties.
            Dim ret As SapMessageAsSapObject = Nothing
            Dim messagePath As IList(Of String) = message.GetEnumeratedObjectPath(False)
            If messagePath.Count > 2 AndAlso _
                messagePath(0).StartsWith("LegacyPanels", StringComparison.OrdinalIgnoreCase) AndAlso _
                messagePath(1).StartsWith("LegacyPanel", StringComparison.OrdinalIgnoreCase) Then
                Dim objectPath As String = String.Format("{1}{0}{2}{0}{3}", Lwcp.LwcpMessageBase.GetObjectSeparator, messagePath(0), messagePath(1), messagePath(2))
                ret = New SapMessageAsSapObject(SapMessage.Operations.Indi, objectPath, Nothing, Nothing)
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Given a SapMessage, return a function Pathfinder
        ''' </summary>
        ''' <param name="message"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function CreateControl(ByVal message As SapMessage) As IUserControl
            ' Nothing is returned when ToControlSapMessage rejects the message or the last path
            ' segment parses to an empty Id; VB's <> also treats a Nothing Id as empty.
            Dim ret As IUserControl = Nothing
            Dim sapControlMessage As SapMessageAsSapObject = ToControlSapMessage(message)
            If Not sapControlMessage Is Nothing Then
                Dim messagePath As IList(Of String) = sapControlMessage.GetEnumeratedObjectPath(True)
                Dim messageName As Lwcp.LwcpMessageObjectFullName = Lwcp.LwcpMessageObjectFullName.Parse(messagePath.Last)
                If messageName.Id <> String.Empty Then
                    ' Scans the executing assembly for a type in this namespace whose name equals
                    ' the parsed Name exactly and that implements IUserControl. GetInterfaces
                    ' includes inherited interfaces, so subclasses such as Meter qualify, and the
                    ' first match is built through its parameterless constructor.
                    For Each t As Type In System.Reflection.Assembly.GetExecutingAssembly.GetTypes
                        If t.Namespace = GetType(UserControl).Namespace AndAlso String.Equals(t.Name, messageName.Name) AndAlso t.GetInterfaces().Contains(GetType(IUserControl)) Then
                            Dim control As Object = Activator.CreateInstance(t)
                            ret = TryCast(control, IUserControl)
                            ' For example, a last segment parsing to Name "Meter" with a non-empty
                            ' Id yields a Meter whose Name is that Id and whose SapPath is the
                            ' three-segment message.
                            ret.Name = messageName.Id
                            ret.SapPath = sapControlMessage
                            Exit For
                        End If
                    Next
                    ' When no class name matches, this factory falls back to a plain UserControl;
                    ' FromXml has no such fallback.
                    If ret Is Nothing Then
                        ret = New UserControl
                        ret.Name = messageName.Id
                        ret.SapPath = sapControlMessage
                    End If
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Get the value of a given property.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetPropertyValue(ByVal propertyName As String) As String Implements IUserControl.GetPropertyValue
            Dim ret As String = String.Empty

            ' "Name" in any case reads the Name property. Otherwise the list is scanned linearly
            ' and the first case-insensitive match wins, and String.Empty is returned when nothing
            ' matches.
            If String.Equals(propertyName, sm_Name_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                ret = Name
            Else
                For Each property_ As UserPanelProperty In m_Properties
                    If String.Equals(propertyName, property_.Name, StringComparison.OrdinalIgnoreCase) Then
                        ret = property_.Value
                        Exit For
                    End If
                Next
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Returns a list of enumerable sub object list.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
            ' The base dictionary must not already hold "Properties", because Dictionary.Add
            ' throws ArgumentException on a duplicate key.
            Dim ret As Dictionary(Of String, System.Collections.IEnumerable) = MyBase.GetSapSubObjectLists
            ret.Add("Properties", Properties)
            Return ret
        End Function

        ''' <summary>
        ''' Given an xml control configuration, create a function Pathfinder control.
        ''' </summary>
        ''' <param name="xmlControlData"></param>
        ''' <param name="panelName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function FromXml(ByVal xmlControlData As String, ByVal panelName As String) As IUserControl
            Dim ret As IUserControl = Nothing
            Dim xmlDoc As New Xml.XmlDocument
            ' With no resolver, external resources referenced by the XML are not fetched during
            ' LoadXml.
            xmlDoc.XmlResolver = Nothing

            Dim xmlParseSuccess As Boolean = False

            Dim controlProperties As New Dictionary(Of String, UserPanelProperty)(StringComparer.OrdinalIgnoreCase)
            Try
                ' A parse failure is swallowed, leaving controlProperties empty, so the method
                ' returns Nothing.
                xmlDoc.LoadXml(xmlControlData)
                xmlParseSuccess = True
            Catch ex As Exception
                'Error parsing the xml.
            End Try

            If xmlParseSuccess Then
                Dim list As Xml.XmlNodeList = xmlDoc.GetElementsByTagName("Control")
                ' Exactly one Control element must exist anywhere in the document. Each of its
                ' element children becomes a property named by its tag with its inner text as
                ' value, and text or comment nodes are skipped.
                If list.Count = 1 Then
                    For Each childNode As Xml.XmlNode In list(0).ChildNodes
                        Dim node As Xml.XmlElement = TryCast(childNode, Xml.XmlElement)
                        If node Is Nothing Then Continue For
                        Dim property_ As UserPanelProperty = UserPanelProperty.FromXmlElement(node)
                        If Not property_ Is Nothing Then
                            ' Keys compare case-insensitively, so two children such as <Name> and
                            ' <name> make Dictionary.Add throw, and nothing here catches it.
                            controlProperties.Add(property_.Name, property_)
                        End If
                    Next
                End If
            End If

            ' Builds "LegacyPanels", the id separator and "0", then an object separator, then
            ' "LegacyPanel", the id separator and the encapsulated panel name. It ends with an
            ' object separator so the control's name with id can be appended directly.
            Dim sapObjectPathBase As String = "LegacyPanels" & Lwcp.LwcpMessageBase.GetIdSeparator & "0" & SapMessage.GetObjectSeparator & "LegacyPanel" & Lwcp.LwcpMessageBase.GetIdSeparator & SapMessage.EncapsulateObjectId(panelName) & SapMessage.GetObjectSeparator
            ' Both Type and Name children are required. Type picks the class by exact name, and
            ' Name becomes the control's Name; if no class matches, the result stays Nothing.
            If controlProperties.ContainsKey("Type") AndAlso controlProperties.ContainsKey("Name") Then
                Dim controlName As String = controlProperties("Name").Value
                Dim controlType As String = controlProperties("Type").Value
                For Each t As Type In System.Reflection.Assembly.GetExecutingAssembly.GetTypes
                    If t.Namespace = GetType(UserControl).Namespace AndAlso String.Equals(t.Name, controlType) AndAlso t.GetInterfaces().Contains(GetType(IUserControl)) Then
                        Dim control As Object = Activator.CreateInstance(t)
                        ret = TryCast(control, IUserControl)
                        ret.Name = controlName
                        ' The path is the panel base followed by GetSapObjectNameWithId, sent as
                        ' an Indi message without properties.
                        ret.SapPath = New SapMessageAsSapObject(SapMessage.Operations.Indi, sapObjectPathBase & ret.GetSapObjectNameWithId, Nothing, Nothing)
                        Exit For
                    End If
                Next
                If Not ret Is Nothing Then
                    ' Every child is added, Type and Name included, so both also appear in
                    ' Properties and each add subscribes the relay handler.
                    For Each userPanelProperty As UserPanelProperty In controlProperties.Values
                        ret.Properties.Add(userPanelProperty)
                    Next
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Base implementation of SetPropertyValueByName() Do not call from overriding code.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim modifiedProperties As New List(Of String)
            Dim update As Boolean = False
            ' The value is passed through CleanString before any comparison, so both the stored
            ' value and the change check use the cleaned form.
            Dim stringValue As String = Lwcp.LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                If Name <> stringValue Then
                    Name = stringValue
                    update = True
                End If
            ElseIf String.Equals(PropertyName, "SapPath", StringComparison.OrdinalIgnoreCase) Then
                Dim sapMessageValue As SapMessageAsSapObject = Nothing
                ' A CrLf is appended before parsing. When parsing returns Nothing, SapPath is left
                ' unchanged and the returned list is empty.
                sapMessageValue = SapMessageAsSapObject.Parse(stringValue & ControlChars.CrLf)
                If Not sapMessageValue Is Nothing Then
                    If Not SapMessage.IsEquivalentTo(SapPath, sapMessageValue) Then
                        SapPath = sapMessageValue
                        update = True
                    End If
                End If
            End If

            ' The list holds the name exactly as the caller passed it, and only when a value
            ' changed. Any other property name, including entries of the Properties list, is
            ' ignored and yields an empty list.
            If update Then
                modifiedProperties.Add(PropertyName)
            End If
            Return modifiedProperties
        End Function

        ''' <summary>
        ''' Base implementation of GetPropertyValueByName() Do not call from overriding code.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim ret As Object = Nothing

            If String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                ret = Name
            ElseIf String.Equals(propertyName, "SapPath", StringComparison.OrdinalIgnoreCase) Then
                ret = SapPath
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FriendlyName
            End If
            ' The base lookup also runs when a matched property holds Nothing, as Name does after
            ' being set to Nothing from a non-empty value.
            If ret Is Nothing Then
                ret = MyBase.GetBasePropertyValueByName(propertyName)
            End If
            Return ret
        End Function
    End Class
End Namespace
