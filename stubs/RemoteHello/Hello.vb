' Stand-in for the licence (dongle) server. It publishes RemoteHello.Hello over .NET Remoting TCP
' at tcp://<host>:8086/Hi and always refuses: ValideSN answers "" whatever serial it gets.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Public Class Hello
    Inherits MarshalByRefObject
    ''' <summary>
    ''' Always refuses: no serial is valid here.
    ''' </summary>
    Public Function ValideSN(ByVal sn As String) As String
        Return ""
    End Function
End Class
Module Program
    ''' <summary>
    ''' Serves Hello on port 8086 until the process is stopped.
    ''' </summary>
    Sub Main()
        ChannelServices.RegisterChannel(New TcpServerChannel("licence", 8086), False)
        RemotingConfiguration.RegisterWellKnownServiceType(GetType(Hello), "Hi", WellKnownObjectMode.SingleCall)
        Console.WriteLine("licence stand-in on tcp port 8086, URI Hi; it refuses every serial")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
