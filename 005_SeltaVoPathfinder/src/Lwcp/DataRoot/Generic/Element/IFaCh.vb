' Extends the fader contract with a source list string and a read-only list of source profiles.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.Element

    Public Interface IFaCh
        Inherits IFader

        Property src_list As String


        ReadOnly Property Src_Profile_List As SapObjectList(Of SourceProfile)

    End Interface
End Namespace
