Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.Rcp17Ss
    ''' <summary>
    ''' LWCP Message Object for the MOD_USER object
    ''' </summary>
    <SapObjectAttribute()>
    Public Class MOD_USER
        Inherits Generic.ButtonPanel.MOD_USER

#Region "Attributes"
        ''' <summary>
        ''' Data object logger
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(MOD_USER).FullName)

        ''' <summary>
        ''' Child Object List
        ''' </summary>
        <SapSubObjectList(New Type() {GetType(BUT)})>
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                ' The override exists to carry the SapSubObjectList attribute, which lists BUT as
                ' the child type for this user module. The list itself is the cm_ObjectChildren
                ' field held by the base class.
                Return cm_ObjectChildren
            End Get
        End Property
#End Region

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

            ' The value is cleaned once, before any comparison, so the comparison and the stored
            ' value both use the cleaned form. An input that differs from the current value only
            ' in what CleanString removes is not reported as a change.
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)
            ' Property names match with an ordinal, case-insensitive comparison, so "objectid" and
            ' "ObjectId" are the same key. ObjectFullName is accepted but is never written or
            ' reported.
            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'Do nothing, we can not set this
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' The value is written only when it differs, so repeated identical updates are not
                ' reported as changes.
                If (Name <> cleanValue) Then
                    Name = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If (Id <> cleanValue) Then
                    Id = cleanValue
                    bHasChange = True
                End If
            End If

            ' The list holds at most one entry, which is the name exactly as the caller passed it.
            ' An unknown name returns an empty list, and unlike the getter this method does not
            ' fall back to the base.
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
            ' retObj stays Nothing for an unknown name and also for a matched property whose value
            ' is Nothing. In either case the lookup below falls through to the base method.
            Dim retObj As Object = Nothing

            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.ObjectChildren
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
