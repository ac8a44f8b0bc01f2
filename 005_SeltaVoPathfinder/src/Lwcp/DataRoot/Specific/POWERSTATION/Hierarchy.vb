' Holds the POWERSTATION engine-level objects SUB, VMIX and VMODE, each a thin layer over its
' generic Engine class that lists which properties it reads and writes by string. All three follow
' the same pattern: SetPropertyValueByName cleans the incoming value with
' LwcpMessageProperty.CleanString and stores it only if it differs. It then returns a one-item
' list naming the property, or an empty list when nothing changed. GetPropertyValueByName matches
' names ordinally, ignoring case, and defers to the base class when nothing matched or the member
' is Nothing. SUB adds Master_Gain, VMODE adds AUDIO_MODE and IN_SELECT, and VMIX handles only the
' identity properties.
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp.Specific

Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic

Namespace Lwcp.DataRoot.Specific.POWERSTATION
    ''' <summary>
    ''' Adds Master_Gain to the generic engine SUB, next to the identity properties.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class [SUB]
        Inherits DataRoot.Generic.Engine.SUB

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType([SUB]).FullName)

#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.New(identifier)

        End Sub

#End Region

        ''' <summary>
        ''' Only Master_Gain, ObjectName and ObjectId can change. ObjectFullName is accepted with no
        ''' effect, and any other name returns an empty list without reaching the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim bHasChanged As Boolean = False
            Dim sCleanString = LwcpMessageProperty.CleanString(value)

            ' Master_Gain is written only when its stored value differs from the cleaned one.
            ' Sending the same cleaned value twice reports a change only the first time.
            If String.Equals(PropertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Master_Gain = sCleanString Then
                    Me.Master_Gain = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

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

            ' Non-empty only on a real change, and then holding PropertyName as the caller spelled
            ' it.
            Dim lRet As New List(Of String)
            If bHasChanged Then lRet.Add(PropertyName)
            Return lRet
        End Function

        ''' <summary>
        ''' Names are compared ordinally, ignoring case, so "master_gain" and "MASTER_GAIN" both
        ''' read Master_Gain.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnReference As Object = Nothing
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Master_Gain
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
            ' Also used when a listed member is Nothing, not only for names missing above.
            If returnReference Is Nothing Then
                returnReference = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnReference
        End Function

    End Class

    ''' <summary>
    ''' Adds no properties of its own: only the identity names are handled here, and everything else
    ''' is read through the base class.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class VMIX
        Inherits DataRoot.Generic.Engine.VMIX

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(VMIX).FullName)
        
#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.New(identifier)

        End Sub

#End Region

        ''' <summary>
        ''' Only ObjectName and ObjectId can change. Every other name, ObjectFullName included,
        ''' returns an empty list.
        ''' </summary>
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

        ''' <summary>
        ''' Anything outside the identity and child names, or any listed member that is Nothing, is
        ''' answered by the base class.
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
            If returnReference Is Nothing Then
                returnReference = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnReference
        End Function

    End Class

    ''' <summary>
    ''' Adds AUDIO_MODE and IN_SELECT to the generic engine VMODE, each stored as the cleaned
    ''' incoming value.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class VMODE
        Inherits DataRoot.Generic.Engine.VMODE

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(VMODE).FullName)

#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.New(identifier)

        End Sub

#End Region

        ''' <summary>
        ''' AUDIO_MODE, IN_SELECT, ObjectName and ObjectId can change. If AUDIO_MODE already holds
        ''' the cleaned value, nothing is written and the returned list is empty.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim bHasChanged As Boolean = False
            Dim sCleanString = LwcpMessageProperty.CleanString(value)

            ' Compare first, so a repeat of the current mode is not reported as a change.
            If String.Equals(PropertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.AUDIO_MODE = sCleanString Then
                    Me.AUDIO_MODE = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.IN_SELECT = sCleanString Then
                    Me.IN_SELECT = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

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

        ''' <summary>
        ''' Unlike SUB and VMIX there is no ObjectChildren branch here, so a request for
        ''' ObjectChildren is answered by the base class through the fallback below.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnReference As Object = Nothing
            If String.Equals(propertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.AUDIO_MODE
            ElseIf String.Equals(propertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.IN_SELECT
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
            ' Covers unlisted names such as ObjectChildren, and listed members that still hold
            ' Nothing.
            If returnReference Is Nothing Then
                returnReference = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnReference
        End Function

    End Class

   
End Namespace
