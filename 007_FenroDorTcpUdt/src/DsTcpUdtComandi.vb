''' <summary>
''' La classe che raccoglie i comandi testuali utilizzati fra il Server e il Client
''' </summary>
Public Class DsTcpUdtComandi

    ''' <summary>
    ''' Raccoglie i comandi che il Server può inviare al Client
    ''' </summary>
    Private mobjServerToClient As DsTcpUdtServerToClient

    ''' <summary>
    ''' Raccoglie i comandi che il Client può inviare al Server
    ''' </summary>
    Private mobjClientToServer As DsTcpUdtClientToServer

    ''' <summary>
    ''' Code outside this assembly can reach the server commands only through here, because
    ''' their constructor is Friend.
    ''' </summary>
    Public ReadOnly Property ServerToClient As DsTcpUdtServerToClient
        Get
            Return mobjServerToClient
        End Get
    End Property

    Public ReadOnly Property ClientToServer As DsTcpUdtClientToServer
        Get
            Return mobjClientToServer
        End Get
    End Property



    ''' <summary>
    ''' Both groups are built once here and never replaced, so every read of ServerToClient or
    ''' ClientToServer returns the same instance.
    ''' </summary>
    Public Sub New()

        mobjServerToClient = New DsTcpUdtServerToClient
        mobjClientToServer = New DsTcpUdtClientToServer

    End Sub

End Class
