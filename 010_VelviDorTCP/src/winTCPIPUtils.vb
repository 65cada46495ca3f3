Namespace winTCPIPUtils

    ''' <summary>
    ''' The address and port of one end of a TCP connection, as read from its end point.
    ''' </summary>
    Public Class AddressInfo

        Public ReadOnly Property Address As String
        Public ReadOnly Property Port As String

        Public Sub New(ByVal Address As String, ByVal Port As String)
            Me.Address = Address
            Me.Port = Port
        End Sub

    End Class

End Namespace
