#Region "Imports"

Imports System.ComponentModel

#End Region

Namespace Sap2

#Region "Attributes"

    ''' <summary>
    ''' SAP2 Object Definition Decorator
    ''' </summary>
    ''' <remarks>This decorates the object and allows you to spcicify the SAP2 include (if it has one) by the alias</remarks>
    <AttributeUsage(AttributeTargets.Interface Or AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)> _
    Public Class SapObjectAttribute : Inherits Attribute
        Public Property [Alias] As String
        Public Property Initable As Boolean
        Public Property IsStable As Boolean
        Public Property SapObjectManager As Boolean

        ''' <summary>
        ''' Leaves Alias as Nothing and every flag False.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New([alias] As String, Optional initable As Boolean = False, Optional isStable As Boolean = False, Optional sapObjectManager As Boolean = False)
            Me.New()
            ' The IsNullOrEmpty case is stored as String.Empty, so this constructor never leaves
            ' Alias as Nothing.
            Me.Alias = If([alias].IsNullOrEmpty(), String.Empty, [alias])
            Me.Initable = initable
            Me.IsStable = isStable
            Me.SapObjectManager = sapObjectManager
        End Sub

    End Class

    ''' <summary>
    ''' SAP2 Property Decorator
    ''' </summary>
    ''' <remarks>This decorates the property of an interface and specifies its read write ability.</remarks>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=False)> _
    Public Class SapPropertyAttribute : Inherits Attribute
        ''' <summary>
        ''' Values follow declaration order (RO 0, WO 1, RW 2). Reordering changes any stored or
        ''' compared number.
        ''' </summary>
        Public Enum ReadWriteAbilitys
            <Description("Read Only")>
            RO
            <Description("Write Only")>
            WO
            <Description("Read and Write")>
            RW
            Read = RO
            [ReadOnly] = RO
            ReadWrite = RW
        End Enum
        Public Property [Alias] As String
        Public Property ReadWriteAbility As ReadWriteAbilitys
        Public Property SyntaxType As SyntaxTypes
        Public Property SyntaxUsage As String  ' Syntax usage constraints like BOL(True|False)
        Public Property DirectSubscriptionOnly As Boolean
        Public Property IsStable As Boolean
        Public Property IsSimpleUi As Boolean
        Public Property UiDescription As String
        Public Property UiAlias As String
        ''' <summary>Set by the LWRP elements; nothing reads them yet.</summary>
        Public Property Unwatched As Boolean
        Public Property isFullySupported As Boolean

        ''' <summary>
        ''' None is 0 and is the default. Inserting a member renumbers every member after it.
        ''' </summary>
        Enum SyntaxTypes
            None
            <Description("")> BOL
            <Description("")> ENU
            <Description("")> LST
            <Description("")> TBL
            <Description("")> NUM
            <Description("")> TXT
            <Description("")> BIN
            <Description("")> HEX
            <Description("")> BMP
            <Description("")> PNG
            <Description("")> URI
            <Description("")> OPT
            <Description("")> TIM
            <Description("")> COL
            <Description("")> OLE
            NoneDefined = None
            Bool = BOL
            [Boolean] = BOL
            Int = NUM
            SingleNum = NUM
            Numeric = NUM
            Value = TXT
        End Enum

        ''' <summary>
        ''' Alias is not set here, so it is Nothing unless given as a named argument. Positional
        ''' callers depend on this parameter order, which differs from the property order.
        ''' </summary>
        Public Sub New(Optional readWriteAbility As ReadWriteAbilitys = ReadWriteAbilitys.RO,
                Optional syntaxType As SyntaxTypes = SyntaxTypes.None,
                Optional directSubscriptionOnly As Boolean = False,
                Optional isStable As Boolean = False,
                Optional syntaxUsage As String = "",
                Optional isSimpleUi As Boolean = False,
                Optional UiDescription As String = "",
                Optional UiAlias As String = "")
            Me.ReadWriteAbility = readWriteAbility
            Me.SyntaxType = syntaxType
            Me.SyntaxUsage = syntaxUsage
            Me.DirectSubscriptionOnly = directSubscriptionOnly
            Me.IsStable = isStable
            Me.IsSimpleUi = isSimpleUi
            ' The parameters UiDescription and UiAlias share the property names. Without Me. each
            ' assignment would write the parameter to itself and the property would stay Nothing.
            Me.UiDescription = UiDescription
            Me.UiAlias = UiAlias
        End Sub
    End Class

    ''' <summary>
    ''' SAP2 Action Decorator
    ''' </summary>
    ''' <remarks>This decorates a function call within an interface and specifies the action name (without the locale)</remarks>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=False, Inherited:=False)> _
    Public Class SapActionAttribute : Inherits Attribute
        Private _Alias As String

        ''' <summary>
        ''' Shared and fixed, so every action uses the same prefix whatever its Alias.
        ''' </summary>
        Public Shared ReadOnly Property ActionPrefix As Char
            Get
                Return "@"c
            End Get
        End Property

        Public Property [Alias] As String
            Get
                Return _Alias
            End Get
            Set(value As String)
                _Alias = value
            End Set
        End Property

        ''' <summary>
        ''' Leaves Alias as Nothing.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New([alias] As String)
            Me.Alias = [alias]
        End Sub

    End Class

    ''' <summary>
    ''' SAP2 Sub Object Decorator
    ''' </summary>
    ''' <remarks>This decorator is used when a object implements another SapObject and has the ability to push the definition to the client.</remarks>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=False)> _
    Public Class SapSubObjectAttribute : Inherits Attribute
    End Class

    ''' <summary>
    ''' SAP2 Object ID Decorator
    ''' </summary>
    ''' <remarks>This decorator tells the system the name of the ID of the object</remarks>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=False)> _
    Public Class SapObjectIdAttribute : Inherits Attribute
    End Class

    ''' <summary>
    ''' SAP2 Object ID Decorator
    ''' </summary>
    ''' <remarks>This decorator tells the system the name of the Short ID of the object</remarks>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=False)> _
    Public Class SapObjectShortIdAttribute : Inherits Attribute
    End Class

    ''' <summary>
    ''' SAP2 Sub Object List Decorator
    ''' </summary>
    ''' <remarks>Usable for Properties, class objects, add to interface to tell system to push other proptypes.. </remarks>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property Or AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)> _
    Public Class SapSubObjectListAttribute : Inherits Attribute
        Public Property SubObjectInitableTypes As Type()
        Public Property SubObjectNonInitableTypes As Type()

        ''' <summary>
        ''' With no arguments VB passes an empty array. An explicit Nothing is also replaced, so
        ''' both arrays are non-Nothing after construction. The public setters can still assign
        ''' Nothing.
        ''' </summary>
        Public Sub New(ParamArray subObjectInitableTypes As Type())
            Me.SubObjectInitableTypes = If(subObjectInitableTypes IsNot Nothing, subObjectInitableTypes, New Type() {})
            Me.SubObjectNonInitableTypes = New Type() {}
        End Sub

        ''' <summary>
        ''' This is the only constructor that fills SubObjectNonInitableTypes.
        ''' </summary>
        Public Sub New(subObjectInitableTypes As Type(), subObjectNonInitableTypes As Type())
            Me.SubObjectInitableTypes = If(subObjectInitableTypes IsNot Nothing, subObjectInitableTypes, New Type() {})
            Me.SubObjectNonInitableTypes = If(subObjectNonInitableTypes IsNot Nothing, subObjectNonInitableTypes, New Type() {})
        End Sub

    End Class

    ''' <summary>
    ''' SAP2 Push update on reconnect
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property Or AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)> _
    Public Class PushOnReconnectAttribute : Inherits Attribute
    End Class

    ''' <summary>
    ''' SAP2 Assume successful set attribute
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property Or AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)> _
    Public Class AssumeSuccessfulSetAttribute : Inherits Attribute
    End Class

    ''' <summary>
    ''' SAP2 FriendlyNameAttribute
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=False)> _
    Public Class FriendlyNameAttribute : Inherits Attribute
    End Class
#End Region

End Namespace
