' Holds the shared state of a stacking event (name, description, enabled flag, last-modified stamp
' and owning list) and turns each property change into notifications. Setters conform their input
' and then call OnPropertyChanged. That method stamps LastModified with the current time, raises
' PropertyChanged and, when a parent list is set, tells that list the item at Index changed. Names
' have spaces replaced by underscores and, under a parent, pass through the parent's uniqueness
' check. Derived classes supply Index, cloning, XML and copy text.
Imports Newtonsoft.Json
Imports SeltaVo.Core
Imports System.ComponentModel

Namespace File.StackingEvents
    Partial Public MustInherit Class StackingEventBase
        Implements ICloneable, IStackingEventBase, INotifyPropertyChanged, IStackingEventUniqueListItem

#Region "Member Variables"
        Protected m_Name As String
        Protected m_Description As String
        Protected m_LastModified As DateTimeOffset
        Protected m_Disabled As Boolean
        ''' <summary>
        ''' Changed only through Set_MyParent; while set, every property change is also reported to
        ''' this host as an ItemChanged at Index.
        ''' </summary>
        Protected m_Parent As IStackingEventUniqueListHost
#End Region

#Region "Construction/ Deconstruction"
        Public Sub New()
            With Me
                .m_Parent = Nothing

                .m_Name = ""
                .m_Description = ""

                .m_Disabled = False

                'make recent use the most recent entry
                Dim dateValue As DateTimeOffset
                ' dateValue keeps its default, which Set_LastModified treats as a request for the
                ' current time; Parent is still Nothing here, so no list is notified.
                .Set_LastModified(dateValue)
            End With

        End Sub
#End Region

#Region "Data Changed Events"
        Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
            ' Skipping LastModified stops recursion, since Set_LastModified itself raises a
            ' LastModified change; any other property therefore produces two events and two parent
            ' notifications, LastModified first.
            If e.PropertyName <> "LastModified" Then
                Set_LastModified()
            End If
            RaiseEvent PropertyChanged(Me, e)
            If Parent IsNot Nothing Then
                Parent.OnListChanged(New ListChangedEventArgs(ListChangedType.ItemChanged, Index))
            End If
        End Sub
#End Region

