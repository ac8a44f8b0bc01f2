' The root of an Lwcp data tree: it keeps top-level message objects in a concurrent collection,
' seeds and applies updates, and reads or writes property values by object path.
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp
    Public Interface ILwcpRoot
        Inherits IDataRoot, ISapObject

        ReadOnly Property Children As IConcurrentCollection(Of ILwcpMessageObject)

        Event _devNewDeviceName As EventHandler

        Function GetObjectValue(path As String) As Object


        ''' <summary>
        ''' SeedUpdate takes raw text, whereas ExecuteUpdate takes a received message and returns a
        ''' list of property-changed event arguments.
        ''' </summary>
        Sub SeedUpdate(update As String)

        Function GetLwcpObjectPath(objectPath As String) As String


        ''' <summary>
        ''' GetLwcpObject returns the object itself; GetLwcpObjectPath returns only a path string.
        ''' </summary>
        Function GetLwcpObject(objectPath As String) As ILwcpMessageObject


        Function GetLwcpPropertyValue(objectPath As String, propertyName As String) As String

        ''' <summary>
        ''' The setter takes the path, property name and value all as strings, matching the string
        ''' returned by GetLwcpPropertyValue.
        ''' </summary>
        Sub SetLwcpPropertyValue(objectPath As String, propertyName As String, propertyValue As String)

        Function GetLwcpRootObjects() As IList(Of ILwcpMessageObject)

        Function ExecuteUpdate(update As MessageReceivedEventArgs(Of LwcpMessage)) As IList(Of SapObjectPropertyChangedEventArgs)

    End Interface
End Namespace
