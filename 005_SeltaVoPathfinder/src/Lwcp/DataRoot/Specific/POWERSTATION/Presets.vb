Namespace Lwcp.DataRoot.Specific.POWERSTATION

End Namespace
