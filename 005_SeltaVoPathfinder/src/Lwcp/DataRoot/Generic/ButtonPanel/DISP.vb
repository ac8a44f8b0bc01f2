' DISP holds one text value for a button panel display and gives no child objects. The text is
' guarded by the inherited m_ThreadLocker. It can be changed through TEXT, or by name through
' SetPropertyValueByName, which returns the names that actually changed. GetResetStateMessages
' turns the current text into one Set message that also carries STATE=ON. GetSeeds builds a Get
' request line that asks for the display's TEXT.
Imports NLog
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.ButtonPanel
<SapObject()> _
Public Class DISP
    Inherits StaticObject
    Implements IGenerateResetStateMessages



#Region "Property Members"
    ''' <summary>
    ''' Backing store for TEXT. Every read and write of it in this class happens under
    ''' m_ThreadLocker.
    ''' </summary>
    Private m_Text As String
#End Region

#Region "static Members"
    Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(DISP).FullName)

    ''' <summary>
    ''' Holds a backslash followed by the letter n, because Visual Basic treats "\n" as two ordinary
    ''' characters, not as a line break.
    ''' </summary>
    Public Shared sm_NewLine As String = "\n"


#End Region



#Region "Dynamic Properties"
    <AssumeSuccessfulSet()> _
    <PushOnReconnect()> _
    <SapProperty( _
          SapPropertyAttribute.ReadWriteAbilitys.WO, _
          SapPropertyAttribute.SyntaxTypes.None, _
          False, False, "", False, "", "", _
          SyntaxType:=SapPropertyAttribute.SyntaxTypes.TXT, _
          DirectSubscriptionOnly:=False, _
          IsStable:=True, _
          SyntaxUsage:="", _
          IsSimpleUi:=True, _
          UiDescription:="Text to display in the button panel's overbridge" _
      )> _
    Public Property TEXT() As String
        Get
            Dim returnValue As String = String.Empty
            ' A timeout of -1 waits with no limit. The empty default is returned only if the lock
            ' is not obtained.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                returnValue = m_Text
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(ByVal value As String)
            ' Waits with no limit for the write lock. If the lock is not obtained, the value is
            ' dropped without notice.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Text = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    <SapSubObjectList()> _
    Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
        Get
            ' A new empty list is built on every read, so DISP reports no children. Changes a
            ' caller makes to the list do not reach this object.
            Return New SapObjectList(Of ILwcpObject)
        End Get
    End Property
#End Region


#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' Starting the text as an empty string means TEXT reads as empty, not Nothing, until a
        ' value is set.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_Text = String.Empty
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub
    Public Sub New(ByVal identifier As String)
        ' Runs the parameterless constructor first, so the text is set up before Id is assigned.
        Me.New()
        Me.Id = identifier
    End Sub
#End Region

#Region "IGenerateResetStateMessages"
    Function GetResetStateMessages() As System.Collections.Generic.List(Of ILwcpMessage) Implements IGenerateResetStateMessages.GetResetStateMessages
        Dim retList As New List(Of ILwcpMessage)
        Dim setItems As New List(Of String)
        ' The value is wrapped in double quotes. For example, text Hello becomes the shared
        ' property name followed by ="Hello".
        setItems.Add(ButBaseWithText.sm_TEXT_PROPERTY_NAME & "=""" & Me.TEXT & """")
        setItems.Add("STATE=ON")
        ' The message id is the runtime type name, then the id separator, then Id. For example, Id
        ' 3 gives DISP, the separator, then 3.
        Dim msgId As String = String.Format("{0}{1}{2}", Me.GetType().Name, LwcpMessageBase.GetIdSeparator(), Me.Id)


        Dim msg As New LwcpMessage(LwcpMessage.Operations.Set, msgId, setItems, Nothing)
        retList.Add(msg)
        Return retList
    End Function
#End Region

#Region "GetSeeds"
    ''' <summary>
    ''' Gets seeds for this object only.
    ''' </summary>
    Public Function GetSeeds(ByVal PanelId As String) As List(Of String)
        Return GetSeeds(PanelId, Me)
    End Function

    ''' <summary>
    '''  Gets seeds for this object only.
    ''' </summary>
    Public Shared Function GetSeeds(ByVal PanelId As String, ByVal display As DISP) As List(Of String)
        Dim retList As New List(Of String)

        ' The Get enum value formats as its member name. For example, PanelId P1 and Id 4 give
        ' "Get P1.DISP", the separator, "4 TEXT", and then CR LF.
        retList.Add(String.Format("{0} {1}.{2}{3}{4} {5}", LwcpMessage.Operations.Get, PanelId, "DISP", LwcpMessageBase.GetIdSeparator(), display.Id, "TEXT") & ControlChars.CrLf)

        Return retList
    End Function
#End Region

#Region "SetPropertyValueByName"
    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
        Dim changedValue As Boolean = False
        ' The value is cleaned before it is compared, so change detection and storage both use the
        ' cleaned form.
        Dim pValue As String = LwcpMessageProperty.CleanString(value)

        ' Names are matched without regard to case. ObjectFullName is accepted but ignored, so it
        ' never counts as a change. Unknown names do nothing.
        If String.Equals(PropertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
            If TEXT <> pValue Then
                TEXT = pValue
                changedValue = True
            End If
        ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
        ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
            If Name <> pValue Then
                Name = pValue
                changedValue = True
            End If
        ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
            If Id <> pValue Then
                Id = pValue
                changedValue = True
            End If
        End If

        Dim retList As New List(Of String)
        ' At most one entry is returned: the name exactly as the caller spelled it. An unchanged
        ' value or an unknown name gives an empty list.
        If changedValue Then retList.Add(PropertyName)

        Return retList
    End Function

    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        Dim retVal As Object = Nothing

        If String.Equals(propertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
            retVal = TEXT
        ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
            retVal = ObjectChildren
        ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            retVal = FullName
        ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
            retVal = Name
        ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
            retVal = Id
        ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
            retVal = Children
        ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
            retVal = Properties
        ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
            retVal = ObjectProperties
        End If

        ' Names not matched here go to the base class. So do matched names whose value is Nothing.
        If retVal Is Nothing Then retVal = MyBase.GetPropertyValueByName(propertyName)

        Return retVal
    End Function
#End Region
End Class
End Namespace
