' MOD_USER and MOD_ACCESS are two module objects of a button panel, both built on BASE_MOD. They
' differ only in the child types that the SapSubObjectList attribute declares on ObjectChildren:
' MOD_USER allows BUT and DISP, and MOD_ACCESS allows only BUT. The child list and all property
' access by name come unchanged from BASE_MOD, since each override just passes the call on.
Imports NLog
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.ButtonPanel
<SapObject()> _
Public Class MOD_USER
    Inherits BASE_MOD
    Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(MOD_USER).FullName)


#Region "Dynamic Properties"


    ''' <summary>
    ''' The attribute names the permitted child types, BUT and DISP. The getter returns the base
    ''' list without filtering it.
    ''' </summary>
    <SapSubObjectList(GetType(BUT), GetType(DISP))> _
    Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
        Get
            Return MyBase.ObjectChildren
        End Get
    End Property

#End Region


#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal identifier As String)
        ' Runs the parameterless constructor first, then assigns the given identifier as Id.
        Me.New()
        Me.Id = identifier
    End Sub
#End Region

#Region "SetPropertyValueByName"
    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
        Return MyBase.SetPropertyValueByName(PropertyName, value)
    End Function

    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        Return MyBase.GetPropertyValueByName(propertyName)
    End Function
#End Region
End Class

<SapObject()> _
Public Class MOD_ACCESS
    Inherits BASE_MOD
    Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(MOD_ACCESS).FullName)


#Region "Dynamic Properties"

    ''' <summary>
    ''' Only BUT is declared as a child type here. The getter still returns the base list as it is.
    ''' </summary>
    <SapSubObjectList(GetType(BUT))> _
    Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
        Get
            Return MyBase.ObjectChildren
        End Get
    End Property

#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal identifier As String)
        ' Runs the parameterless constructor first, then assigns the given identifier as Id.
        Me.New()
        Me.Id = identifier
    End Sub
#End Region

#Region "SetPropertyValueByName"
    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
        Return MyBase.SetPropertyValueByName(PropertyName, value)

    End Function

    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        Return MyBase.GetPropertyValueByName(propertyName)

    End Function
#End Region
End Class
End Namespace
