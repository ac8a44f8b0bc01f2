' A named command object with help and syntax text that takes arguments with a transaction id and
' raises Response.
Namespace Net.Sap
    Public Interface ISapRootObject
        Property Name As String
        Property Help As String
        Property Syntax As String

        Event Response As SapObjectResponseEventHandler

        Sub Submit(args As String(), trxId As String)
    End Interface
End Namespace
