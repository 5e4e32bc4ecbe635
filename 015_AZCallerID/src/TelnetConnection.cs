using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace AZ_CallerID
{
    class TelnetConnection
    {
        TcpClient tcpSocket;

        /// <summary>
        /// Pause after each drain, giving more bytes time to arrive before Available is checked
        /// again.
        /// </summary>
        int TimeOutMs = 100;

        public TelnetConnection(string Hostname, int Port)
        {
            tcpSocket = new TcpClient(Hostname, Port);
        }
        
        /// <summary>
        /// Returns null when the socket is not connected, and an empty string when nothing arrived
        /// during the pause or the router closed the connection.
        /// </summary>
        public string Read()
        {
            if (!tcpSocket.Connected)
                return null;
            StringBuilder sb = new StringBuilder();
            do
            {
                // Drains whatever is buffered; the loop then waits and repeats while more data
                // keeps arriving, so one call can join several monitor lines.
                ParseTelnet(sb);
                System.Threading.Thread.Sleep(TimeOutMs);
            } while (tcpSocket.Available > 0);
            // A socket that reads as ready with nothing to read was closed by the router; closing
            // it here makes IsConnected false.
            if (sb.Length == 0 && tcpSocket.Client.Poll(0, SelectMode.SelectRead) && tcpSocket.Available == 0)
                tcpSocket.Client.Close();
            return sb.ToString();
        }

        public bool IsConnected
        {
            get { return tcpSocket.Connected; }
        }

        void ParseTelnet(StringBuilder sb)
        {
            while (tcpSocket.Available > 0)
            {
                int input = tcpSocket.GetStream().ReadByte();
                switch (input)
                {
                    case -1:
                        break;
                    default:
                        // Each byte becomes one char, so non-ASCII bytes are not decoded as text.
                        sb.Append((char)input);
                        break;
                }
            }
        }
    }
}
