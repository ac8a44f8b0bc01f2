' Exposes a video mixer's identity properties to the name-based access of the LWCP data tree, on
' top of the generic engine VMIX. SetPropertyValueByName writes ObjectName or ObjectId from a
' cleaned string and reports whether anything changed. GetPropertyValueByName maps identity and
' child or property list names to members and hands any unmatched or Nothing result to the base
' class.
Imports SeltaVo.Pathfinder.Sap2
Imports NLog


Namespace Lwcp.DataRoot.Specific.ZIPORT
    ''' <summary>
    ''' Base class for video mixers
    ''' </summary>
    ''' <remarks></remarks>
    <SapObject()>
    Public Class VMIX
        Inherits DataRoot.Generic.Engine.VMIX


        Private Shared sm_Logger As Logger = NLog.LogManager.GetLogger(GetType(VMIX).FullName)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' default constructor for newing up a base object
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(identifier As String)
            ' StaticObject.GetNewObject calls Activator.CreateInstance with one string, the part
            ' of the path name after the id separator, so an object created that way comes through
            ' this overload.
            MyBase.New(identifier)
        End Sub

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim hasChanged As Boolean = False
            ' The value is cleaned once here, so the comparison and the stored value both use the
            ' cleaned form.
            Dim tempValue As String = LwcpMessageProperty.CleanString(value)
            ' ObjectFullName is recognised but writes nothing, so it always yields an empty list.
            If (String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then

            Else
                If (String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then

                    ' The value is written only when it differs, so a repeated identical value is
                    ' not reported as a change.
                    If (Me.Name <> tempValue) Then
                        Me.Name = tempValue
                        hasChanged = True
                    End If
                Else
                    If (String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                        If (Me.Id <> tempValue) Then
                            Me.Id = tempValue
                            hasChanged = True
                        End If
                    End If
                End If
            End If
            ' The list holds the property name exactly as the caller passed it when something
            ' changed, otherwise it is empty; an unmatched name such as "Foo" also gives an empty
            ' list and is not passed to the base class.
            Dim returnList As List(Of String) = New List(Of String)()
            If (hasChanged) Then
                returnList.Add(PropertyName)
            End If
            Return returnList

        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' Matching ignores case, so "objectid" and "ObjectId" both return Me.Id.
            If (String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.ObjectChildren
            Else
                If (String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then
                    returnValue = Me.FullName
                Else
                    If (String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then
                        returnValue = Me.Name
                    Else
                        If (String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                            returnValue = Me.Id
                        Else
                            If (String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase)) Then
                                returnValue = Me.Children
                            Else
                                If (String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase)) Then
                                    returnValue = Me.Properties
                                Else
                                    If (String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase)) Then
                                        returnValue = Me.ObjectProperties
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The base lookup also runs when a name matched but its member returned Nothing, such
            ' as an unset Id.
            If (returnValue Is Nothing) Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function

    End Class
End Namespace
