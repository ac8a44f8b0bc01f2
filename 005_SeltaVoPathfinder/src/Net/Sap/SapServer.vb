' A server type that keeps a private list of ISapRootObject instances.
Namespace Net.Sap
Public Class SapServer
    Private m_RootObjects As List(Of ISapRootObject)
End Class
End Namespace
