' Models a fader channel object that adds three things to the Fader base: the loaded channel
' string, a raw source-list string, and a list of SourceProfile objects kept in step with that
' string. Writing src_list, directly or through SetPropertyValueByName, raises
' SrcListStringChanged. The class handles its own event by parsing the string with
' SourceProfile.ParseProfileList and merging the result into m_Src_Profile_List. That list's
' CollectionChanged handler turns additions and deletions into FachSourceProfileAdded and
' FachSourceProfileRemoved. The string fields go through the inherited m_ThreadLocker, and
' property change events are raised only after the lock is released.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports NLog

Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Logging
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.ThreadLocker
Imports SeltaVo.StaticObjectFunctions


Namespace Lwcp.DataRoot.Generic.Element

    <SapObject()>
    Public Class FaCH
        Inherits Fader
        Implements IFaCh

        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(FaCH).FullName)

        ''' <summary>
        ''' Don't call this unless you are teh Sap Deserializer
        ''' </summary>
        Public Sub New()
            ' The base constructor runs first, then the three fields are set under the write lock.
            ' If TryEnterWriteLock(-1) returns False, the strings stay Nothing and no profile list
            ' is created.
            MyBase.New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Src_Lwch = String.Empty

                m_Src_List = String.Empty


                ' Assigning the WithEvents field is what attaches the three Handles
                ' m_Src_Profile_List handlers below. Replacing this field later would move those
                ' handlers to the new list.
                m_Src_Profile_List = New SapObjectList(Of SourceProfile)
                m_ThreadLocker.ExitWriteLock()

            End If


        End Sub

        Public Sub New(identifier As String)
            ' Chains to the parameterless constructor so the fields and the list exist before Id
            ' is assigned.
            Me.New

            Id = identifier
        End Sub

        ''' <summary>
        ''' Only non-null SourceProfile items count. ItemAdded raises FachSourceProfileAdded,
        ''' ItemDeleted raises FachSourceProfileRemoved, and any other ListChangedType raises
        ''' nothing.
        ''' </summary>
        Private Sub m_Src_Profile_List_CollectionChanged(sender As Object, e As ISACollectionChangedEventArgs) Handles m_Src_Profile_List.CollectionChanged
            If (Not e.ChangedItem Is Nothing) Then
                Dim profile As SourceProfile = TryCast(e.ChangedItem, SourceProfile)

                If (Not profile Is Nothing) Then
                    If (e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded) Then

                        OnFachSourceProfileAdded(New FachSourceProfileListChangedEventArgs(profile))

                    ElseIf (e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted) Then

                        OnFachSourceProfileRemoved(New FachSourceProfileListChangedEventArgs(profile))

                    End If
                End If

            End If
        End Sub

        Private Sub m_Src_Profile_List_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Src_Profile_List.SubObjectAdded

            ' Forwards the list's sub-object notifications to the inherited _SubObjectAdded and
            ' _SubObjectRemoved handlers, passing the list itself as sender.
            _SubObjectAdded(sender, e, False)

        End Sub

        Private Sub m_Src_Profile_List_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Src_Profile_List.SubObjectRemoved

            _SubObjectRemoved(sender, e)

        End Sub

