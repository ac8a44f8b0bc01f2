' Holds a typed collection of SAP objects that sits once under the root, and passes its children's
' bubbling property-change events on to its own listeners. Each add method declared here ends in
' the TChild overload of AddObject. That overload admits only types carrying SapObjectAttribute
' and skips items already present. When the list reports an item added or deleted, the
' collection-changed override hooks or unhooks that child's bubbling events. The two child
' handlers then re-raise those events with this manager appended to the object path.
Imports System.Reflection
Imports SeltaVo.Reflection

Namespace Sap2

    '''<summary>Represents a SAP Manager object. Managers manage collections of SAP Objects and is a tool for organizing objects.</summary>
    <SapObject()>
    Public MustInherit Class SapObjectManagerBase(Of TChild As Class)
            Inherits SapObjectList(Of TChild)
            Implements ISapObjectManager

        ''' <summary>
        ''' Raised before a child's bubbled change takes effect; if a listener cancels the args it
        ''' receives, the originating child's args are cancelled too.
        ''' </summary>
        Public Event BubblePropertyChanging As SeltaVo.ComponentModel.BubblePropertyChangingEventHandler Implements SeltaVo.ComponentModel.IBubbleNotifyPropertyChanging.BubblePropertyChanging
        Public Event BubblePropertyChanged As SeltaVo.ComponentModel.BubblePropertyChangedEventHandler Implements SeltaVo.ComponentModel.IBubbleNotifyPropertyChanged.BubblePropertyChanged

        Protected Overridable Sub OnBubblePropertyChanging(ByVal e As SeltaVo.ComponentModel.IBubblePropertyChangingEventArgs)
            RaiseEvent BubblePropertyChanging(Me, e)
        End Sub

        Protected Overridable Sub OnBubblePropertyChanged(ByVal e As SeltaVo.ComponentModel.IBubblePropertyChangedEventArgs)
            RaiseEvent BubblePropertyChanged(Me, e)
        End Sub

        ''' <summary>
        ''' The children's bubbling changes are passed on with this manager in front of the path,
        ''' and a cancel is handed back, as BubblingNotifyingCollection does.
        ''' </summary>
        Protected Overrides Sub SapObjectList_CollectionChanged(sender As Object, e As SeltaVo.Collections.ISACollectionChangedEventArgs)
            ' The base handling runs first. Children that do not implement the bubbling interface
            ' are then ignored. Only ItemAdded and ItemDeleted change subscriptions, so other list
            ' change types leave the handlers as they are.
            MyBase.SapObjectList_CollectionChanged(sender, e)
            Dim child As SeltaVo.ComponentModel.IBubbleNotifyPropertyChanges = TryCast(e.ChangedItem, SeltaVo.ComponentModel.IBubbleNotifyPropertyChanges)
            If child Is Nothing Then Return
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                AddHandler child.BubblePropertyChanging, AddressOf Child_BubblePropertyChanging
                AddHandler child.BubblePropertyChanged, AddressOf Child_BubblePropertyChanged
            ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                RemoveHandler child.BubblePropertyChanging, AddressOf Child_BubblePropertyChanging
                RemoveHandler child.BubblePropertyChanged, AddressOf Child_BubblePropertyChanged
            End If
        End Sub

        Private Sub Child_BubblePropertyChanging(sender As Object, e As SeltaVo.ComponentModel.IBubblePropertyChangingEventArgs)
            ' AppendObjectPath supplies the args this manager's listeners see, and a cancel set on
            ' them is copied back onto the child's original args, so the child learns of the veto.
            Dim eargs As SeltaVo.ComponentModel.IBubblePropertyChangingEventArgs = e.AppendObjectPath(Me)
            OnBubblePropertyChanging(eargs)
            If eargs.Cancelled Then e.Cancel()
        End Sub

        Private Sub Child_BubblePropertyChanged(sender As Object, e As SeltaVo.ComponentModel.IBubblePropertyChangedEventArgs)
            ' A changed event cannot be vetoed, so only a copy with this manager added to the path
            ' is forwarded.
            OnBubblePropertyChanged(e.CopyAndAppendObjectPath(Me))
        End Sub


        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapObjectManagerBase(Of TChild)).FullName)

        Public ReadOnly Property ObjectType As System.Type Implements ISapObjectManager.ObjectType
            Get
                Return GetType(TChild)
            End Get
        End Property


        ''' <summary>
        ''' A manager stands once under the root: its name is its SapObject alias and its id is "0".
        ''' </summary>
        Public Overrides Function GetSapObjectName() As String
            ' The name comes from the concrete runtime type, so each derived manager is looked up
            ' by its own type rather than the base class.
            Return SapObject.GetSapObjectNameByType(Me.GetType())
        End Function

        Public Overrides ReadOnly Property SapId As String
            Get
                ' Every instance reports the same id, so two managers of the same type share both
                ' name and id.
                Return "0"
            End Get
        End Property

        'Super Simplified, essentially a collection/list object.
        Public Sub New()
            MyBase.New(True)
        End Sub

        ''' <summary>
        ''' Routes through AddObject so the attribute check, the duplicate check and any override
        ''' also apply to a plain Add.
        ''' </summary>
        Public Overloads Sub Add(item As TChild)
            AddObject(item)
        End Sub

        '''<summary>Adds new objects to the manager</summary>
        Public Overloads Sub AddObjects(ByVal ParamArray target() As Object)
            ' Items that are not TChild, including Nothing, are skipped without logging; the rest
            ' go through AddObject one at a time.
            For Each obj As Object In target
                Dim Childobj As TChild = TryCast(obj, TChild)
                If Childobj IsNot Nothing Then Me.AddObject(Childobj)
            Next
        End Sub

        '''<summary>Adds new objects to the manager</summary>
        Public Overloads Sub AddObjects(ByVal ParamArray target() As TChild)
            For Each obj As TChild In target
                Me.AddObject(obj)
            Next
        End Sub

        '''<summary>Adds a new object. Override as needed.</summary>
        Public Overridable Overloads Sub AddObject(target As Object) Implements ISapObjectManager.AddObject
            Dim Childobj As TChild = TryCast(target, TChild)
            If Childobj IsNot Nothing Then Me.AddObject(Childobj)
        End Sub

        '''<summary>Adds a new object. Override as needed.</summary>
        Public Overridable Overloads Sub AddObject(target As TChild)
            ' An item is admitted only if its runtime type carries SapObjectAttribute; a Nothing
            ' target throws NullReferenceException at GetType.
            If target.GetType().GetCustomAttribute(Of SapObjectAttribute)() IsNot Nothing Then
                ' Contains keeps duplicates out. A repeated add only logs at Trace level, and a
                ' missing attribute logs at Debug.
                If Not Me.Contains(target) Then
                    Me.TryAdd(target)
                    sm_Logger.Log(NLog.LogLevel.Trace, "Added object of type '{0}' to Manager of type '{1}'", target.GetType().FullName, Me.GetType().Name)
                Else
                    sm_Logger.Log(NLog.LogLevel.Trace, "Could not add object of type '{0}', it is already in the Manager.", target.GetType().FullName)
                End If
            Else
                sm_Logger.Log(NLog.LogLevel.Debug, "Could not add object of type '{0}', missing '{1}'", target.GetType().FullName, GetType(SapObjectAttribute).Name)
            End If
        End Sub
    End Class

End Namespace
