' Lets generic code read and write the named string properties of two button-panel types, BUT and
' DISP, by name. In each class the setter cleans the incoming text and stores it only when it
' differs from the current value. It then returns the property name as a one-item change list. The
' getter answers its own names and passes anything it leaves as Nothing to the base class. BUT
' handles BACKCOLORON, BACKCOLOROFF, KEY, TEXT and IND, DISP handles only TEXT, and both also
' handle ObjectName and ObjectId.
Imports System.Collections.Generic
Imports SeltaVo.Core
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.FUSION

    ''' <summary>
    ''' Specialises the generic button-panel BUT by overriding name-based property access; the
    ''' instance constructors just pass through to the base.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class BUT
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel.BUT
        ''' <summary>
        ''' Runs once, before the type is first used, and points the shared logger field declared on
        ''' ButtonBase at a logger named after this class. Because that field lives on the base,
        ''' base-class logging uses this name from then on.
        ''' </summary>
        Shared Sub New()
            SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel.ButtonBase.sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Returns an empty list in three cases: the name is unknown, the cleaned value equals the
        ''' current one, or the name is ObjectFullName. Otherwise the list holds the one name
        ''' exactly as the caller passed it, so ("text", v) sets TEXT and returns {"text"}. Unknown
        ''' names are not forwarded to the base setter.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim changedProperties As New List(Of String)

            Dim propertyValueChanged As Boolean = False
            ' Cleaned once up front so every branch compares and stores the same string.
            Dim CleanedValueString As String = LwcpMessageProperty.CleanString(value)
            If (String.Equals(PropertyName, "BACKCOLORON", System.StringComparison.OrdinalIgnoreCase)) Then
                ' VB string inequality treats Nothing and an empty string as equal, so clearing a
                ' property that was never set reports no change.
                If (BACKCOLORON <> CleanedValueString) Then
                    BACKCOLORON = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "BACKCOLOROFF", System.StringComparison.OrdinalIgnoreCase)) Then
                If (BACKCOLOROFF <> CleanedValueString) Then
                    BACKCOLOROFF = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "KEY", System.StringComparison.OrdinalIgnoreCase)) Then
                If (KEY <> CleanedValueString) Then
                    KEY = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "TEXT", System.StringComparison.OrdinalIgnoreCase)) Then
                If (TEXT <> CleanedValueString) Then
                    TEXT = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "IND", System.StringComparison.OrdinalIgnoreCase)) Then
                If (IND <> CleanedValueString) Then
                    IND = CleanedValueString
                    propertyValueChanged = True
                End If
            Else
                ' ObjectFullName matches here but assigns nothing, so it always yields an empty
                ' list.
                If (String.Equals(PropertyName, "ObjectFullName", System.StringComparison.OrdinalIgnoreCase)) Then
                ElseIf (String.Equals(PropertyName, "ObjectName", System.StringComparison.OrdinalIgnoreCase)) Then
                    If (Name <> CleanedValueString) Then
                        Name = CleanedValueString
                        propertyValueChanged = True
                    End If
                ElseIf (String.Equals(PropertyName, "ObjectId", System.StringComparison.OrdinalIgnoreCase)) Then
                    If Id <> CleanedValueString Then
                        Id = CleanedValueString
                        propertyValueChanged = True
                    End If
                End If
            End If

            ' At most one name is added, since each call handles a single property.
            If (propertyValueChanged = True) Then
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties
        End Function

        ''' <summary>
        ''' Matching is case-insensitive and the first match wins. Besides the setter's names, this
        ''' also answers the children and properties names. Example: ("ind") returns IND, but if IND
        ''' is Nothing the base getter is asked instead.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnObj As Object = Nothing

            If (String.Equals(propertyName, "BACKCOLORON", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.BACKCOLORON
            ElseIf (String.Equals(propertyName, "BACKCOLOROFF", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.BACKCOLOROFF
            ElseIf (String.Equals(propertyName, "ObjectChildren", System.StringComparison.OrdinalIgnoreCase)) Then
                ' ObjectChildren reads the base's ObjectChildren directly, while
                ' ILwcpMessageObject_Children below goes through Children.
                returnObj = MyBase.ObjectChildren
            ElseIf (String.Equals(propertyName, "KEY", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.KEY
            ElseIf (String.Equals(propertyName, "TEXT", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.TEXT
            ElseIf (String.Equals(propertyName, "IND", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.IND
            ElseIf (String.Equals(propertyName, "ObjectFullName", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.FullName
            ElseIf (String.Equals(propertyName, "ObjectName", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Name
            ElseIf (String.Equals(propertyName, "ObjectId", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Id
            ElseIf (String.Equals(propertyName, "ILwcpMessageObject_Children", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Children
            ElseIf (String.Equals(propertyName, "ILwcpObject_Properties", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Properties
            ElseIf (String.Equals(propertyName, "ObjectProperties", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.ObjectProperties
            End If

            ' Nothing covers both an unmatched name and a matched property whose value is Nothing.
            ' In either case the base class supplies the result, so a base value can stand in for
            ' an unset local one.
            If (returnObj Is Nothing) Then
                returnObj = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnObj
        End Function

    End Class


    ''' <summary>
    ''' Same pattern as BUT over the generic DISP, but the only settable names are TEXT, ObjectName
    ''' and ObjectId.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class DISP
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel.DISP
        ''' <summary>
        ''' Unlike BUT, DISP keeps its own private logger instead of assigning ButtonBase.sm_Logger.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(DISP).FullName)

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Same contract as BUT's setter: the change list holds the caller's name only when the
        ''' cleaned value differs. Any other name, including ObjectFullName, changes nothing and is
        ''' not passed to the base.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim changedProperties As New List(Of String)

            Dim propertyValueChanged As Boolean = False
            Dim CleanedValueString As String = LwcpMessageProperty.CleanString(value)
            If (String.Equals(PropertyName, "TEXT", System.StringComparison.OrdinalIgnoreCase)) Then
                If (TEXT <> CleanedValueString) Then
                    TEXT = CleanedValueString
                    propertyValueChanged = True
                End If
            Else
                If (String.Equals(PropertyName, "ObjectFullName", System.StringComparison.OrdinalIgnoreCase)) Then
                ElseIf (String.Equals(PropertyName, "ObjectName", System.StringComparison.OrdinalIgnoreCase)) Then
                    If (Name <> CleanedValueString) Then
                        Name = CleanedValueString
                        propertyValueChanged = True
                    End If
                ElseIf (String.Equals(PropertyName, "ObjectId", System.StringComparison.OrdinalIgnoreCase)) Then
                    If Id <> CleanedValueString Then
                        Id = CleanedValueString
                        propertyValueChanged = True
                    End If
                End If
            End If

            If (propertyValueChanged = True) Then
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties
        End Function

        ''' <summary>
        ''' Answers TEXT plus the identity, children and properties names. Anything else, or any of
        ''' these whose value is Nothing, falls through to the base getter.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnObj As Object = Nothing

            If (String.Equals(propertyName, "TEXT", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.TEXT
            ElseIf (String.Equals(propertyName, "ObjectChildren", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = MyBase.ObjectChildren
            ElseIf (String.Equals(propertyName, "ObjectFullName", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.FullName
            ElseIf (String.Equals(propertyName, "ObjectName", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Name
            ElseIf (String.Equals(propertyName, "ObjectId", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Id
            ElseIf (String.Equals(propertyName, "ILwcpMessageObject_Children", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Children
            ElseIf (String.Equals(propertyName, "ILwcpObject_Properties", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Properties
            ElseIf (String.Equals(propertyName, "ObjectProperties", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.ObjectProperties
            End If

            If (returnObj Is Nothing) Then
                returnObj = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnObj
        End Function

    End Class
End Namespace
