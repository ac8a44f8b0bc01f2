Imports NLog

Imports SeltaVo.Pathfinder.Lwcp.DataRoot
Imports SeltaVo.Collections.Concurrent.Generic

Namespace Lwcp.DataRoot.Specific.FUSION
    ''' <summary>
    ''' Engine object whose only settable properties are ObjectName and ObjectId. Its children are
    ''' read through ObjectChildren and ILwcpMessageObject_Children.
    ''' </summary>
    <SeltaVo.Pathfinder.Sap2.SapObject>
    Public Class VMIX
        Inherits Generic.Engine.VMIX
        ''' <summary>
        ''' The logger is shared by all instances and is named after this type's full name.
        ''' </summary>
        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(VMIX).FullName)

#Region " Constructors "

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' The identifier goes unchanged to the Generic.Engine.VMIX constructor, and this class
        ''' adds no setup of its own.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub

#End Region

        ''' <summary>
        ''' Reports a change only when ObjectName or ObjectId differs from the cleaned value. Any
        ''' other name, ObjectFullName included, returns an empty list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changedProperties As List(Of String)
            Dim hasChanged As Boolean = False
            ' Cleaning happens before the comparison, so a value that differs from the stored Name
            ' or Id only in what CleanString removes counts as unchanged and is not reported.
            Dim cleanedValue As String = LwcpMessageProperty.CleanString(value)

            ' The empty branch matches ObjectFullName and ignores it. All names are compared
            ' case-insensitively, so "objectname" still selects the ObjectName branch.
            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' Assigning only on a real difference means that setting the same value twice
                ' reports a change the first time and an empty list the second.
                If Name <> cleanedValue Then
                    Name = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> cleanedValue Then
                    Id = cleanedValue
                    hasChanged = True
                End If
            End If

            ' A new list is built on every call, so callers get an empty list rather than Nothing
            ' when nothing changed.
            changedProperties = New List(Of String)
            If hasChanged Then
                ' The caller's spelling of the name is added, so "objectid" in gives "objectid"
                ' out, not "ObjectId".
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties
        End Function

        ''' <summary>
        ''' Names are matched case-insensitively. ObjectChildren and ILwcpMessageObject_Children
        ''' read different members (ObjectChildren and Children), and ILwcpObject_Properties and
        ''' ObjectProperties likewise read Properties and ObjectProperties.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing

            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Id

            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Children

            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ObjectProperties
            End If

            ' Unknown names and Nothing values both fall through to Generic.Engine.VMIX.
            If returnValue Is Nothing Then
                ' This also runs when a name matched above but its member held Nothing. For
                ' example, a Nothing Name returns whatever Generic.Engine.VMIX gives for
                ' "ObjectName".
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnValue
        End Function
    End Class
End Namespace
