/*
 * Gives the remote-control server its connection factory: each accepted socket gets an
 * oclServiceSocketHandler, so every connection exchanges oclServiceMessage frames.
 */
using System;
using System.Net.Sockets;
using AsyncClientServerLib.Message;
using SocketServerLib.Server;
using SocketServerLib.SocketHandler;

namespace AsyncClientServerLib.Server
{
    /// <summary>The service's remote-control server: Init(endpoint), StartUp, GetClientList, Shutdown.</summary>
    public class oclPmgServiceSocketServer : oclAbstractTcpSocketServer
    {
        protected override oclAbstractTcpSocketClientHandler CreateHandler(Socket socket)
        {
            return new oclServiceSocketHandler(socket);
        }
    }
}