#Region "Base Properties"
        Public Property Parent As IStackingEventUniqueListHost Implements IStackingEventUniqueListItem.Parent
            Get
                Return m_Parent
            End Get
            Set(ByVal value As IStackingEventUniqueListHost)
                Set_MyParent(value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                Dim nameConformed As String = ""
                Dim newName As String = ""
                ' Example: "my event" contains a space, so ValidName returns False and the
                ' conformed "my_event" is used.
                newName = If(ValidName(value, nameConformed), value, nameConformed)

                'The following has been changed due to a VB.NET compiler bug.  See http://connect.microsoft.com/VisualStudio/feedback/details/567740/property-case-sensitivity-problem
                Dim checkName As String = ""
                If Parent IsNot Nothing Then
                    ' When UniqueItemName returns False, the name it wrote into checkName is
                    ' stored instead of newName.
                    m_Name = If(Parent.UniqueItemName(Me, newName, checkName), newName, checkName)
                Else
                    m_Name = newName
                End If

                OnPropertyChanged(New PropertyChangedEventArgs("Name"))
            End Set
        End Property
        Public Property Description As String Implements IStackingEventBase.Description

            Get
                Return m_Description
            End Get
            Set(ByVal value As String)
                Dim descriptionConformed As String = ""
                ' ValidDescription always returns True and its conformed argument is ByVal, so the
                ' value is stored exactly as given.
                m_Description = If(ValidDescription(value, descriptionConformed), value, descriptionConformed)
                OnPropertyChanged(New PropertyChangedEventArgs("Description"))
            End Set
        End Property
        Public ReadOnly Property LastModified As DateTimeOffset
            Get
                Return m_LastModified
            End Get
        End Property
        Public Property Disabled As Boolean
            Get
                Return m_Disabled
            End Get
            Set(value As Boolean)
                m_Disabled = value
                OnPropertyChanged(New PropertyChangedEventArgs("Disabled"))
                ' Both names are raised because Enabled is derived from Disabled.
                OnPropertyChanged(New PropertyChangedEventArgs("Enabled"))
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return Not Disabled
            End Get
            Set(value As Boolean)
                ' Assigning Disabled already raises both events, and the two lines below raise
                ' them again, so each Enabled assignment yields four change events, each preceded
                ' by a LastModified stamp.
                Disabled = Not value
                OnPropertyChanged(New PropertyChangedEventArgs("Enabled"))
                OnPropertyChanged(New PropertyChangedEventArgs("Disabled"))
            End Set
        End Property
#End Region

#Region "Base Methods"
        Public Sub Set_LastModified(Optional ByVal value As DateTimeOffset = Nothing) Implements IStackingEventBase.Set_LastModified
            Dim nothingValue As DateTimeOffset
            ' The default DateTimeOffset means "now"; the = operator compares instants, so any
            ' value equal to the default instant also gets the current time.
            If value = nothingValue Then
                m_LastModified = DateTimeOffset.Now
            Else
                m_LastModified = value
            End If
            OnPropertyChanged(New PropertyChangedEventArgs("LastModified"))
        End Sub
        Protected Sub Set_MyParent(value As IStackingEventUniqueListHost)
            ' Attaching assigns before raising, so the new host receives the ItemChanged
            ' notification; detaching clears first, so the old host receives none.
            If m_Parent Is Nothing AndAlso value IsNot Nothing Then
                m_Parent = value
                OnPropertyChanged(New PropertyChangedEventArgs("Parent"))
            ElseIf m_Parent IsNot Nothing AndAlso value Is Nothing Then
                Dim itemIndex As Integer = Index
                m_Parent = Nothing
                OnPropertyChanged(New PropertyChangedEventArgs("Parent"))
            ElseIf m_Parent IsNot Nothing AndAlso value IsNot Nothing Then
                ' Replacing a host, even with the same one, detaches and reattaches, raising
                ' Parent twice; when both are Nothing nothing changes and no event is raised.
                Set_MyParent(Nothing)
                Set_MyParent(value)
            End If
        End Sub
#End Region

#Region "Shared Methods"
        Public Shared Function ValidName(ByRef name As String, Optional ByRef conformedName As String = "") As Boolean
            Dim isValidName As Boolean = True
            Dim newName As String = name
            ' name must not be Nothing, since Contains would throw.
            If name.Contains(" ") Then
                isValidName = False
                newName = newName.Replace(" "c, "_"c)
            End If
            ' conformedName is ByRef, so callers receive the underscore version.
            conformedName = If(newName <> String.Empty, newName, "Invalid_Name")
            Return isValidName
        End Function
        Public Shared Function ValidDescription(description As String, Optional conformedDescription As String = "") As Boolean
            Dim isValid As Boolean = True 'passes validation tests
            Dim newDescription As String = description

            conformedDescription = newDescription
            Return isValid
        End Function

#End Region

#Region "Virtual Methods"
        ''' <summary>
        ''' Position in the parent's list, -1 without a parent.
        ''' </summary>
        Public MustOverride ReadOnly Property Index As Integer
        ''' <summary>
        ''' Clone serves both ICloneable and IStackingEventBase; it, ToXML and ToCopy are left to
        ''' derived classes that hold the full event data.
        ''' </summary>
        Public MustOverride Function Clone() As Object Implements System.ICloneable.Clone, IStackingEventBase.Clone
        Public MustOverride Function ToXML() As XElement Implements IStackingEventBase.ToXML
        Public MustOverride Function ToCopy() As String Implements IStackingEventBase.ToCopy
#End Region
    End Class
End Namespace