#Region "SAP properties"
        ''' <summary>
        ''' The two strings are accessed through m_ThreadLocker in the property accessors.
        ''' m_Src_Profile_List is set once in the constructor, and MergeProfileList enumerates and
        ''' changes it directly.
        ''' </summary>
        Private m_Src_Lwch As String
        Private WithEvents m_Src_Profile_List As SapObjectList(Of SourceProfile)
        Private m_Src_List As String
#End Region

#Region " Lwcp Propeties"
        ''' <summary>
        ''' The livewire channel that is currently loaded to this fader
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "", SyntaxType:=SapPropertyAttribute.SyntaxTypes.OPT, DirectSubscriptionOnly:=False, IsStable:=True, SyntaxUsage:="SapSingle:(get @ ObjectId Name, Lwch $MAX_DEPTH=1),Lwch,Name", IsSimpleUi:=True, UiDescription:="The livewire channel that is currently loaded to this fader", UiAlias:="Current Livewire Channel")>
        Public Property src_lwch As String
            Get
                ' Starts as String.Empty so a failed read-lock attempt returns an empty string
                ' rather than Nothing.
                Dim value As String = String.Empty

                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then

                    value = Me.m_Src_Lwch

                    Me.m_ThreadLocker.ExitReadLock()
                End If

                Return value
            End Get
            Set(value As String)
                Dim valueSet As Boolean = False
                Dim oldValue As String = String.Empty

                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    ' Only a real change is stored and reported, so assigning the same text leaves
                    ' valueSet False and fires no event. The old value is captured while still
                    ' locked, so the args carry the exact pair; a change from "3" to "7" gives
                    ' LoadedLwchChangedEventArgs("3", "7").
                    If (Me.m_Src_Lwch <> value) Then

                        oldValue = Me.m_Src_Lwch
                        Me.m_Src_Lwch = value
                        valueSet = True

                    End If

                    Me.m_ThreadLocker.ExitWriteLock()
                End If

                ' The event is raised after ExitWriteLock so handlers can read the properties
                ' again through the read lock.
                If (valueSet) Then
                    OnFachLoadedLwchChanged(New LoadedLwchChangedEventArgs(oldValue, value))
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property src_list As String Implements IFaCh.src_list
            Get
                Dim value As String = String.Empty

                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then

                    value = Me.m_Src_List

                    Me.m_ThreadLocker.ExitReadLock()
                End If

                Return value
            End Get
            Set(value As String)
                Dim valueSet As Boolean = False

                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    ' Same change test as src_lwch, but no old value is kept because the event
                    ' args carry only this object and the new string.
                    If (Me.m_Src_List <> value) Then
                        Me.m_Src_List = value
                        valueSet = True
                    End If

                    Me.m_ThreadLocker.ExitWriteLock()
                End If

                ' Raising SrcListStringChanged here drives FaCH_SrcListStringChanged, so each
                ' change of src_list rebuilds the profile list. Writing an equal string skips the
                ' reparse.
                If (valueSet) Then
                    OnSrcListStringChanged(New SrcListStringChangedEventArgs(Me, value))
                End If
            End Set
        End Property

        <SapSubObjectList(New Type() {GetType(SourceProfile)})>
        Public ReadOnly Property Src_Profile_List As SapObjectList(Of SourceProfile) Implements IFaCh.Src_Profile_List
            Get
                ' The fresh empty list is only a fallback for a failed read lock. Normally the
                ' live m_Src_Profile_List instance is returned, so callers that change it change
                ' this object's profiles.
                Dim value As New SapObjectList(Of SourceProfile)

                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    value = Me.m_Src_Profile_List
                    Me.m_ThreadLocker.ExitReadLock()
                End If

                Return value
            End Get
        End Property

#End Region


        Private Sub FaCH_SrcListStringChanged(sender As Object, e As SrcListStringChangedEventArgs) Handles Me.SrcListStringChanged
            ' Reads src_list again instead of using the event args, so it parses the value current
            ' when the handler runs. A Nothing result from ParseProfileList becomes an empty
            ' dictionary, which makes the merge remove every existing profile.
            Dim profileList As Dictionary(Of String, SourceProfile) = SourceProfile.ParseProfileList(src_list)

            If (profileList Is Nothing) Then
                profileList = New Dictionary(Of String, SourceProfile)
            End If

            MergeProfileList(profileList)

        End Sub

        ''' <summary>
        ''' Reconciles m_Src_Profile_List with the parsed dictionary by Id, keeping existing
        ''' SourceProfile instances where it can. Example: with existing Ids A and B and parsed Ids
        ''' B and C, A is removed, B keeps its object but takes the parsed Lwch and Name, and the
        ''' parsed C object is added. The first pass checks dictionary keys against each existing
        ''' Id; the second pass matches profile.Id.
        ''' </summary>
        Private Sub MergeProfileList(profileList As Dictionary(Of String, SourceProfile))

            If (Not profileList Is Nothing) Then
                ' Removals are collected first and applied afterwards so the list is not modified
                ' while it is being enumerated.
                Dim toRemove As New List(Of SourceProfile)

                'Get all of the profile that are already in the profile list that aren't in the lise we are merging
                For Each p As SourceProfile In Me.m_Src_Profile_List

                    If (profileList.ContainsKey(p.Id) = False) Then
                        toRemove.Add(p)
                    End If

                Next p

                'remove them
                For Each sp As SourceProfile In toRemove
                    Me.m_Src_Profile_List.TryRemove(sp, Nothing)
                Next sp

                ' The same variable is reused to collect the new profiles to add.
                toRemove = New List(Of SourceProfile)

                'Now add they profiles that aren't already in the source profile list
                For Each profile As SourceProfile In profileList.Values
                    Dim profExists As Boolean = False

                    For Each p As SourceProfile In Me.m_Src_Profile_List

                        ' A match updates the existing object's Lwch and Name in place instead of
                        ' replacing it, so profiles that persist get no remove/add pair.
                        If (p.Id = profile.Id) Then
                            p.Lwch = profile.Lwch
                            p.Name = profile.Name
                            profExists = True
                            Exit For
                        End If

                    Next

                    If (profExists = False) Then
                        toRemove.Add(profile)
                    End If


                Next

                ' Additions are applied after the scan for the same reason as removals, and the
                ' parsed SourceProfile objects themselves become list members.
                For Each sp As SourceProfile In toRemove
                    Me.m_Src_Profile_List.TryAdd(sp, Nothing)
                Next

            End If
        End Sub


