Imports System.Reflection
Imports SeltaVo.Reflection

Namespace Sap2

    '''<summary>Represents a SAP Manager object. Managers manage collections of SAP Objects and is a tool for organizing objects.</summary>
    <SapObject()>
    Public MustInherit Class SapObjectManagerBase(Of TChild As Class)
            Inherits Collections.Concurrent.Generic.BubblingNotifyingCollection(Of TChild)
            Implements ISapObjectManager


        ''' <summary>
        ''' The logger is shared per closed generic type, because each TChild gets its own static
        ''' field.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapObjectManagerBase(Of TChild)).FullName)

        Public ReadOnly Property ObjectType As System.Type Implements ISapObjectManager.ObjectType
            Get
                Return GetType(TChild)
            End Get
        End Property


        'Super Simplified, essentially a collection/list object.
        Public Sub New()
            MyBase.New(True)
        End Sub

        ''' <summary>
        ''' Add goes through AddObject, so the attribute and duplicate checks also apply here.
        ''' </summary>
        Public Overloads Sub Add(item As TChild)
            AddObject(item)
        End Sub

        '''<summary>Adds new objects to the manager</summary>
        Public Overloads Sub AddObjects(ByVal ParamArray target() As Object)
            ' Items that are not TChild, including Nothing, are skipped without logging.
            For Each obj As Object In target
                Dim Childobj As TChild = TryCast(obj, TChild)
                If Childobj IsNot Nothing Then Me.AddObject(Childobj)
            Next
        End Sub

        '''<summary>Adds new objects to the manager</summary>
        Public Overloads Sub AddObjects(ByVal ParamArray target() As TChild)
            ' Every item goes through AddObject(TChild), so an override of that method also
            ' changes these bulk paths.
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
            ' Only types marked with SapObjectAttribute are accepted, and target must not be
            ' Nothing. An item already in the manager according to Contains is logged and not
            ' added again.
            If target.GetType().GetCustomAttribute(Of SapObjectAttribute)() IsNot Nothing Then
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
