Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.Rcp9Ss
    ''' <summary>
    ''' LWCP Message Object for the BUT object
    ''' </summary>
    <SapObjectAttribute()>
    Public Class BUT
        Inherits Generic.ButtonPanel.BUT

        ''' <summary>
        ''' Sets up the data object logger for this type
        ''' </summary>
        Shared Sub New()
            ' This assigns sm_Logger, which is declared in the base, with a logger named after
            ' this type.
            sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub

#Region "Public Methods"
        ''' <summary>
        ''' Default constructor
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Constructor with ID.
        ''' </summary>
        ''' <param name="identifier">Object to identify this to</param>
        ''' <remarks>You may put as many arguments that you need, but remember that you must be able to specify a ID Number since you will want to try to create proper Name/Identifies</remarks>
        Public Sub New(ByVal identifier As String)
            ' The identifier is handed to the base constructor, which decides how it is stored.
            MyBase.New(identifier)
        End Sub


        ''' <summary>
        ''' Sets the property value given a name.
        ''' </summary>
        ''' <param name="PropertyName">The name of the property to set the value of</param>
        ''' <param name="value">The value of the property</param>
        ''' <returns>A list of properties that had their value changed</returns>
        ''' <remarks>This is used so we can set a value without knowing its real name (in code)</remarks>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim bHasChange As Boolean = False

            ' The value is cleaned once, so the comparison and the stored value both use the
            ' cleaned form. An input that differs only in what CleanString removes is not reported
            ' as a change.
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)
            ' BACKCOLORON, BACKCOLOROFF, KEY, TEXT and IND come from Generic.ButtonPanel.BUT.
            ' Names match with an ordinal, case-insensitive comparison, and each value is written
            ' only when it differs.
            If String.Equals(PropertyName, "BACKCOLORON", StringComparison.OrdinalIgnoreCase) Then
                If (Me.BACKCOLORON <> cleanValue) Then
                    Me.BACKCOLORON = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "BACKCOLOROFF", StringComparison.OrdinalIgnoreCase) Then
                If (Me.BACKCOLOROFF <> cleanValue) Then
                    Me.BACKCOLOROFF = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                If (Me.KEY <> cleanValue) Then
                    Me.KEY = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                If (Me.TEXT <> cleanValue) Then
                    Me.TEXT = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                If (Me.IND <> cleanValue) Then
                    Me.IND = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'Do nothing, we can not set this
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If (Me.Name <> cleanValue) Then
                    Me.Name = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If (Me.Id <> cleanValue) Then
                    Me.Id = cleanValue
                    bHasChange = True
                End If
            End If

            ' The list holds at most one entry, the name as the caller passed it. Unknown names
            ' and ObjectFullName return an empty list without consulting the base.
            Dim retList As New List(Of String)
            If bHasChange Then
                retList.Add(PropertyName)
            End If
            Return retList

        End Function


        ''' <summary>
        ''' For the given propertyName, this is used in order to try to locate the underlying property tree item. In a simple inherited class this should just be a Select-Case statement, in a more complex class it should be delegated to its base class either explicitly or implicitly (default case).
        ''' </summary>
        ''' <param name="propertyName">The property name we want to look up.</param>
        ''' <returns>The value, the caller should validate that the proper type is returned. This will return the full object in cases of tables and related objects - just be aware of what you are going to be getting.</returns>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            ' retObj stays Nothing for an unknown name or for a matched value of Nothing, and both
            ' cases fall through to the base lookup below.
            Dim retObj As Object = Nothing

            ' Every name is distinct, so the order of these branches does not change the result.
            If String.Equals(propertyName, "BACKCOLORON", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.BACKCOLORON
            ElseIf String.Equals(propertyName, "BACKCOLOROFF", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.BACKCOLOROFF
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.KEY
            ElseIf String.Equals(propertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.TEXT
            ElseIf String.Equals(propertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.IND
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.ObjectProperties
            End If

            ' If we have not found it then go to the base method
            If (retObj Is Nothing) Then retObj = MyBase.GetPropertyValueByName(propertyName)

            Return retObj
        End Function
#End Region

    End Class
End Namespace
