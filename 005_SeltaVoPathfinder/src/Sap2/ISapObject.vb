Imports System.Collections.Generic

Namespace Sap2

    Public Interface ISapObject
        Inherits IAccessor
        Inherits ISapObjectMounting

#Region "SAP V2 Properties and Events"

        ReadOnly Property SapId As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property SapObjectType As String
        Property PrimaryObjectPath As String
        Property SubVersion As DateTimeOffset
        ReadOnly Property HostsMountPoints As Boolean
        ReadOnly Property MountedAtPaths As System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

        Event SubObjectAdded As EventHandler(Of SubObjectAddRemoveEventArgs)
        Event SubObjectRemoved As EventHandler(Of SubObjectAddRemoveEventArgs)
        Event BeingRemoved As EventHandler(Of EventArgs)
        Event SapObjectPropertyChanged As EventHandler(Of SapObjectPropertyChangedEventArgs)
        Event NeedSapObjectForMounting As EventHandler(Of NeedSapObjectForMountingEventArgs)
#End Region

#Region "SAP V2 Methods"

        ''' <summary>
        ''' The two flags decide whether sub-object lists and mounted objects are included.
        ''' </summary>
        Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)

        Function GetSapSubObjectLists() As Dictionary(Of String, System.Collections.IEnumerable)

        Function GetSapObjectName() As String

        ''' <summary>
        ''' GetSapObjectNameWithId differs from GetSapObjectName by adding the id.
        ''' </summary>
        Function GetSapObjectNameWithId() As String

        Function GetPropertyNames() As List(Of String)

        Function GetSapProperties(Optional excludeList As Dictionary(Of String, SapMessageProperty) = Nothing) As List(Of SapMessageProperty)


        ''' <summary>
        ''' This performs the last actions before this object and all its children are deleted.
        ''' </summary>
        Sub ExecuteRemoval()


        ''' <summary>
        ''' Lets an object rewrite a value before it goes to a device. Both the input and the result
        ''' are strings.
        ''' </summary>
        Function ConvertPropertyValueBeforeDivertToDevice(ByVal propertyName As String, ByVal value As String) As String

        ''' <summary>
        ''' This raises a sap property changed event.  This is used internally by special objects with commands that don't center around a 
        ''' property change.
        ''' </summary>
        Sub RaiseSapPropertyChanged(propertyName As String, Optional originatingMessage As SapMessage = Nothing)
#End Region

    End Interface
End Namespace
