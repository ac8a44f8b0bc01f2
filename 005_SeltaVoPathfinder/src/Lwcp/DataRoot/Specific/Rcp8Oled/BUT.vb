Imports System.Linq
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.Rcp8Oled
    ''' <summary>
    ''' LWCP Message Object for the button object
    ''' </summary>
    <SapObjectAttribute()>
    Public Class BUT
        Inherits ButBaseWithText

        ''' <summary>
        ''' Sets up the data object logger for this type
        ''' </summary>
        Shared Sub New()
            ' This assigns sm_Logger, which is declared in the base, with a logger named after
            ' this type.
            sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub

#Region "Public/Shared Methods"
        ''' <summary>
        ''' Assume certain seeds for this general object
        ''' </summary>
        Public Function GetSeeds(ByVal PanelId As String) As List(Of String)
            ' Delegates to the shared overload with this button, so both forms build the same
            ' message.
            Return BUT.GetSeeds(Me, PanelId)
        End Function

        ''' <summary>
        ''' Given the obj and that we want the same seeds for all objects establish a common seed setup
        ''' </summary>
        ''' <param name="button">The button to build the seeds for</param>
        Public Shared Function GetSeeds(ByVal button As BUT, ByVal PanelId As String) As List(Of String)
            ' The list always holds exactly one message. button must not be Nothing, because its
            ' Id is read.
            Dim list As New List(Of String)

            ' Builds one Get request for KEY, BRIGHT, TEXT and IND together. With PanelId "P1",
            ' button Id "4" and separator S, the text is the Get operation, a space, "P1.BUT", S,
            ' "4", a space and "KEY,BRIGHT,TEXT,IND", ending in a carriage return and line feed.
            list.Add(String.Concat(String.Format("{0} {1}.{2}{3}{4} {5}", LwcpMessage.Operations.Get, PanelId, "BUT", LwcpMessageBase.GetIdSeparator, button.Id, "KEY,BRIGHT,TEXT,IND"), New String(ControlChars.CrLf)))

            Return list
        End Function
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
            MyBase.New(identifier)
        End Sub

        Private m_Bright As String = String.Empty
        ''' <summary>
        ''' The button brightness, as the seed asks for it.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SyntaxType:=SapPropertyAttribute.SyntaxTypes.TXT, DirectSubscriptionOnly:=False, IsStable:=True, IsSimpleUi:=False, UiDescription:="The button brightness")>
        Public Property BRIGHT As String
            Get
                Dim returnValue As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = Me.m_Bright
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(ByVal value As String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_Bright = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property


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
            ' cleaned form.
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)
            ' KEY, TEXT and IND come from ButBaseWithText. Names match with an ordinal,
            ' case-insensitive comparison.
            If String.Equals(PropertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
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
            ElseIf String.Equals(PropertyName, "BRIGHT", StringComparison.OrdinalIgnoreCase) Then
                If (Me.BRIGHT <> cleanValue) Then
                    Me.BRIGHT = cleanValue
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
            Else
                Return MyBase.SetPropertyValueByName(PropertyName, value)
            End If

            ' The list holds at most one entry, the name as the caller passed it. Unknown names
            ' are handed to the base above.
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

            If String.Equals(propertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.KEY
            ElseIf String.Equals(propertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.TEXT
            ElseIf String.Equals(propertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.IND
            ElseIf String.Equals(propertyName, "BRIGHT", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.BRIGHT
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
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
