' Rcp17Ss button class with no property handling of its own: both accessors pass straight through
' to the generic ButtonPanel.BUT.
Imports SeltaVo.Pathfinder.Sap2

Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic

Namespace Lwcp.DataRoot.Specific.Rcp17Ss
    <SapObjectAttribute()> _
    Public Class BUT
        Inherits DataRoot.Generic.ButtonPanel.BUT

        ''' <summary>
        ''' sm_Logger is a Shared field reached through ButtonBase, so one field serves every class
        ''' below it. This initializer renames it after this BUT the first time the type is used.
        ''' </summary>
        Shared Sub New()
            DataRoot.Generic.ButtonPanel.ButtonBase.sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub

#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.New(identifier)

        End Sub


#End Region

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Return MyBase.SetPropertyValueByName(PropertyName, value)
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Return MyBase.GetPropertyValueByName(propertyName)
        End Function

    End Class


End Namespace
