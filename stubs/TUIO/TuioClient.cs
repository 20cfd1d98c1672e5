// Stand-in for the TUIO client library the reacTIVision component uses: a UDP listener on port
// 3333 that decodes OSC bundles of /tuio/2Dobj "set", "alive" and "fseq" messages and calls its
// listeners once per frame. Only the members the plug-in calls; cursors are never reported.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace TUIO
{
    public interface TuioListener
    {
        void addTuioObject(TuioObject tobj);
        void updateTuioObject(TuioObject tobj);
        void removeTuioObject(TuioObject tobj);
        void addTuioCursor(TuioCursor tcur);
        void updateTuioCursor(TuioCursor tcur);
        void removeTuioCursor(TuioCursor tcur);
        void refresh(TuioTime ftime);
    }

    public class TuioTime
    {
        public TuioTime(long seconds, long microseconds) { Seconds = seconds; Microseconds = microseconds; }
        public long Seconds { get; }
        public long Microseconds { get; }
        /// <summary>
        /// Ticks since the system started stand in for the library's time since the session began.
        /// </summary>
        public static TuioTime getSessionTime() => new TuioTime(Environment.TickCount / 1000, Environment.TickCount % 1000 * 1000);
    }

    public class TuioCursor
    {
        public TuioCursor(long sessionId, float x, float y) { SessionId = sessionId; X = x; Y = y; }
        public long SessionId { get; }
        public float X { get; }
        public float Y { get; }
    }

    /// <summary>
    /// Objects carry only position and angle; the library's TuioObject also reports speeds,
    /// acceleration and state.
    /// </summary>
    public class TuioObject
    {
        public TuioObject(long sessionId, int symbolId, float x, float y, float angle)
        {
            SessionId = sessionId; SymbolId = symbolId; X = x; Y = y; Angle = angle;
        }
        public long SessionId { get; }
        public int SymbolId { get; }
        public float X { get; internal set; }
        public float Y { get; internal set; }
        public float Angle { get; internal set; }
        public int getSymbolID() => SymbolId;
        public long getSessionID() => SessionId;
        public float getX() => X;
        public float getY() => Y;
        public float getAngle() => Angle;
    }

    public class TuioClient
    {
        private readonly int _port;
        private readonly object _gate = new object();
        private readonly List<TuioListener> _listeners = new List<TuioListener>();
        private readonly Dictionary<long, TuioObject> _objects = new Dictionary<long, TuioObject>();
        private readonly Dictionary<long, (int Symbol, float X, float Y, float A)> _pending = new Dictionary<long, (int, float, float, float)>();
        private List<long> _alive = new List<long>();
        private UdpClient _socket;
        private Thread _thread;

        public TuioClient() : this(3333) { }
        public TuioClient(int port) => _port = port;

        public bool isConnected { get; private set; }
        public int getPort() => _port;

        public List<TuioObject> getTuioObjects()
        {
            lock (_gate) return _objects.Values.ToList();
        }

        public void addTuioListener(TuioListener listener) { lock (_gate) _listeners.Add(listener); }
        public void removeTuioListener(TuioListener listener) { lock (_gate) _listeners.Remove(listener); }

        public void connect()
        {
            // Listens on the loopback address only, where the library's client binds the port on
            // every address.
            try { _socket = new UdpClient(new IPEndPoint(IPAddress.Loopback, _port)); }
            catch (SocketException) { isConnected = false; return; }
            isConnected = true;
            _thread = new Thread(Listen) { IsBackground = true, Name = "TUIO" };
            _thread.Start();
        }

        public void disconnect()
        {
            isConnected = false;
            _socket?.Close();
            _socket = null;
            lock (_gate) { _objects.Clear(); _pending.Clear(); _alive.Clear(); }
        }

        private void Listen()
        {
            var socket = _socket;
            while (isConnected)
            {
                byte[] packet;
                try
                {
                    var from = new IPEndPoint(IPAddress.Any, 0);
                    packet = socket.Receive(ref from);
                }
                catch (Exception e) when (e is SocketException || e is ObjectDisposedException) { return; }
                try { Packet(packet, 0, packet.Length); }
                catch (Exception e) { Console.Error.WriteLine("TUIO: " + e.Message); }
            }
        }

        private void Packet(byte[] data, int start, int length)
        {
            var at = start;
            if (ReadString(data, ref at) == "#bundle")
            {
                at += 8; // time tag
                while (at + 4 <= start + length)
                {
                    var size = ReadInt(data, ref at);
                    Packet(data, at, size);
                    at += size;
                }
                return;
            }
            at = start;
            var address = ReadString(data, ref at);
            var tags = ReadString(data, ref at);
            var args = new List<object>();
            foreach (var tag in tags.Skip(1))
                args.Add(tag == 'i' ? ReadInt(data, ref at) : tag == 'f' ? ReadFloat(data, ref at) : (object)ReadString(data, ref at));
            // Only /tuio/2Dobj is handled; cursor messages on /tuio/2Dcur are dropped, so cursor
            // listeners are never called.
            if (address == "/tuio/2Dobj" && args.Count > 0) Message((string)args[0], args.Skip(1).ToList());
        }

        private void Message(string command, List<object> args)
        {
            List<(string What, TuioObject Obj)> changes = null;
            lock (_gate)
            {
                // Only session id, symbol, x, y and angle of a set message are kept; velocity and
                // acceleration arguments are ignored.
                if (command == "set" && args.Count >= 5)
                    _pending[(int)args[0]] = ((int)args[1], (float)args[2], (float)args[3], (float)args[4]);
                else if (command == "alive")
                    _alive = args.OfType<int>().Select(i => (long)i).ToList();
                else if (command == "fseq") changes = Commit();
            }
            if (changes == null) return;
            TuioListener[] listeners;
            lock (_gate) listeners = _listeners.ToArray();
            foreach (var listener in listeners)
            {
                foreach (var (what, obj) in changes)
                    if (what == "add") listener.addTuioObject(obj);
                    else if (what == "update") listener.updateTuioObject(obj);
                    else listener.removeTuioObject(obj);
                listener.refresh(TuioTime.getSessionTime());
            }
        }

        /// <summary>
        /// Every fseq commits the frame whatever its number, so late or repeated frames are applied
        /// too. The library skips old frame numbers.
        /// </summary>
        private List<(string, TuioObject)> Commit()
        {
            var changes = new List<(string, TuioObject)>();
            foreach (var gone in _objects.Keys.Where(id => !_alive.Contains(id)).ToList())
            {
                changes.Add(("remove", _objects[gone]));
                _objects.Remove(gone);
            }
            foreach (var pair in _pending.Where(p => _alive.Contains(p.Key)))
            {
                var (symbol, x, y, a) = pair.Value;
                if (_objects.TryGetValue(pair.Key, out var obj))
                {
                    obj.X = x; obj.Y = y; obj.Angle = a;
                    changes.Add(("update", obj));
                }
                else
                {
                    _objects[pair.Key] = obj = new TuioObject(pair.Key, symbol, x, y, a);
                    changes.Add(("add", obj));
                }
            }
            _pending.Clear();
            return changes;
        }

        private static int ReadInt(byte[] data, ref int at)
        {
            var value = (data[at] << 24) | (data[at + 1] << 16) | (data[at + 2] << 8) | data[at + 3];
            at += 4;
            return value;
        }

        private static float ReadFloat(byte[] data, ref int at) => BitConverter.ToSingle(BitConverter.GetBytes(ReadInt(data, ref at)), 0);

        private static string ReadString(byte[] data, ref int at)
        {
            var end = Array.IndexOf(data, (byte)0, at);
            if (end < 0) end = data.Length;
            var text = Encoding.ASCII.GetString(data, at, end - at);
            at = (end + 4) & ~3;
            return text;
        }
    }
}
