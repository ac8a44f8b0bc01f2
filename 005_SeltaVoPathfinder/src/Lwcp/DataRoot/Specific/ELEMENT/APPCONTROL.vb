' Keeps a console's show-profile state and exposes it by name to the LWCP message layer, plus two
' button-panel element types that do the same for their own properties. AppControl stores its
' values as strings guarded by the inherited m_ThreadLocker, and
' SetPropertyValueByName/GetPropertyValueByName map incoming property names onto those properties
' case-insensitively. Setting ShowProfList parses the text and merges it into Show_Profile_List,
' whose collection events become ShowProfileAdded/ShowProfileRemoved; FaderList changes raise
' FaderListStringChanged with old and new text. BUT and DISP first let the base convert an
' outgoing value, then apply the same value locally and announce each changed name.
Option Strict On
Option Explicit On
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp

Namespace Lwcp.DataRoot.Specific.ELEMENT

    <SapObjectAttribute()> _
    Public Class AppControl
        Inherits StaticObject

        ''' <summary>
        ''' Shared across all AppControl instances and named after the full type name, so log output
        ''' is grouped under this class.
        ''' </summary>
        Private Shared _
           sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(AppControl).FullName)

        ''' <summary>
        ''' Status text constants for ShowProfStat; the ShowProfStat setter accepts any string, so
        ''' nothing here enforces these two values.
        ''' </summary>
        Public NotInheritable Class ShowProfStates
            Public Shared ReadOnly loading As String = "LOADING"
            Public Shared ReadOnly ready As String = "READY"
        End Class

        ''' <summary>
        ''' Instance form of GetSeeds; it just passes Me to the shared overload so both produce the
        ''' same line.
        ''' </summary>
        Public Overloads Function GetSeeds() As List(Of String)
            Return AppControl.GetSeeds(Me)
        End Function

        ''' <summary>
        ''' Builds a list holding exactly one GET command line: the Get operation text, the runtime
        ''' type name and the comma-joined SAP-decorated property names, ending in CR LF. The
        ''' function name doubles as the return variable. Because GetType.Name is read at run time,
        ''' a subclass instance gets its own type name in the line, not "AppControl".
        ''' </summary>
        Public Shared Overloads Function GetSeeds(ByVal applicationControl As AppControl) As List(Of String)
            GetSeeds = New List(Of String)

            Dim seedLst As List(Of String) = StaticObject.GetSapDecoratedPropertyNames(applicationControl, True)

            ' With names ShowProfID and ShowProfName this yields "ShowProfID,ShowProfName"; with
            ' no names it is empty, and the formatted line then ends in a trailing space before CR
            ' LF.
            Dim str As String = String.Join(",", seedLst.ToArray)
            Dim GetAppControlTree As String = String.Format("{0} {1} {2}", LwcpMessage.Operations.Get, applicationControl.GetType.Name, str) & ControlChars.CrLf

            GetSeeds.Add(GetAppControlTree)

        End Function
        ''' <summary>
        ''' Extends the base class's sub-object map so the profile list is reported under the key
        ''' "Show_Profile_List"; Dictionary.Add throws if the base map already holds that key.
        ''' </summary>
        Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
            Dim _
               sapSubObjectList As Dictionary(Of String, IEnumerable) = MyBase.GetSapSubObjectLists

            sapSubObjectList.Add("Show_Profile_List", Show_Profile_List)

            Return sapSubObjectList
        End Function

