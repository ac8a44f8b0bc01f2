Imports System.Linq
Imports System.Net
Imports System.Net.Sockets

Namespace Net
	Friend Module IPAddressArrayExtensions
    ''' <summary>Returns the first provided address, or IPAddress.Any if no addresses are provided. Enumerated InterNetwork addresses are favored if available.</summary>
    Public Function FirstOrAny(addressList As IPAddress()) As IPAddress
        ' The query runs twice, once for Count and once for First.
        Dim l_Selection = From l_Item In If(addressList, New IPAddress() {}) Where l_Item.AddressFamily = AddressFamily.InterNetwork Select l_Item
        ' Only IPv4 entries are considered. Nothing, an empty array, or an array holding only IPv6
        ' addresses all return IPAddress.Any.
        Return If(addressList IsNot Nothing AndAlso l_Selection.Count > 0, l_Selection.First, IPAddress.Any)
    End Function
End Module
End Namespace
