Imports System.Net

Friend Module LocalNetwork
    ''' <summary>
    ''' Gets the local computer's IP.
    ''' </summary>
    Public Function GetLocalAddress() As IPAddress
        ' This takes the first resolved address, which may be IPv4 or IPv6. An empty address list
        ' throws.
        Return Dns.GetHostEntry(Dns.GetHostName()).AddressList(0)
    End Function
End Module
