' Maps a button's named settings, such as on and off colours, key, text and indicator, to string
' properties so generic code can get or set them by name. It specialises the generic button-panel
' BUT. A shared constructor points the base class's shared logger at this type. The setter cleans
' the value, changes only a differing property and returns the changed name in a list. The getter
' resolves known names locally and passes anything unresolved to the base class.
Imports SeltaVo.Pathfinder.Sap2
Imports NLog

Namespace Lwcp.DataRoot.Specific.POWERSTATION

    <SapObject()>
    Public Class BUT
        Inherits DataRoot.Generic.ButtonPanel.BUT

        ''' <summary>
        ''' sm_Logger belongs to ButtonBase, so there is one field for every class deriving from it.
        ''' This shared constructor runs before the first use of BUT and overwrites whatever logger
        ''' another derived type set there earlier.
        ''' </summary>
        Shared Sub New()
            DataRoot.Generic.ButtonPanel.ButtonBase.sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Returns an empty list when nothing changed or the name is unknown. Otherwise it returns
        ''' a single entry equal to PropertyName as passed, not normalised to the casing used below.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim SendMsg As Boolean = False

            ' The comparison and the stored value both use the cleaned value, so inputs that
            ' differ only in what cleaning removes count as unchanged.
            value = LwcpMessageProperty.CleanString(value)


            ' Example: BACKCOLORON holds "RED". Setting "red" compares "RED" with "red", and the
            ' outcome of that comparison alone decides whether the value is stored and reported.
            If String.Equals(PropertyName, "BACKCOLORON", StringComparison.OrdinalIgnoreCase) Then
                If BACKCOLORON <> value Then
                    BACKCOLORON = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "BACKCOLOROFF", StringComparison.OrdinalIgnoreCase) Then
                If BACKCOLOROFF <> value Then
                    BACKCOLOROFF = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                If KEY <> value Then
                    KEY = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                If TEXT <> value Then
                    TEXT = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                If IND <> value Then
                    IND = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' The empty ObjectFullName branch above stores nothing; ObjectName writes Name,
                ' and ObjectId below writes Id.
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
        ''' Each name is tested in turn and the first case-insensitive match supplies the value.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing

            If String.Equals(propertyName, "BACKCOLORON", StringComparison.OrdinalIgnoreCase) Then
                result = BACKCOLORON
            ElseIf String.Equals(propertyName, "BACKCOLOROFF", StringComparison.OrdinalIgnoreCase) Then
                result = BACKCOLOROFF
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' Reads the base class's ObjectChildren explicitly.
                result = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                result = KEY
            ElseIf String.Equals(propertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                result = TEXT
            ElseIf String.Equals(propertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                result = IND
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

            ' A result of Nothing, whether from no match or from a matched property holding
            ' Nothing, is handed to the base getter.
            If result Is Nothing Then
                result = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return result
        End Function
    End Class
End Namespace
