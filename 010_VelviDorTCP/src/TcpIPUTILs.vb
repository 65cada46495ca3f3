Imports System.Net.Sockets
Imports System.Reflection
Friend Module TcpIPUTILs

    Public Function RemoteAddressInfoFromTCPClient(ByVal theClient As System.Net.Sockets.TcpClient) As winTCPIPUtils.AddressInfo
        If theClient.Connected = False Then Return New winTCPIPUtils.AddressInfo("0.0.0.0", "5550")
        Dim socketInfo As String() = CType(theClient.GetStream().[GetType]().GetProperty("Socket", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(theClient.GetStream(), Nothing), Socket).RemoteEndPoint.ToString().Split(":".ToCharArray())
        Return New winTCPIPUtils.AddressInfo(socketInfo(0), socketInfo(1))
    End Function

    ''' <summary>
    ''' Works exactly like the remote version but reads LocalEndPoint, giving this side's address
    ''' and port.
    ''' </summary>
    Public Function LocalAddressInfoFromTCPClient(ByVal theClient As System.Net.Sockets.TcpClient) As winTCPIPUtils.AddressInfo
        If theClient.Connected = False Then Return New winTCPIPUtils.AddressInfo("0.0.0.0", "5550")
        Dim socketInfo As String() = CType(theClient.GetStream().[GetType]().GetProperty("Socket", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(theClient.GetStream(), Nothing), Socket).LocalEndPoint.ToString().Split(":".ToCharArray())
        Return New winTCPIPUtils.AddressInfo(socketInfo(0), socketInfo(1))
    End Function

End Module
