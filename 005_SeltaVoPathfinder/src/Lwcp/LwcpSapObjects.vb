Namespace Lwcp
    ''' <summary>
    ''' The SapObjectType names of the objects that report one of their own.
    ''' </summary>
    Public NotInheritable Class LwcpSapObjects
        Public Const SAP_STR_SerialPortClient As String = "SerialPortClient"
    End Class
End Namespace