#Region "IlwcpMessageObject implementation"


        Public Overrides Function GetSeeds() As List(Of String)
            ' Delegates to the shared overload, which can build the seed text for any FaCH
            ' instance.
            Return GetSeeds(Me)
        End Function

        ''' <summary>
        ''' Builds one request line from these parts: the Get operation, the literal FaCH, the id
        ''' separator, the object's Id, a space, and the comma-joined Sap-decorated property names,
        ''' ending with ControlChars.CrLf. For Id 5 and properties src_lwch and src_list, the line
        ''' reads as {Get} FaCH{separator}5 src_lwch,src_list followed by CRLF.
        ''' </summary>
        Public Shared Overloads Function GetSeeds(fader As FaCH) As List(Of String)
            Dim obj As New List(Of String)
            Dim SAPPropList As List(Of String) = StaticObject.GetSapDecoratedPropertyNames(fader, True)

            Dim strList As String = String.Join(",", SAPPropList.ToArray)

            obj.Add(String.Concat(String.Format("{0} {1}{2}{3} {4}", LwcpMessage.Operations.Get, "FaCH", LwcpMessageBase.GetIdSeparator, fader.Id, strList), New String(ControlChars.CrLf)))


            Return obj
        End Function

        ''' <summary>
        ''' get all of the subobject(property)lists for this SubclassType
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, System.Collections.IEnumerable)
            ' Extends the base dictionary with this class's profile list. Dictionary.Add throws if
            ' the base dictionary already holds a Src_Profile_List key.
            Dim propertyList As Dictionary(Of String, System.Collections.IEnumerable) = MyBase.GetSapSubObjectLists
            propertyList.Add("Src_Profile_List", Me.Src_Profile_List)

            Return propertyList
        End Function

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim propValue As String

            Dim propertySet As Boolean = False

            ' The raw value passes through LwcpMessageProperty.CleanString before any comparison,
            ' so the cleaned form is both compared and stored.
            propValue = LwcpMessageProperty.CleanString(value)

            ' Names match case-insensitively, and each branch assigns only when the cleaned value
            ' differs, so re-sending the current value reports nothing. Setting src_list here also
            ' triggers the parse and merge of the profile list through its setter. Names not
            ' listed are ignored and are not passed to the base class.
            If (String.Equals(PropertyName, "src_lwch", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.src_lwch <> propValue) Then
                    Me.src_lwch = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "src_list", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.src_list <> propValue) Then
                    Me.src_list = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "OFF_But", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.OFF_But <> propValue) Then
                    Me.OFF_But = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "ON_But", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.ON_But <> propValue) Then
                    Me.ON_But = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "ON_State", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.ON_State <> propValue) Then
                    Me.ON_State = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "Mute_State", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Mute_State <> propValue) Then
                    Me.Mute_State = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Asg_PGM1 <> propValue) Then
                    Me.Asg_PGM1 = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Asg_PGM2 <> propValue) Then
                    Me.Asg_PGM2 = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Asg_PGM3 <> propValue) Then
                    Me.Asg_PGM3 = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Asg_PGM4 <> propValue) Then
                    Me.Asg_PGM4 = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Asg_PREV <> propValue) Then
                    Me.Asg_PREV = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Fader_Gain <> propValue) Then
                    Me.Fader_Gain = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "src_id", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.src_id <> propValue) Then
                    Me.src_id = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "src_name", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.src_name <> propValue) Then
                    Me.src_name = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "talkback", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.talkback <> propValue) Then
                    Me.talkback = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.tt_cr <> propValue) Then
                    Me.tt_cr = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "tt_prev", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.tt_prev <> propValue) Then
                    Me.tt_prev = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.tt_st <> propValue) Then
                    Me.tt_st = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then

                'This is just for serialization purposes
            ElseIf (String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then
                ' ObjectName and ObjectId map onto the inherited Name and Id.
                If (Me.Name <> propValue) Then
                    Me.Name = propValue
                    propertySet = True
                End If
            ElseIf (String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Id <> propValue) Then
                    Me.Id = propValue
                    propertySet = True
                End If
            End If

            ' Returns a one-element list holding the name as the caller spelled it when something
            ' changed, otherwise an empty list, never Nothing.
            Dim result As New List(Of String)

            If (propertySet) Then
                result.Add(PropertyName)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Looks up getters by protocol name, case-insensitively. This includes collection values
        ''' such as Src_Profile_List and ObjectChildren, which SetPropertyValueByName does not
        ''' accept.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim value As Object = Nothing

            If (String.Equals(propertyName, "src_lwch", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.src_lwch
            ElseIf (String.Equals(propertyName, "src_list", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.src_list
            ElseIf (String.Equals(propertyName, "Src_Profile_List", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Src_Profile_List
            ElseIf (String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.ObjectChildren
            ElseIf (String.Equals(propertyName, "OFF_But", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.OFF_But
            ElseIf (String.Equals(propertyName, "ON_But", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.ON_But
            ElseIf (String.Equals(propertyName, "ON_State", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.ON_State
            ElseIf (String.Equals(propertyName, "Mute_State", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Mute_State
            ElseIf (String.Equals(propertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Asg_PGM1
            ElseIf (String.Equals(propertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Asg_PGM2
            ElseIf (String.Equals(propertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Asg_PGM3
            ElseIf (String.Equals(propertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Asg_PGM4
            ElseIf (String.Equals(propertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Asg_PREV
            ElseIf (String.Equals(propertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Fader_Gain
            ElseIf (String.Equals(propertyName, "src_id", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.src_id
            ElseIf (String.Equals(propertyName, "src_name", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.src_name
            ElseIf (String.Equals(propertyName, "talkback", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.talkback
            ElseIf (String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.tt_cr
            ElseIf (String.Equals(propertyName, "tt_prev", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.tt_prev
            ElseIf (String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.tt_st
            ElseIf (String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.FullName
            ElseIf (String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Name
            ElseIf (String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Id
            ElseIf (String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Children
            ElseIf (String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase)) Then
                value = Me.Properties
            ElseIf (String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase)) Then
                value = ObjectProperties
            End If

            ' Unmatched names fall through to the base class. A matched name whose getter returned
            ' Nothing is also asked of the base class.
            If (value Is Nothing) Then
                value = MyBase.GetPropertyValueByName(propertyName)
            End If


            Return value
        End Function

#End Region


#Region " Event Triggers"
        ''' <summary>
        ''' Raised from the m_Src_Profile_List CollectionChanged handler for SourceProfile additions
        ''' and deletions, with the affected profile in the args.
        ''' </summary>
        Public Event FachSourceProfileAdded As EventHandler(Of FachSourceProfileListChangedEventArgs)
        Public Event FachSourceProfileRemoved As EventHandler(Of FachSourceProfileListChangedEventArgs)

        Private Sub OnFachSourceProfileAdded(e As FachSourceProfileListChangedEventArgs)
            RaiseEvent FachSourceProfileAdded(Me, e)
        End Sub

        Private Sub OnFachSourceProfileRemoved(e As FachSourceProfileListChangedEventArgs)
            RaiseEvent FachSourceProfileRemoved(Me, e)
        End Sub

        ''' <summary>
        ''' Besides outside subscribers, FaCH_SrcListStringChanged listens to this event to rebuild
        ''' the profile list.
        ''' </summary>
        Public Event SrcListStringChanged As EventHandler(Of SrcListStringChangedEventArgs)

        Private Sub OnSrcListStringChanged(e As SrcListStringChangedEventArgs)
            RaiseEvent SrcListStringChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Raised by the src_lwch setter with the previous and new channel strings.
        ''' </summary>
        Public Event FachLoadedLwchChanged As EventHandler(Of LoadedLwchChangedEventArgs)

        Private Sub OnFachLoadedLwchChanged(e As LoadedLwchChangedEventArgs)
            RaiseEvent FachLoadedLwchChanged(Me, e)
        End Sub

#End Region


    End Class
End Namespace
