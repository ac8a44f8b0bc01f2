' Gives the generic button-panel modules MOD_USER and MOD_ACCESS two extra abilities: they can be
' built with a ready-made list of child objects, and their members can be read or written through
' message field names. A constructor fills ObjectChildren with numbered BUT children, and for
' MOD_USER an optional leading DISP child. SetPropertyValueByName cleans the incoming text,
' updates Name or Id only when the value differs, and reports a change by returning the field
' name. GetPropertyValueByName maps field names onto members and passes any name it does not map,
' or any member that is Nothing, to the generic base.
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Specific.ButtonPanel
Imports SeltaVo.Pathfinder.Sap2
Imports NLog

Namespace Lwcp.DataRoot.Specific.ButtonPanel

    ''' <summary>
    ''' User-side panel module that extends the generic MOD_USER of the same name with a constructor
    ''' that can add a display and a row of buttons.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class MOD_USER
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel.MOD_USER
        ''' <summary>
        ''' One logger for the class, named after the full type name and shared by all instances.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = LogManager.GetLogger(GetType(MOD_USER).FullName)
        ''' <summary>
        ''' Adds no DISP or BUT children, so ObjectChildren keeps whatever the base gives it.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Passes the identifier to the base without creating any children.
        ''' </summary>
        Public Sub New(identifier As String)
            MyBase.New(identifier)

        End Sub

        ''' <summary>
        ''' Builds the module with its child list already filled. For example, btnCount 3 with
        ''' display left True gives DISP(""), BUT("1"), BUT("2"), BUT("3") in that order. A btnCount
        ''' of 0 or below adds no buttons, because the loop body never runs.
        ''' </summary>
        Public Sub New(identifier As String, btnCount As Short, Optional display As Boolean = True)
            MyBase.New(identifier)

            ' The DISP child is added before the loop, so when it exists it comes ahead of every
            ' button in ObjectChildren.
            If display = True Then
                ObjectChildren.Add(New DISP(String.Empty))
            End If

            ' The counter starts at 1 and is turned into text, so button identifiers run "1", "2",
            ' … up to btnCount without gaps.
            For p As Integer = 1 To btnCount
                ObjectChildren.Add(New BUT(p.ToString))
            Next
        End Sub

        ''' <summary>
        ''' Sets the specified property value by the given lwcpmsg field name to the value specified
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)

            ' Becomes True only when a recognized field is actually assigned, and that alone
            ' decides whether the field name is returned.
            Dim rtnBoolVal As Boolean = False
            ' Every branch below compares and stores this cleaned text, never the raw value.
            Dim strVal As String = LwcpMessageProperty.CleanString(value)


            ' ObjectFullName is recognized but deliberately does nothing, so writing it never
            ' changes the object and always returns an empty list.
            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' The value is assigned only when it differs, so a repeated identical write is not
                ' reported as a change. Under Visual Basic string comparison, Nothing and an empty
                ' string count as equal here.
                If Name <> strVal Then
                    Name = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> strVal Then
                    Id = strVal
                    rtnBoolVal = True
                End If
            End If

            ' The result holds at most one entry: the field name exactly as the caller spelled it.
            ' For example, ("objectid", new value) yields {"objectid"}. Names that are not
            ' recognized pass through every branch untouched, also return an empty list, and are
            ' not sent on to the base.
            Dim rtnList As New List(Of String)
            If rtnBoolVal Then
                rtnList.Add(PropertyName)
            End If
            Return rtnList
        End Function

        ''' <summary>
        ''' Gets the specified property value by the given lwcpmsg field name
        ''' </summary>
        ''' <param name="propertyName">Name of the property value to get</param>
        ''' <returns>String containing the value of the property value of the object</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            ' Nothing means "not answered here" and triggers the base lookup at the end.
            Dim rtnVal As Object = Nothing

            ' Names are matched without regard to case, and the first matching branch supplies the
            ' value.
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ObjectProperties
            End If
            ' The base is asked both for names this class does not map and for mapped members
            ' whose current value is Nothing.
            If rtnVal Is Nothing Then
                rtnVal = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return rtnVal
        End Function

    End Class

    ''' <summary>
    ''' Access-panel counterpart of MOD_USER, with the same name-based property handling but no DISP
    ''' child.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class MOD_ACCESS
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel.MOD_ACCESS
        Private Shared sm_Logger As NLog.Logger = LogManager.GetLogger(GetType(MOD_ACCESS).FullName)
        Public Sub New()

        End Sub

        Public Sub New(identifier As String)
            MyBase.New(identifier)

        End Sub

        ''' <summary>
        ''' Adds only buttons: btnCount 2 gives BUT("1") and BUT("2"), and there is no display
        ''' option.
        ''' </summary>
        Public Sub New(identifier As String, btnCount As Short)
            MyBase.New(identifier)

            For p As Integer = 1 To btnCount
                ObjectChildren.Add(New BUT(p.ToString))
            Next
        End Sub

        ''' <summary>
        ''' Sets the specified property value by the given lwcpmsg field name to the value specified
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)

            Dim rtnBoolVal As Boolean = False
            Dim strVal As String = LwcpMessageProperty.CleanString(value)


            ' As in MOD_USER, ObjectFullName is accepted but never written or reported.
            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Name <> strVal Then
                    Name = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> strVal Then
                    Id = strVal
                    rtnBoolVal = True
                End If
            End If

            ' Returns the caller's field name only when Name or Id really changed; every other
            ' outcome gives an empty list.
            Dim rtnList As New List(Of String)
            If rtnBoolVal Then
                rtnList.Add(PropertyName)
            End If
            Return rtnList
        End Function

        ''' <summary>
        ''' Gets the specified property value by the given lwcpmsg field name
        ''' </summary>
        ''' <param name="propertyName">Name of the property value to get</param>
        ''' <returns>String containing the value of the property value of the object</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim rtnVal As Object = Nothing

            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ObjectProperties
            End If
            ' Same fallback as MOD_USER: unmapped names and members that are Nothing are answered
            ' by the generic MOD_ACCESS.
            If rtnVal Is Nothing Then
                rtnVal = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return rtnVal
        End Function

    End Class
End Namespace
