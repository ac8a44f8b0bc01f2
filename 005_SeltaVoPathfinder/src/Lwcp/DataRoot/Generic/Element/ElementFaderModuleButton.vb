' ElementFaderModuleButton is a ButtonBase that presents itself under the object name "BUT". Its
' full name is rebuilt from that name and its Id on every read. GetSeeds produces one Get request
' line that asks for every property this object marks with the SAP attributes.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.Element


<SapObject( _
  "BUT" _
 )> _
Public Class ElementFaderModuleButton
 Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel.ButtonBase

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
    Public Overrides Property FullName() As LwcpMessageObjectFullName
        Get
            ' A new full name is built on each read from "BUT" and the current Id, so the setter
            ' only needs to keep the Id.
            Return New LwcpMessageObjectFullName(GetSapObjectName(), Id)
        End Get
        Set(ByVal value As LwcpMessageObjectFullName)
            ' Id is assigned only when it is unset or different. The name part of the incoming
            ' full name is ignored.
            If Id Is Nothing OrElse Id <> value.Id Then
                Id = value.Id
            End If
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal identifier As String)
        MyBase.New(identifier)
    End Sub

    Public Overrides Function GetSapObjectName() As String
        Return "BUT"
    End Function

#Region "Set"
    Public Function GetSeeds() As List(Of String)
        Return GetSeeds(Me)
    End Function

    Public Shared Function GetSeeds(ByVal fader As ElementFaderModuleButton) As List(Of String)
        Dim retList As New List(Of String)
        Dim propertyNames As List(Of String) = GetSapDecoratedPropertyNames(fader, True)
        ' The property names are joined with commas and no spaces.
        Dim propertyString As String = String.Join(",", propertyNames.ToArray())

        ' For example, Id 7 with properties A and B gives "Get BUT", the separator, "7 A,B", and
        ' then CR LF.
        retList.Add(String.Format("{0} {1}{2}{3} {4}", LwcpMessage.Operations.Get, "BUT", LwcpMessageBase.GetIdSeparator(), fader.Id, propertyString) & ControlChars.CrLf)
        Return retList
    End Function
#End Region

End Class
End Namespace
