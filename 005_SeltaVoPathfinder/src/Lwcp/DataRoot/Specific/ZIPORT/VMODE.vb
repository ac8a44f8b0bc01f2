' Adds a video mode's AUDIO_MODE and IN_SELECT values to the name-based property access of the
' LWCP data tree, on top of the generic engine VMODE, alongside the identity names ObjectName and
' ObjectId. SetPropertyValueByName cleans the incoming string, writes the matching member only
' when it differs and returns the name it changed. GetPropertyValueByName resolves known names to
' members and defers unmatched names and Nothing results to the base class.
Imports SeltaVo.Pathfinder.Sap2
Imports NLog

Namespace Lwcp.DataRoot.Specific.ZIPORT

    <SapObject()>
    Public Class VMODE
        Inherits DataRoot.Generic.Engine.VMODE

        Private Shared sm_Logger As Logger = NLog.LogManager.GetLogger(GetType(VMODE).FullName)

        ''' <summary>
        ''' default constructor for newing up a base object
        ''' </summary>
        ''' <remarks>Programmers should inherit from this object</remarks>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' default constructor for newing up a base object
        ''' </summary>
        ''' <remarks>Programmers should inherit from this object</remarks>
        Public Sub New(identifier As String)
            ' A VMODE built by StaticObject.GetNewObject through Activator.CreateInstance with one
            ' string argument arrives here, with the text after the id separator as the
            ' identifier.
            MyBase.New(identifier)
        End Sub


        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim hasChanged As Boolean = False
            ' Cleaning happens before any comparison, so a value that differs only in what
            ' CleanString removes counts as unchanged.
            Dim tempValue As String = LwcpMessageProperty.CleanString(value)
            ' The mode names are tested before the identity names, and all matching ignores case;
            ' for example, "audio_mode" with an unchanged cleaned value leaves hasChanged False.
            If (String.Equals(PropertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.AUDIO_MODE <> tempValue) Then
                    Me.AUDIO_MODE = tempValue
                    hasChanged = True
                End If
            Else
                If (String.Equals(PropertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase)) Then
                    If (Me.IN_SELECT <> tempValue) Then
                        Me.IN_SELECT = tempValue
                        hasChanged = True
                    End If
                Else
                    ' ObjectFullName matches but sets nothing, so it returns an empty list.
                    If (String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then
                    Else
                        If (String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then
                            If (Me.Name <> tempValue) Then
                                Me.Name = tempValue
                                hasChanged = True
                            End If
                        Else
                            ' A name that matches no branch changes nothing and is not forwarded
                            ' to the base class.
                            If (String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                                If (Me.Id <> tempValue) Then
                                    Me.Id = tempValue
                                    hasChanged = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The list holds the caller's own spelling of the name when a change was made, for
            ' example "in_select", and is empty otherwise.
            Dim returnList As List(Of String) = New List(Of String)()
            If (hasChanged) Then
                returnList.Add(PropertyName)
            End If
            Return returnList
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' The mode values are read here rather than by the base class, so this branch answers
            ' first for these names.
            If (String.Equals(propertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = AUDIO_MODE
            Else
                If (String.Equals(propertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase)) Then
                    returnValue = IN_SELECT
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
                                ' ObjectChildren is not matched in this method, so that name
                                ' always goes to the base lookup.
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
            End If

            ' The base lookup runs both for unmatched names and for matched members that returned
            ' Nothing, such as an AUDIO_MODE that was never set.
            If (returnValue Is Nothing) Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnValue
        End Function


    End Class
End Namespace
