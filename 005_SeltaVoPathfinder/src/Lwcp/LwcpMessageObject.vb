' A node of an LWCP object tree: a full name made of a name and an id, a list of properties and a
' list of child nodes. Name and Id read and write through FullName. GetChildren and GetProperties
' return array snapshots, and the by-name lookups search those snapshots.
Imports SeltaVo.Pathfinder.Data.DataRoot

Namespace Lwcp
    Public Class LwcpMessageObject
        Implements ILwcpMessageObject

        Public Property FullName As LwcpMessageObjectFullName Implements ILwcpMessageObject.FullName

        Public Property Properties As List(Of LwcpMessageProperty)

        Public Property Children As List(Of LwcpMessageObject)

        ''' <summary>
        ''' Builds a new list on each read, so adding to or removing from the returned list does not
        ''' change Children.
        ''' </summary>
        Private ReadOnly Property ILwcpMessageObject_Children As IList(Of ILwcpMessageObject) Implements ILwcpMessageObject.Children
            Get
                Return Children.Cast(Of ILwcpMessageObject).ToList
            End Get
        End Property

        ''' <summary>
        ''' FullName is a structure, so a changed part is stored by building a new FullName that
        ''' keeps the other part.
        ''' </summary>
        Public Property Name As String Implements ILwcpMessageObject.Name
            Get
                Return FullName.Name
            End Get
            Set(value As String)
                If Not value = FullName.Name Then
                    FullName = New LwcpMessageObjectFullName(value, FullName.Id)
                End If
            End Set
        End Property

        Public Property Id As String Implements ILwcpMessageObject.Id
            Get
                Return FullName.Id
            End Get
            Set(value As String)
                If Not value = FullName.Id Then
                    FullName = New LwcpMessageObjectFullName(FullName.Name, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Visual Basic's = treats Nothing and an empty string as equal, so these assignments leave
        ''' a Nothing part of the default FullName unchanged.
        ''' </summary>
        Public Sub New()
            Name = String.Empty
            Id = String.Empty
            Properties = New List(Of LwcpMessageProperty)
            Children = New List(Of LwcpMessageObject)
        End Sub

        Public Overrides Function ToString() As String
            Return ToString(Me)
        End Function

        Public Shared Overloads Function ToString(ByVal source As LwcpMessageObject) As String
            Return source.FullName.ToString
        End Function

        ''' <summary>
        ''' Returns a copy, so a caller can keep enumerating while Children is changed.
        ''' </summary>
        Public Function GetChildren() As IEnumerable(Of ILwcpMessageObject) Implements ILwcpMessageObject.GetChildren
            Return Children.ToArray
        End Function

        Public Function GetChild(name As String) As ILwcpMessageObject Implements ILwcpMessageObject.GetChild
            Return GetChildren.GetChildByName(name)
        End Function

        Public Function GetProperties() As IEnumerable(Of ILwcpMessageProperty) Implements ILwcpMessageObject.GetProperties
            Return Properties.ToArray
        End Function

        Public Function GetProperty(name As String) As ILwcpMessageProperty Implements ILwcpMessageObject.GetProperty
            Return GetProperties.GetPropertyByName(name)
        End Function

    End Class

End Namespace
