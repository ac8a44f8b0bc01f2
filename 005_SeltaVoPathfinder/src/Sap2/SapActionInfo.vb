' Declares SapActionInfo as an empty class visible only within its assembly.
Namespace Sap2
Friend Class SapActionInfo


End Class
End Namespace
