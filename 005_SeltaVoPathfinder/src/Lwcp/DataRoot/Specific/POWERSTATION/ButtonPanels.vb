' Defines the POWERSTATION button-panel module objects MOD_USER and MOD_ACCESS. Each extends its
' generic ButtonPanel class and exposes a fixed set of properties by name. The counting
' constructors fill ObjectChildren with one BUT per button, numbered from 1, and MOD_USER can also
' put a DISP child in front. Updates arrive as name/value strings through SetPropertyValueByName,
' which cleans the value and reports which property really changed. Reads go through
' GetPropertyValueByName, which maps a case-insensitive name to a member.
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic

Namespace Lwcp.DataRoot.Specific.POWERSTATION
    <SapObjectAttribute()> _
    Public Class MOD_USER
        Inherits DataRoot.Generic.ButtonPanel.MOD_USER

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(MOD_USER).FullName)

#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.New(identifier)

        End Sub


        ''' <summary>
        ''' Builds a panel with its children already in place. With btnCount = 3 and display left
        ''' True, ObjectChildren becomes DISP(""), BUT("1"), BUT("2"), BUT("3"). A btnCount of 0 or
        ''' less adds no buttons.
        ''' </summary>
        Sub New(ByVal identifier As String, ByVal btnCount As Short, Optional ByVal display As Boolean = True)
            MyBase.New(identifier)
            ' The display is added before the loop, so when present it comes first in
            ' ObjectChildren and the buttons follow in number order.
            If display Then
                Me.ObjectChildren.Add(New DISP(String.Empty))
            End If
            For x = 1 To btnCount
                Me.ObjectChildren.Add(New BUT(x.ToString))
            Next
        End Sub

        ''' <summary>
        ''' Applies one property update and returns a list that names the property only when the
        ''' stored value changed. Only ObjectName and ObjectId can change here. Any other name gives
        ''' an empty list and is not passed to the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim bHasChanged As Boolean = False
            Dim sCleanString = LwcpMessageProperty.CleanString(value)

            ' ObjectFullName is matched but has an empty branch, so setting it always returns an
            ' empty list.
            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Name = sCleanString Then
                    Me.Name = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Id = sCleanString Then
                    Me.Id = sCleanString
                    bHasChanged = True
                End If
            End If

            Dim lRet As New List(Of String)
            ' The list echoes PropertyName as the caller spelled it, so "objectid" comes back as
            ' "objectid", not "ObjectId".
            If bHasChanged Then lRet.Add(PropertyName)
            Return lRet
        End Function

        ''' <summary>
        ''' Names are compared ordinally, ignoring case. ILwcpMessageObject_Children and
        ''' ILwcpObject_Properties return the Children and Properties members, not ObjectChildren
        ''' and ObjectProperties.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnReference As Object = Nothing
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ObjectProperties
            End If
            ' Defers to the base class both for unlisted names and for a listed name whose member
            ' currently holds Nothing.
            If returnReference Is Nothing Then
                returnReference = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnReference
        End Function

#End Region

    End Class

    <SapObjectAttribute()> _
    Public Class MOD_ACCESS
        Inherits DataRoot.Generic.ButtonPanel.MOD_ACCESS

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(MOD_ACCESS).FullName)

#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.New(identifier)

        End Sub


        ''' <summary>
        ''' Same as MOD_USER's counting constructor but with no display child, so btnCount = 2 gives
        ''' just BUT("1"), BUT("2").
        ''' </summary>
        Sub New(ByVal identifier As String, ByVal btnCount As Short)
            MyBase.New(identifier)

            For x = 1 To btnCount
                Me.ObjectChildren.Add(New BUT(x.ToString))
            Next
        End Sub

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim bHasChanged As Boolean = False
            Dim sCleanString = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Name = sCleanString Then
                    Me.Name = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Id = sCleanString Then
                    Me.Id = sCleanString
                    bHasChanged = True
                End If
            End If

            Dim lRet As New List(Of String)
            If bHasChanged Then lRet.Add(PropertyName)
            Return lRet

        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnReference As Object = Nothing
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ObjectProperties
            End If
            ' Unlike MOD_USER there is no fallback to the base class, so any name not listed above
            ' returns Nothing.
            Return returnReference
        End Function


#End Region

    End Class
End Namespace