#Region "LWC Communication Methods - Get/Set - Ex. GET AppControl /r"
        ' This part of code must be auto-generated.  Any new property exposed through the lwc interface
        ' must be placed in both the get and set methods.  
        ' Use the following format/pattern;
        '
        '    If String.Equals(PropertyName, "Get_a_Complex_Or_Sub_Object", StringComparison.OrdinalIgnoreCase) then
        '      value = LwcpMessageProperty.CleanString(value)
        '      If Get_a_Complex_Or_Sub_Object = value
        '        Set_a_Complex_Or_Sub_Object = value
        '        changed = True
        '      End If
        '    ElseIf String.Equals(PropertyName, "Get_a_Simple_Object", StringComparison.OrdinalIgnoreCase)
        '      If Get_a_Simple_Object <> value
        '           Set_a_Simple_Object = value
        '           changed = True
        '      End If
        '    Else
        'Need to ignore the handling of virtual overide properties
        '      If String.Equals(PropertyName, "Inherited Property", StringComparison.OrdinalIgnoreCase) Then
        'ignore I want a property value handled by a virtual inherited property.
        '      Else 
        ' Continue ifelse chain for simple and complex comparisons for any new properties
        'The following code can be used to generate the set code
        'PatternMSWord find: ^([A-Za-z0-9_]+) ?[:=]{1}.*$ 
        'replaced with:       If string.Equals(PropertyName,"\1",System.StringComparison.OrdinalIgnoreCase) Then \n\t \1=input CASTME \n
        'Finallly, add in the new webinterface property that is to be added at the top of the code. Note that this will have to be done until we auto-generate the best order of precedence of the AppControl property names

        Private Shared sm_ProfileListTextPropertyName As String = "ShowProfList"
        ''' <summary>
        ''' Public name string for the ShowProfStat property, so outside code can refer to it
        ''' without a literal.
        ''' </summary>
        Public Shared sm_ProfileStatPropertyName As String = "ShowProfStat"

        ''' <summary>
        ''' Set only through ShowProfID or SetPropertyValueByName; no change event is raised for it.
        ''' </summary>
        Private m_ShowProfID As String 'The loaded show profile
        Private m_ShowProfName As String
        Private m_ShowProfStat As String 'This loaded show profile status
        ''' <summary>
        ''' Raw profile-list text; every change to it is parsed and merged into
        ''' cm_Show_Profile_List.
        ''' </summary>
        Private m_ShowProfList As String
        ''' <summary>
        ''' Raw fader-list text; kept only as a string and handed to FaderListStringChanged
        ''' listeners as-is.
        ''' </summary>
        Private m_FaderList As String

        ''' <summary>
        ''' Fills every field under the write lock so no reader sees Nothing. If the lock call
        ''' reports failure, the fields stay Nothing and the profile list is never created.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_ShowProfID = String.Empty
                m_ShowProfName = String.Empty
                m_ShowProfStat = String.Empty
                m_ShowProfList = String.Empty
                m_FaderList = String.Empty
                ' Assigning a WithEvents field wires up the Handles methods below to this new
                ' list.
                cm_Show_Profile_List = New SapObjectList(Of DataRoot.Generic.Element.ShowProfile)
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Me.New runs first so the fields and the list exist before the inherited Id setter is
        ''' called.
        ''' </summary>
        Public Sub New(identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub

        _
           <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False,
             False, "", False, "", "", SyntaxType := SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly := False,
             IsStable := True, SyntaxUsage := "SapSingle:(get @ ObjectId Name $MAX_DEPTH=1),ObjectId,Name", IsSimpleUi := True,
             UiDescription := "The id of the show that is loaded on this console", UiAlias := "Show Profile Id")> _
        Public Property ShowProfID() As String
            Get
                Dim _value As String = String.Empty
                ' The read lock is requested with a timeout of -1; only on success is the field
                ' copied and the lock released, otherwise String.Empty is returned. The other
                ' string getters follow the same pattern.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    _value = Me.m_ShowProfID
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return _value
            End Get
            Set(ByVal value As String)
                ' No equality check here, so a plain assignment always writes; the change test
                ' lives in SetPropertyValueByName.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_ShowProfID = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        _
           <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "",
             SyntaxType := SapPropertyAttribute.SyntaxTypes.TXT, DirectSubscriptionOnly := False, IsStable := True, SyntaxUsage := "",
             IsSimpleUi := True, UiDescription := "The name of the show that is loaded on this console",
             UiAlias := "Show Profile Name")> _
        Public Property ShowProfName() As String
            Get
                Dim _value As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    _value = Me.m_ShowProfName
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return _value
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_ShowProfName = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        _
           <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "",
             SyntaxType := SapPropertyAttribute.SyntaxTypes.TXT, DirectSubscriptionOnly := False, IsStable := True, SyntaxUsage := "",
             IsSimpleUi := True, UiDescription := "The loading state of the current show profile",
             UiAlias := "Show Profile Status")> _
        Public Property ShowProfStat() As String
            Get
                Dim _value As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    _value = Me.m_ShowProfStat
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return _value
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_ShowProfStat = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' WithEvents is what lets the three Handles clauses below attach to this list's
        ''' CollectionChanged, SubObjectAdded and SubObjectRemoved events.
        ''' </summary>
        Private WithEvents cm_Show_Profile_List As SapObjectList(Of DataRoot.Generic.Element.ShowProfile)

        ''' <summary>
        ''' Turns list notifications into the typed ShowProfileAdded/ShowProfileRemoved events. A
        ''' change with no item, an item that is not a ShowProfile, or any change type other than
        ''' ItemAdded or ItemDeleted is dropped without an event.
        ''' </summary>
        Private Sub cm_Show_Profile_List_CollectionChanged(ByVal sender As Object,
                                                           ByVal e As SeltaVo.Collections.ISACollectionChangedEventArgs) _
           Handles cm_Show_Profile_List.CollectionChanged
            If e.ChangedItem IsNot Nothing Then
                Dim sp As DataRoot.Generic.Element.ShowProfile = TryCast(e.ChangedItem, DataRoot.Generic.Element.ShowProfile)

                If sp IsNot Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        Me.OnShowProfileAdded(New DataRoot.Generic.Element.ShowProfileListChangedEventArgs(sp))
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        Me.OnShowProfileRemoved(New DataRoot.Generic.Element.ShowProfileListChangedEventArgs(sp))
                    End If
                End If
            End If
        End Sub

        _
           <SapSubObjectList(GetType(DataRoot.Generic.Element.ShowProfile))> _
        Public ReadOnly Property Show_Profile_List() As SapObjectList(Of DataRoot.Generic.Element.ShowProfile)
            Get
                ' Returns the live list, not a copy, so changes made through it by callers raise
                ' the same events as changes made by MergeProfileList.
                Return cm_Show_Profile_List
            End Get
        End Property

#End Region

        Private Sub cm_Show_Profile_List_SubObjectAdded(ByVal sender As Object,
                                                        ByVal e As SeltaVo.Pathfinder.Sap2.SubObjectAddRemoveEventArgs) _
           Handles cm_Show_Profile_List.SubObjectAdded
            ' Forwards the list's notification to the base class's _SubObjectAdded handler with
            ' the flag False.
            Me._SubObjectAdded(sender, e, False)
        End Sub

        Private Sub cm_Show_Profile_List_SubObjectRemoved(ByVal sender As Object,
                                                          ByVal e As  _
             SeltaVo.Pathfinder.Sap2.SubObjectAddRemoveEventArgs) _
           Handles cm_Show_Profile_List.SubObjectRemoved
            ' Counterpart of the added handler, forwarding removals to the base with the same
            ' False flag.
            Me._SubObjectRemoved(sender, e, False)
        End Sub

        ''' <summary>
        ''' Raised from the CollectionChanged handler, so they fire for any add or delete the list
        ''' reports, whichever code made it.
        ''' </summary>
        Public Event ShowProfileAdded As EventHandler(Of DataRoot.Generic.Element.ShowProfileListChangedEventArgs)
        Public Event ShowProfileRemoved As EventHandler(Of DataRoot.Generic.Element.ShowProfileListChangedEventArgs)

        Private Sub OnShowProfileAdded(ByVal e As DataRoot.Generic.Element.ShowProfileListChangedEventArgs)
            RaiseEvent ShowProfileAdded(Me, e)
        End Sub

        Private Sub OnShowProfileRemoved(ByVal e As DataRoot.Generic.Element.ShowProfileListChangedEventArgs)
            RaiseEvent ShowProfileRemoved(Me, e)
        End Sub

        _
           <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public Property ShowProfList() As String
            Get
                Dim _value As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    _value = Me.m_ShowProfList
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return _value
            End Get
            Set(ByVal value As String)
                ' The comparison happens inside the write lock so two writers can't both see the
                ' old text and both trigger a merge for the same value.
                Dim _changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Not Me.m_ShowProfList = value Then
                        Me.m_ShowProfList = value
                        _changed = True
                    End If
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                ' The merge runs only after the lock is released: it reads the text back through
                ' the ShowProfList getter, which takes the read lock itself, and it raises list
                ' events outside the lock.
                If _changed Then
                    Me.ProfileListTextChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Parses the current text into profiles keyed by Id. A Nothing result is replaced by an
        ''' empty dictionary, so the merge then removes every existing profile rather than failing.
        ''' </summary>
        Private Sub ProfileListTextChanged()
            Dim tmpDic As Dictionary(Of String, DataRoot.Generic.Element.ShowProfile) =
                   DataRoot.Generic.Element.ShowProfile.ParseProfileList(Me.ShowProfList)
            If tmpDic Is Nothing Then
                tmpDic = New Dictionary(Of String, DataRoot.Generic.Element.ShowProfile)
            End If
            Me.MergeProfileList(tmpDic)
        End Sub

        ''' <summary>
        ''' Makes the list match profileList by Id in two passes, removal first and then add or
        ''' update. Example: list holds A and B; new dictionary holds B named "X" and C. The removal
        ''' pass drops A, the add pass finds B and sets its Name to "X" while keeping the same
        ''' object, and C is added as a new entry.
        ''' </summary>
        Private Sub MergeProfileList(ByVal profileList As Dictionary(Of String, DataRoot.Generic.Element.ShowProfile))
            'Write the new list to the main list and raise events so external listeners can know about the changes

            'Removal Pass
            'Find all the show profiles that are in the old list that arent in the new list already and remove them.
            Dim _
               tmpRemoval As New List(Of DataRoot.Generic.Element.ShowProfile)
            ' Removal test uses the dictionary keys, while the add pass below compares the Id
            ' properties directly.
            For Each tmpProfile As DataRoot.Generic.Element.ShowProfile In Me.cm_Show_Profile_List
                If Not profileList.ContainsKey(tmpProfile.Id) Then
                    tmpRemoval.Add(tmpProfile)
                End If
            Next
            'We cant modify a resource while enumerating it.
            For Each tmpProfile As DataRoot.Generic.Element.ShowProfile In tmpRemoval
                ' Removals are gathered first and applied here because the list can't be changed
                ' while it is being enumerated.
                Me.cm_Show_Profile_List.TryRemove(tmpProfile, Nothing)
            Next

            'Add pass
            'find all the show profiles in that newly added list that are not in the existing list already and add them.
            Dim _
               tmpAdd As New List(Of DataRoot.Generic.Element.ShowProfile)
            For Each tmpProfile As DataRoot.Generic.Element.ShowProfile In profileList.Values
                Dim matchFound As Boolean = False
                ' Linear scan of the current list for each incoming profile, so the cost grows
                ' with the product of both list sizes.
                For Each sp As DataRoot.Generic.Element.ShowProfile In Me.cm_Show_Profile_List
                    If sp.Id = tmpProfile.Id Then
                        ' Existing objects keep their identity; only Name is copied across, and
                        ' the rest of the parsed object is discarded.
                        sp.Name = tmpProfile.Name
                        matchFound = True
                        Exit For
                    End If
                Next
                If Not matchFound Then
                    tmpAdd.Add(tmpProfile)
                End If
            Next
            'We cant modify a resource while enumerating it.
            For Each tmpProfile As DataRoot.Generic.Element.ShowProfile In tmpAdd
                ' New profiles are added after the scan finishes, again to avoid changing the list
                ' during enumeration; each add reaches listeners through CollectionChanged.
                Me.cm_Show_Profile_List.TryAdd(tmpProfile, Nothing)
            Next
        End Sub

        ''' <summary>
        ''' Carries both old and new text, raised only when the stored value actually changes.
        ''' </summary>
        Public Event FaderListStringChanged As EventHandler(Of FaderListStringChangedEventArgs)

        Private Sub OnFaderListStringChanged(ByVal e As FaderListStringChangedEventArgs)
            RaiseEvent FaderListStringChanged(Me, e)
        End Sub

        _
           <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
        Public Property FaderList() As String
            Get
                Dim _value As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    _value = Me.m_FaderList
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return _value
            End Get
            Set(ByVal value As String)
                ' Old value and change flag are captured inside the write lock so the event
                ' reports exactly the text that was replaced.
                Dim _
                   _changed As Boolean = False
                Dim _
                   _oldValue As String = String.Empty
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Not Me.m_FaderList = value Then
                        _oldValue = Me.m_FaderList
                        Me.m_FaderList = value
                        _changed = True
                    End If
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                ' Raised after the lock is released. Example: changing "" to "1,2" sends old ""
                ' and new "1,2"; setting "1,2" again raises nothing.
                If _changed Then
                    Me.OnFaderListStringChanged(New FaderListStringChangedEventArgs(Me, _oldValue, value))
                End If
            End Set
        End Property

        _
           <SapSubObjectList()> _
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                ' A new empty list is built on every call, so this object reports no children and
                ' anything added to the returned list is lost.
                Return New SapObjectList(Of ILwcpObject)
            End Get
        End Property

