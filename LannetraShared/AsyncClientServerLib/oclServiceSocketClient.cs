using System;
using System.Net.Sockets;
using AsyncClientServerLib.Message;
using SocketServerLib.Client;
using SocketServerLib.SocketHandler;

namespace AsyncClientServerLib.Client
{
    /// <summary>The client of the remote control and the configuration tool.</summary>
    public class oclServiceSocketClient : oclAbstractTcpSocketClient
    {
        protected override oclAbstractTcpSocketClientHandler CreateHandler(Socket socket)
        {
            return new oclServiceSocketHandler(socket);
        }
    }
}
