// Stand-in for the Fleck websocket server library (not served by a registry): only the members
// WinSocket calls. The protocol work is handed on to WebSocketSharp-netstandard.
using System;
using System.Threading.Tasks;
using WebSocketSharp;
using WebSocketSharp.Server;

namespace Fleck
{
    public enum LogLevel { Debug, Info, Warn, Error }

    public static class FleckLog
    {
        public static LogLevel Level = LogLevel.Info;
    }

    public interface IWebSocketConnection
    {
        Action OnOpen { get; set; }
        Action OnClose { get; set; }
        Action<string> OnMessage { get; set; }
        Task Send(string message);
    }

    public class WebSocketServer : IDisposable
    {
        private readonly WebSocketSharp.Server.WebSocketServer server;

        public WebSocketServer(string location)
        {
            server = new WebSocketSharp.Server.WebSocketServer(location);
        }

        /// <summary>Starts listening; config is called once for each new connection, before its OnOpen.</summary>
        public void Start(Action<IWebSocketConnection> config)
        {
            server.Log.Level = (WebSocketSharp.LogLevel)Enum.Parse(typeof(WebSocketSharp.LogLevel), FleckLog.Level.ToString());
            server.AddWebSocketService<Connection>("/", () => { var c = new Connection(); config(c); return c; });
            server.Start();
        }

        public void Dispose()
        {
            server.Stop();
        }

        private class Connection : WebSocketBehavior, IWebSocketConnection
        {
            private Action onOpen = () => { };
            private Action onClose = () => { };
            private Action<string> onMessage = m => { };

            Action IWebSocketConnection.OnOpen { get { return onOpen; } set { onOpen = value; } }
            Action IWebSocketConnection.OnClose { get { return onClose; } set { onClose = value; } }
            Action<string> IWebSocketConnection.OnMessage { get { return onMessage; } set { onMessage = value; } }

            Task IWebSocketConnection.Send(string message)
            {
                if (State == WebSocketState.Open) Send(message);
                return Task.CompletedTask;
            }

            protected override void OnOpen() { onOpen(); }
            protected override void OnClose(CloseEventArgs e) { onClose(); }
            protected override void OnMessage(MessageEventArgs e) { if (e.IsText) onMessage(e.Data); }
        }
    }
}
