' Exposes an application-control element's settings as named string properties that generic code
' can read and write by name, on top of ELEMENT.AppControl. The setter cleans the incoming value
' and matches the name case-insensitively against a fixed set. It stores the value only when it
' differs from the current one and returns a list holding the name if anything changed, so the
' caller knows whether an update is due. The getter maps the same names, plus read-only ones such
' as children and property collections, to values, and defers to the base class when it finds
' nothing.
Imports SeltaVo.Pathfinder.Sap2
Imports NLog


Namespace Lwcp.DataRoot.Specific.POWERSTATION
    <SapObject()>
    Public Class AppControl
        Inherits ELEMENT.AppControl

        ''' <summary>
        ''' Logger named after this type's full name, shared by every instance of the class.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(AppControl).FullName)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Returns either an empty list or a one-item list holding PropertyName exactly as the
        ''' caller spelled it. Names that match no branch, including read-only ones such as
        ''' Show_Profile_List or ObjectChildren, change nothing and are not forwarded to the base
        ''' class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim SendMsg As Boolean = False

            ' Cleaning happens before the comparison, so both the equality test and the stored
            ' value use the cleaned form. A raw value that cleans to the current value therefore
            ' counts as no change.
            value = LwcpMessageProperty.CleanString(value)


            If String.Equals(PropertyName, "ShowProfID", StringComparison.OrdinalIgnoreCase) Then
                ' Example: with ShowProfID at "3", setting "3" leaves the flag False and yields an
                ' empty list, while setting "4" stores it and yields {"ShowProfID"}.
                If ShowProfID <> value Then
                    ShowProfID = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ShowProfName", StringComparison.OrdinalIgnoreCase) Then
                If ShowProfName <> value Then
                    ShowProfName = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ShowProfStat", StringComparison.OrdinalIgnoreCase) Then
                If ShowProfStat <> value Then
                    ShowProfStat = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ShowProfList", StringComparison.OrdinalIgnoreCase) Then
                If ShowProfList <> value Then
                    ShowProfList = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "FaderList", StringComparison.OrdinalIgnoreCase) Then
                If FaderList <> value Then
                    FaderList = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' The ObjectFullName branch just above stores nothing, so that name always yields
                ' an empty list. ObjectName writes Name instead.
                If Name <> value Then
                    Name = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> value Then
                    Id = value
                    SendMsg = True
                End If
            End If


            Dim result As New List(Of String)
            ' The flag is raised only by a branch whose value really differed, so an empty list
            ' means nothing was stored.
            If SendMsg = True Then
                result.Add(PropertyName)
            End If
            Return result
        End Function


        ''' <summary>
        ''' Tests the names in order and takes the first case-insensitive match. Comparisons use the
        ''' exact strings below, so "ObjectChildren" and "ILwcpMessageObject_Children" reach
        ''' different members.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing

            If String.Equals(propertyName, "ShowProfID", StringComparison.OrdinalIgnoreCase) Then
                result = ShowProfID
            ElseIf String.Equals(propertyName, "ShowProfName", StringComparison.OrdinalIgnoreCase) Then
                result = ShowProfName
            ElseIf String.Equals(propertyName, "ShowProfStat", StringComparison.OrdinalIgnoreCase) Then
                result = ShowProfStat
            ElseIf String.Equals(propertyName, "ShowProfList", StringComparison.OrdinalIgnoreCase) Then
                result = ShowProfList
            ElseIf String.Equals(propertyName, "FaderList", StringComparison.OrdinalIgnoreCase) Then
                result = FaderList
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' Reads the base class's ObjectChildren explicitly.
                result = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "Show_Profile_List", StringComparison.OrdinalIgnoreCase) Then
                result = Show_Profile_List
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                result = FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                result = Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                result = Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                result = Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                result = Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                result = ObjectProperties
            End If

            ' Falls back to the base getter both for unknown names and for a matched property
            ' whose value is currently Nothing, so the caller then gets whatever the base class
            ' returns for that name.
            If result Is Nothing Then
                result = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return result
        End Function
    End Class
End Namespace
