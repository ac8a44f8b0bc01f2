Imports Newtonsoft.Json

Namespace Lwcp
''' <summary>
''' Data contained inside an LwcpMessageSystem 
''' </summary>
''' <remarks></remarks>
<DebuggerDisplay("{ToString}")>
Public Class LwcpMessageSystemItem
    Implements ILwcpMessageSystemItem
    ''' <summary>
    ''' Shared across all instances; it only records parse failures at debug level.
    ''' </summary>
    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwcpMessageSystemItem).FullName)

    ''' <summary>
    ''' Every type here already starts with "$", so ToString leaves it unchanged.
    ''' </summary>
    Public NotInheritable Class Types
        Public Shared ReadOnly Ack As String = "$ACK"
        Public Shared ReadOnly Ind As String = "$IND"
        Public Shared ReadOnly Trxi As String = "$TRXI"
        Public Shared ReadOnly Status As String = "$STATUS"
    End Class


    Private m_Type As String = String.Empty
    Private m_Value As String = String.Empty
    ''' <summary>
    ''' Not initialized here; every constructor chains to New(), which sets it to "=".
    ''' </summary>
    Private m_Operator As String
    ''' <summary>
    ''' Viable characters to split sources on.
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_OperatorOptions As Char() = {"="c, "<"c, ">"c}

    ''' <summary>
    ''' Gets or sets the operator
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property _Operator As String Implements ILwcpMessageSystemItem._Operator
        Get
            Return m_Operator
        End Get
        Set(ByVal value As String)
            m_Operator = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the capability to access
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Type As String Implements ILwcpMessageSystemItem.Type
        Get
            Return m_Type
        End Get
        Set(ByVal value As String)
            m_Type = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Value As String Implements ILwcpMessageSystemItem.Value
        Get
            Return m_Value
        End Get
        Set(ByVal value As String)
            m_Value = value
        End Set
    End Property

    ''' <summary>
    ''' Every character in this array can end the type during TryParse.
    ''' </summary>
    <JsonIgnore> Public Overridable ReadOnly Property OperatorOptions As Char() Implements ILwcpMessageSystemItem.OperatorOptions
        Get
            Return m_OperatorOptions
        End Get
    End Property

    ''' <summary>
    ''' Creates a new instance of the <see cref="LwcpMessageSystemItem"></see> class.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Set the default operator
        m_Operator = "="
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="LwcpMessageSystemItem"></see> class.
    ''' </summary>
    ''' <param name="type">Contains the type of data being sent</param>
    ''' <param name="value">Contains the value of the data being sent</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal type As String, ByVal value As String)
        Me.New()
        m_Type = type
        m_Value = value
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="LwcpMessageSystemItem"></see> class
    ''' </summary>
    ''' <param name="type">Contains the type of data being sent</param>
    ''' <param name="value">Contains the value of the data being sent</param>
    ''' <param name="_operator">Contains the operator for the type_value</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal type As String, ByVal value As String, ByVal _operator As String)
        Me.New(type, value)
        m_Operator = _operator
    End Sub

    ''' <summary>
    ''' Returns the string form of this LwcpMessageSystemItem
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return ToString(Me)
    End Function

    ''' <summary>
    ''' Attempts to convert the source string to a LwcpMessageSystemItem
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="target">Optionally allows this method to set the target, setting source would alter source</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TryParse(source As String, Optional ByRef target As ILwcpMessageSystemItem = Nothing) As Boolean
        ' Stays False when there is no target, and when the split throws.
        Dim success As Boolean = False


        '  If the Target is null, setup for a failure
        If target Is Nothing Then Return success

        ' A null source throws here, before the Try, so the exception reaches the caller.
        If source.IndexOfAny(target.OperatorOptions) <> -1 Then
            ' A count of 2 splits only at the first operator. For "GAIN=a<b", Type is "GAIN" and
            ' Value is "a<b".
            Dim sourceItems As String() = source.Split(target.OperatorOptions, 2)
            Try
                '  Try to set the target's information
                target.Type = sourceItems(0)
                target.Value = sourceItems(1)
                ' The operator is the single character right after the type, so it is whichever
                ' option came first.
                target._Operator = source.Substring(sourceItems(0).Length, 1)
                success = True
            Catch ex As Exception
                sm_Logger.DebugException("Error during attempt to parse a LwcpMessageSystemItem containing '='", ex)
                success = False
            End Try
        Else
            ' With no operator the whole source becomes Type, and Value and _Operator keep their
            ' current values.
            target.Type = source
            success = True
        End If

        Return success
    End Function

    ''' <summary>
    ''' Attempts to parse the string into a new instance of a LwcpMessageSystemItem, will return nothing if the source cannot be parsed
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Parse(source As String) As ILwcpMessageSystemItem
        Dim target As ILwcpMessageSystemItem = New LwcpMessageSystemItem()
        ' Returns Nothing instead of a half-filled item.
        If Not TryParse(source, target) Then target = Nothing
        Return target
    End Function

    ''' <summary>
    ''' Example: Type "STATUS", Value "1", operator "=" gives "$STATUS=1". Type "$ACK" with an empty
    ''' value gives "$ACK".
    ''' </summary>
    Public Overloads Shared Function ToString(ByRef source As ILwcpMessageSystemItem) As String

        Dim lwcpMessageSystemItemString As String = source.Type

        '  If the value specified is non-empty, then display the item with it's operator
        If source.Value.Trim() <> String.Empty Then
            ' An empty or whitespace-only value drops both the operator and the value. A null
            ' Value throws at the Trim above.
            lwcpMessageSystemItemString &= source._Operator & source.Value
        End If

        '  This makes the most sense, since these can be only be accessed on a message system item basis,
        '  There for any type will need to start with '$'
        If Not lwcpMessageSystemItemString.StartsWith("$") Then lwcpMessageSystemItemString = "$" & lwcpMessageSystemItemString

        Return lwcpMessageSystemItemString
    End Function

    ''' <summary>
    ''' Copies the three strings into a new item, so changing the copy leaves this item untouched.
    ''' </summary>
    Public Overridable Function ShallowCopy() As ILwcpMessageSystemItem Implements ILwcpMessageSystemItem.ShallowCopy
        Return New LwcpMessageSystemItem(Type, Value, _Operator)
    End Function
End Class
End Namespace
