' The root of the Sap2 object tree: a concurrent, disposable collection that is also a Sap2
' object, taking client messages through one method per operation and raising events for property
' changes, added and removed paths, cluster processing, mounts and sending messages home.
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Lwcp

Namespace Sap2

    Public Interface ISapRoot
        Inherits IDataRoot
        Inherits ISapObject
        Inherits IConcurrentCollection
        Inherits IDisposable

#Region "Raised events"

        ''' <summary>
        ''' This event is raised any time a property is changed on an object. 
        ''' </summary>
        Event DirectSapPropertyChanged As EventHandler(Of SapPropertyChangedEventArgs)
        ''' <summary>
        ''' Adding and removing a path share one event argument type.
        ''' </summary>
        Event ObjectPathAdded As EventHandler(Of ObjectPathAddedOrRemovedEventArgs)
        Event ObjectPathRemoved As EventHandler(Of ObjectPathAddedOrRemovedEventArgs)
        Event ProcessClusterMessageAgainstSubscriptions As EventHandler(Of SapRaiseMessageEventArgs)
        ''' <summary>
        ''' The same event name and argument type appear on ISapInterpreter.
        ''' </summary>
        Event NeedMountedSapObject As EventHandler(Of NeedSapObjectForMountingEventArgs)

        Event NeedSendSapMessageHome As EventHandler(Of NeedSendSapMessageHomeEventArgs)
#End Region

        ''' <summary>
        ''' Each operation method takes the requesting client and its message and returns a list of
        ''' messages, so one request can produce several messages or none.
        ''' </summary>
        Function SetObjectValue(ByVal client As ISapClient, ByVal message As SapMessage) As IList(Of SapMessage)

        Function GetObjectValue(ByVal client As ISapClient, ByVal message As SapMessage) As IList(Of SapMessage)

        Function SyncObjectValue(ByVal client As ISapClient, ByVal message As SapMessage) As IList(Of SapMessage)

        Function SubscribeToObject(ByVal client As ISapClient, ByVal message As SapMessage) As IList(Of SapMessage)

        Function UnSubscribeFromObject(ByVal client As ISapClient, ByVal message As SapMessage) As IList(Of SapMessage)

        Function RequestPropertyFormats(ByVal client As ISapClient, ByVal message As SapMessage) As IList(Of SapMessage)

        Function InitObject(ByVal client As ISapClient, ByVal message As SapMessage) As IList(Of SapMessage)

        Function NukeObject(client As ISapClient, message As SapMessage) As IList(Of SapMessage)

        ''' <summary>
        ''' Redirectors is ByRef, so the method can hand back the matching redirectors with its
        ''' Boolean answer; it takes the Lwcp message interface, so any ILwcpMessage is accepted.
        ''' </summary>
        Function IsRedirectObjectPath(ByVal message As Lwcp.ILwcpMessage, ByRef Redirectors As List(Of ISapRedirector)) As Boolean
        ''' <summary>
        ''' Both flags are required, so every caller states whether mounts and cluster objects are
        ''' searched.
        ''' </summary>
        Function FindObject(objectPath As String, includeMounts As Boolean, includeCluster As Boolean) As ISapObject
        ''' <summary>
        ''' FindObjectPath is the reverse lookup, from an object to its path string.
        ''' </summary>
        Function FindObjectPath(sapObject As ISapObject) As String


    End Interface


End Namespace
