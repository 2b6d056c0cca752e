// Stand-in for NDde's DDE client (NDde.Client.DdeClient), the members the program calls.
// DDE is a Windows messaging protocol and this stand-in has no DDE server to talk to: Connect
// fails as it does when the named service is not running, and nothing is ever executed.
using System;

namespace NDde
{
    public class DdeException : Exception
    {
        public DdeException(string message) : base(message) { }
    }
}

namespace NDde.Client
{
    public class DdeClient : IDisposable
    {
        public DdeClient(string service, string topic)
        {
            Service = service;
            Topic = topic;
        }

        public string Service { get; }
        public string Topic { get; }
        public bool IsConnected { get; private set; }

        /// <summary>Opens the conversation; there is no DDE here, so no service answers.</summary>
        public void Connect()
        {
            throw new DdeException("The DDE service \"" + Service + "\" with topic \"" + Topic + "\" is not available.");
        }

        /// <summary>Sends a command; returns 0 on success, else an error code (here: not connected).</summary>
        public int TryExecute(string command, int timeout)
        {
            return IsConnected ? 0 : 1;
        }

        public void Disconnect()
        {
            if (!IsConnected) throw new DdeException("The client is not connected.");
            IsConnected = false;
        }

        public void Dispose()
        {
            IsConnected = false;
        }
    }
}