#Region "ILwcMessageObject Methods"
        ''' <summary>
        ''' Cleans the incoming value first, matches the name case-insensitively, and writes only
        ''' when the value differs. The result holds PropertyName exactly as passed when something
        ''' changed, otherwise it is empty. Example: ("showprofid", "7") returns {"showprofid"} if
        ''' ShowProfID was "3" and an empty list if it was already "7". Names not listed here return
        ''' an empty list and are not passed to the base.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim changed As Boolean = False
            value = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "ShowProfID", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.ShowProfID = value Then
                    Me.ShowProfID = value
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "ShowProfName", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.ShowProfName = value Then
                    Me.ShowProfName = value
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "ShowProfStat", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.ShowProfStat = value Then
                    Me.ShowProfStat = value
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "ShowProfList", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.ShowProfList = value Then
                    ' Set through the property, not the field, so the parse-and-merge of the
                    ' profile list runs.
                    Me.ShowProfList = value
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "FaderList", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.FaderList = value Then
                    ' Likewise through the property so FaderListStringChanged is raised.
                    Me.FaderList = value
                    changed = True
                End If
            Else
                ' ObjectFullName is recognised but left alone, so it always yields an empty change
                ' list.
                If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                    'ignore I want a property value handled by a virtual inherited property.
                ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                    'use the new setter because there this is a virtual override 
                    If Not Me.Name = value Then
                        ' Name and Id are overridable in the base, so going through the properties
                        ' keeps any override's setter in effect.
                        Me.Name = value
                        changed = True
                    End If
                ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                    'use the new setter because there this is a virtual override 
                    If Not Me.Id = value Then
                        Me.Id = value
                        changed = True
                    End If
                End If
            End If
            Dim changedLst As New List(Of String)
            If changed Then
                changedLst.Add(PropertyName)
            End If

            Return changedLst
        End Function

        ''' <summary>
        ''' Maps each known name to its property and falls back to the base class for anything it
        ''' doesn't match. Names include the object-level ones (ObjectChildren, Children,
        ''' Properties), so callers can read those through one entry point.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim value As Object = Nothing
            If String.Equals(propertyName, "ShowProfID", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ShowProfID
            ElseIf String.Equals(propertyName, "ShowProfName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ShowProfName
            ElseIf String.Equals(propertyName, "ShowProfStat", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ShowProfStat
            ElseIf String.Equals(propertyName, "ShowProfList", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ShowProfList
            ElseIf String.Equals(propertyName, "FaderList", StringComparison.OrdinalIgnoreCase) Then
                value = Me.FaderList
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' Each call returns a fresh empty list, so this value is never Nothing and never
                ' reaches the base fallback.
                value = CType(Me.ObjectChildren, Object)
            ElseIf String.Equals(propertyName, "Show_Profile_List", StringComparison.OrdinalIgnoreCase) Then
                value = CType(Me.Show_Profile_List, Object)
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ObjectProperties
            End If
            ' The fallback also fires when a matched property itself yields Nothing, such as an
            ' unset Name, not only for unknown names.
            If value Is Nothing Then
                value = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return value
        End Function


#End Region

    End Class


    <SapObjectAttribute()> _
    Public Class BUT
        Inherits DataRoot.Generic.ButtonPanel.BUT

        ''' <summary>
        ''' The logger field belongs to ButtonBase, so this assignment replaces the logger seen by
        ''' every class that reads that shared field, not only BUT.
        ''' </summary>
        Shared Sub New()
            DataRoot.Generic.ButtonPanel.ButtonBase.sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Lets the base produce the outgoing data from the original value, then applies the same
        ''' value locally and raises OnSapObjectPropertyChanged once per entry in the returned list.
        ''' The returned data is the base's result, unaffected by the local update.
        ''' </summary>
        Public Overrides Function ConvertPropertyValueBeforeDivertToDevice(ByVal propertyName As String, ByVal value As String) _
           As String
            Dim data As String = MyBase.ConvertPropertyValueBeforeDivertToDevice(propertyName, value)

            Dim changed As List(Of String) = Me.SetPropertyValueByName(propertyName, value)
            For Each str As String In changed
                Me.OnSapObjectPropertyChanged(propertyName, Nothing)
            Next
            Return data
        End Function

        ''' <summary>
        ''' Pass-through to the base so BUT keeps the base handling of names.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) _
           As System.Collections.Generic.List(Of String)
            Return MyBase.SetPropertyValueByName(PropertyName, value)
        End Function

        ''' <summary>
        ''' Pass-through read, kept alongside the set override.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Return MyBase.GetPropertyValueByName(propertyName)
        End Function
    End Class


    <SapObjectAttribute()> _
    Public Class DISP
        Inherits DataRoot.Generic.ButtonPanel.DISP

        ''' <summary>
        ''' Held by DISP itself, unlike BUT, which writes into the shared ButtonBase field.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger

        Shared Sub New()
            sm_Logger = NLog.LogManager.GetLogger(GetType(DISP).FullName)
        End Sub

        ''' <summary>
        ''' No explicit MyBase.New, so the language calls the base parameterless constructor
        ''' implicitly.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Same order as in BUT: the base converts first, then the value is applied locally. DISP's
        ''' SetPropertyValueByName returns at most one name, so the change event fires at most once.
        ''' </summary>
        Public Overrides Function ConvertPropertyValueBeforeDivertToDevice(ByVal propertyName As String, ByVal value As String) _
           As String
            Dim data As String = MyBase.ConvertPropertyValueBeforeDivertToDevice(propertyName, value)

            Dim changed As List(Of String) = Me.SetPropertyValueByName(propertyName, value)
            For Each str As String In changed
                Me.OnSapObjectPropertyChanged(propertyName, Nothing)
            Next
            Return data
        End Function

#Region "ILwcMessageObject Methods"
        ''' <summary>
        ''' Only TEXT, ObjectName and ObjectId can change here; ObjectFullName and any other name
        ''' give an empty list without calling the base.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim changed As Boolean = False
            value = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.TEXT = value Then
                    Me.TEXT = value
                    changed = True
                End If
            Else
                If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                    'ignore I want a property value handled by a virtual inherited property.
                ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                    'use the new setter because there this is a virtual override 
                    If Not Me.Name = value Then
                        Me.Name = value
                        changed = True
                    End If
                ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                    'use the new setter because there this is a virtual override 
                    If Not Me.Id = value Then
                        Me.Id = value
                        changed = True
                    End If
                End If
            End If
            Dim changedLst As New List(Of String)
            If changed Then
                changedLst.Add(PropertyName)
            End If

            Return changedLst
        End Function

        ''' <summary>
        ''' Reads TEXT plus the object-level names and falls back to the base when no match gives a
        ''' value.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim value As Object = Nothing
            If String.Equals(propertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                value = Me.TEXT
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                value = CType(Me.ObjectChildren, Object)
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ObjectProperties
            End If
            If value Is Nothing Then
                value = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return value
        End Function

#End Region
    End Class

End Namespace
