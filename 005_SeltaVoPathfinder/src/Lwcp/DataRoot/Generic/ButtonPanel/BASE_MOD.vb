' Represents a button-panel module in the object tree and gathers data from its child objects,
' tagging each result with the module's own address. GetResetStateMessages asks every child that
' can generate reset-state messages for them. It then rewrites each message's ObjectPath so the
' path starts with this module's runtime type name, "#" and Id. GetSeeds builds the same
' "TypeName#Id" prefix and passes it to DISP and BUT children, which return seed strings that are
' collected into one list. The property get and set overrides only forward to the base class.
Imports SeltaVo.Pathfinder.Sap2
Imports System.Reflection
Imports SeltaVo.Collections.Generic.SortedList

Namespace Lwcp.DataRoot.Generic.ButtonPanel
<SapObjectAttribute()>
Public Class BASE_MOD : Inherits StaticObject : Implements IGenerateResetStateMessages

    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(BASE_MOD).FullName)

    <SapSubObjectList()>
    Public Overrides ReadOnly Property ObjectChildren As Sap2.SapObjectList(Of ILwcpObject)
        Get
            Return cm_ObjectChildren
        End Get
    End Property

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Id is set after base construction and becomes the second segment of every prefix built
    ''' below, so it should be set before reset messages or seeds are requested.
    ''' </summary>
    Public Sub New(ByVal identifier As String)
        Me.New()
        Me.Id = identifier
    End Sub

#End Region


#Region "Public Functions"
    Public Function GetResetStateMessages() As System.Collections.Generic.List(Of ILwcpMessage) Implements IGenerateResetStateMessages.GetResetStateMessages
        Dim resetGenerator As IGenerateResetStateMessages
        Dim result As New List(Of ILwcpMessage)
        Dim objChild As ILwcpObject
        Dim msg As ILwcpMessage

        ' Children that do not implement IGenerateResetStateMessages are skipped without error.
        For Each objChild In Me.ObjectChildren
            resetGenerator = TryCast(objChild, IGenerateResetStateMessages)
            If (resetGenerator IsNot Nothing) Then
                For Each msg In resetGenerator.GetResetStateMessages()
                    ' The message returned by the child is changed in place before it is added.
                    ' For example, type BASE_MOD, Id "M1" and child path "BUT#3" give
                    ' "BASE_MOD#M1.BUT#3". The ObjectPath setter also marks the message's cached
                    ' text and path splits as dirty.
                    msg.ObjectPath = String.Format("{0}{1}{2}{3}{4}", Me.GetType.Name, LwcpMessageBase.GetIdSeparator, Me.Id, LwcpMessageBase.GetObjectSeparator, msg.ObjectPath)
                    result.Add(msg)
                Next
            End If
        Next

        Return result
    End Function

    Public Function GetSeeds() As List(Of String)
        Return GetSeeds(Me)
    End Function

    ''' <summary>
    ''' This shared form works on any module passed in; the instance GetSeeds calls it with Me. The
    ''' result keeps child order, and the seeds from each child stay together.
    ''' </summary>
    Public Shared Function GetSeeds(userModule As BASE_MOD) As List(Of String)
        Dim result As New List(Of String)
        Dim objChild As ILwcpObject
        Dim seeds As List(Of String) = Nothing
        Dim dispObject As DISP
        Dim butObject As BUT
        ' The prefix is "TypeName#Id" with no trailing object separator; each DISP or BUT child
        ' receives it as given.
        Dim beginObject As String = String.Format("{0}{1}{2}", userModule.GetType.Name, LwcpMessageBase.GetIdSeparator, userModule.Id)

        For Each objChild In userModule.ObjectChildren

            ' seeds is reset on every pass, so a child that is neither DISP nor BUT cannot re-add
            ' the previous child's seeds.
            seeds = Nothing
            ' IsAssignableFrom also matches subclasses, and the DISP test runs first, so a
            ' DISP-derived child never reaches the BUT branch.
            If (GetType(DISP).IsAssignableFrom(objChild.GetType)) Then
                dispObject = CType(objChild, DISP)
                seeds = dispObject.GetSeeds(beginObject)
            ElseIf (GetType(BUT).IsAssignableFrom(objChild.GetType)) Then
                butObject = CType(objChild, BUT)
                seeds = butObject.GetSeeds(beginObject)
            End If
            ' A child that returns Nothing contributes no seeds and does not stop the loop.
            If (seeds IsNot Nothing) Then
                For Each seed In seeds
                    result.Add(seed)
                Next
            End If
        Next

        Return result

    End Function

    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
        Return MyBase.SetPropertyValueByName(PropertyName, value)
    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Return MyBase.GetPropertyValueByName(propertyName)
    End Function

#End Region


End Class

End Namespace
