// STAND-IN for a MorphoAccess time-clock terminal (a device that cannot be had here).
// It listens on a TCP port of 127.0.0.1, decodes the ILV frames that ALBEVO.HardwareDevices sends
// (identifier byte, two-byte little-endian length, value) and answers them from its own state:
// databases and records, log lines, configuration, distant session mode and contactless keys.
// What a person does at the terminal (finger on the sensor, keys typed, card on the reader,
// clock-ins already in its log) comes from its start options or from its public members.
// Written from the library's requests, not from any maker's code.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ALBEVO.HardwareDevices;

namespace MorphoAccessStandIn
{
    public class TerminalStandIn
    {
        public class Record
        {
            public string UserID;
            public byte[] Template1;
            public byte[] Template2;
            public List<string> Fields = new List<string>();
        }

        public class Database
        {
            public int PersonNumber;
            public int FingersPerPerson;
            public List<DatabaseField> Fields = new List<DatabaseField>();
            // A removed record leaves a null, so the other records keep their index.
            public List<Record> Records = new List<Record>();
        }

        public class LogLine
        {
            public ActionType ActionType = ActionType.LocalIdentification;
            public DateTime Time;
            public OperationResult Result = OperationResult.Success;
            public FunctionKey FunctionKey = FunctionKey.F1;
            public string UserId;
            public string BaseName = "";
            public int UserIndex;
        }

        public const int LineSize = 64;
        public const int MaxLogLines = 10000;

        public Dictionary<int, Database> Databases = new Dictionary<int, Database>();
        public List<LogLine> Log = new List<LogLine>();
        public Dictionary<string, string> Configuration = new Dictionary<string, string>();
        public DistantSessionMode SessionMode = DistantSessionMode.Closed;
        public Dictionary<int, byte[]> ContactlessKeys = new Dictionary<int, byte[]>();
        /// <summary>The template of the finger on the sensor; null when there is none.</summary>
        public byte[] Finger;
        /// <summary>The keys a person types at the next prompt; null when nobody types.</summary>
        public string KeyboardInput;
        /// <summary>The card on the reader; a null serial number means no card.</summary>
        public string CardSerialNumber;
        public byte[] CardData = new byte[48 * 16];
        public string ProductName = "MorphoAccess stand-in";
        public string SoftwareVersion = "1.0";
        /// <summary>The command IDs received, in order.</summary>
        public List<byte> Commands = new List<byte>();

        private static readonly Encoding s_text = Encoding.GetEncoding("iso-8859-1");
        private TcpListener m_listener;

        public TerminalStandIn(int port)
        {
            m_listener = new TcpListener(IPAddress.Loopback, port);
        }

        public int Port
        {
            get { return ((IPEndPoint)m_listener.LocalEndpoint).Port; }
        }

        public void Start()
        {
            m_listener.Start();
            Thread thread = new Thread(AcceptLoop);
            thread.IsBackground = true;
            thread.Start();
        }

        public void Stop()
        {
            m_listener.Stop();
        }

        private void AcceptLoop()
        {
            try
            {
                while (true)
                {
                    TcpClient client = m_listener.AcceptTcpClient();
                    ThreadPool.QueueUserWorkItem(delegate { Serve(client); });
                }
            }
            catch (SocketException)
            {
                // Stopped.
            }
            catch (ObjectDisposedException)
            {
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    NetworkStream stream = client.GetStream();
                    byte[] header;
                    while ((header = Read(stream, 3)) != null)
                    {
                        byte[] value = Read(stream, header[1] | (header[2] << 8)) ?? new byte[0];
                        byte[] reply;
                        lock (this)
                        {
                            Commands.Add(header[0]);
                            reply = Handle(header[0], value);
                        }
                        stream.Write(reply, 0, reply.Length);
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine("stand-in: " + ex.Message);
                }
            }
        }

        private static byte[] Read(NetworkStream stream, int count)
        {
            byte[] buffer = new byte[count];
            int read = 0;
            while (read < count)
            {
                int n = stream.Read(buffer, read, count - read);
                if (n == 0)
                    return null;
                read += n;
            }
            return buffer;
        }

        private static byte[] Frame(byte id, List<byte> value)
        {
            value.Insert(0, id);
            value.Insert(1, (byte)(value.Count - 1));
            value.Insert(2, (byte)((value.Count - 2) >> 8));
            return value.ToArray();
        }

        private static byte[] Status(byte id, byte status)
        {
            return Frame(id, new List<byte> { status });
        }

        private static void AddInt(List<byte> bytes, int value, int size)
        {
            for (int i = 0; i < size; i++)
                bytes.Add((byte)(value >> (8 * i)));
        }

        private static void AddText(List<byte> bytes, string text)
        {
            byte[] data = s_text.GetBytes(text);
            AddInt(bytes, data.Length, 2);
            bytes.AddRange(data);
        }

        private static int GetInt(byte[] data, int offset, int size)
        {
            int value = 0;
            for (int i = size - 1; i >= 0; i--)
                value = (value << 8) | data[offset + i];
            return value;
        }

        private static string GetText(byte[] data, int offset, int length)
        {
            return s_text.GetString(data, offset, length);
        }

        private static bool SameBytes(byte[] a, byte[] b)
        {
            if (a == null || b == null || a.Length != b.Length)
                return false;
            for (int i = 0; i < a.Length; i++)
                if (a[i] != b[i])
                    return false;
            return true;
        }

        /// <summary>Reads tagged blocks (tag, two-byte length, data) from offset on.</summary>
        private static List<KeyValuePair<byte, byte[]>> Blocks(byte[] value, int offset)
        {
            List<KeyValuePair<byte, byte[]>> blocks = new List<KeyValuePair<byte, byte[]>>();
            while (offset + 3 <= value.Length)
            {
                int length = GetInt(value, offset + 1, 2);
                byte[] data = new byte[length];
                Array.Copy(value, offset + 3, data, 0, length);
                blocks.Add(new KeyValuePair<byte, byte[]>(value[offset], data));
                offset += 3 + length;
            }
            return blocks;
        }

        private int AddRecord(Database db, Record record)
        {
            db.Records.Add(record);
            return db.Records.Count - 1;
        }

        private bool HasUser(Database db, string userID)
        {
            return db.Records.Exists(r => r != null && r.UserID == userID);
        }

        private byte[] Handle(byte id, byte[] value)
        {
            const byte Error = 0xFF, Parameter = 0xFE, Timeout = 0xFA;
            List<byte> reply = new List<byte> { 0x00 };
            Database db;
            switch (id)
            {
                case 8: // Ping
                    break;
                case 65: // SetConfiguration
                    foreach (string parameter in Texts(value, 0))
                    {
                        int equals = parameter.IndexOf('=');
                        Configuration[parameter.Substring(0, equals)] = parameter.Substring(equals + 1);
                    }
                    break;
                case 66: // GetConfiguration
                    foreach (KeyValuePair<string, string> parameter in Configuration)
                        AddText(reply, parameter.Key + "=" + parameter.Value);
                    break;
                // The timeout and the prompt in the request are not read: the reply is
                // KeyboardInput at once, or status 0xFA when KeyboardInput is null, with no wait.
                case 64: // ReadFromKeyboard
                    if (KeyboardInput == null)
                        return Status(id, Timeout);
                    reply.AddRange(s_text.GetBytes(KeyboardInput));
                    break;
                case 34: // Enroll
                {
                    // The timeout at value[1..2] is not read; a null Finger answers status 0xFA at
                    // once.
                    if (Finger == null)
                        return Status(id, Timeout);
                    Record record = new Record();
                    foreach (KeyValuePair<byte, byte[]> block in Blocks(value, 5))
                    {
                        if (block.Key == 4)
                            record.UserID = s_text.GetString(block.Value);
                        else
                            record.Fields.Add(s_text.GetString(block.Value));
                    }
                    record.Template1 = Finger;
                    // For two fingers this stub reverses the bytes of the one Finger template to
                    // make the second, unlike a terminal, which takes a second finger from the
                    // sensor.
                    if (value[3] == 2)
                    {
                        record.Template2 = (byte[])Finger.Clone();
                        Array.Reverse(record.Template2);
                    }
                    if (value[4] == 1)
                    {
                        if (!Databases.TryGetValue(value[0], out db) || HasUser(db, record.UserID))
                            return Status(id, Error);
                        AddRecord(db, record);
                    }
                    AddInt(reply, record.Template1.Length, 2);
                    reply.AddRange(record.Template1);
                    AddInt(reply, record.Template2 == null ? 0 : record.Template2.Length, 2);
                    if (record.Template2 != null)
                        reply.AddRange(record.Template2);
                    break;
                }
                case 48: // CreateDatabase
                {
                    if (Databases.ContainsKey(value[0]))
                        return Status(id, Error);
                    db = new Database();
                    db.PersonNumber = GetInt(value, 2, 2);
                    db.FingersPerPerson = value[4];
                    foreach (KeyValuePair<byte, byte[]> block in Blocks(value, 5))
                        db.Fields.Add(new DatabaseField(GetText(block.Value, 2, block.Value.Length - 2), GetInt(block.Value, 0, 2), block.Key == 15));
                    Databases[value[0]] = db;
                    break;
                }
                case 38: // EraseAllDatabases
                    Databases.Clear();
                    break;
                case 37: // EraseAllRecords
                    if (!Databases.TryGetValue(value[0], out db))
                        return Status(id, Error);
                    db.Records.Clear();
                    break;
                case 53: // AddDatabaseRecord: request status, base status, index
                {
                    if (!Databases.TryGetValue(value[0], out db))
                        return Frame(id, new List<byte> { 0x00, 0xF7 });
                    Record record = new Record();
                    foreach (KeyValuePair<byte, byte[]> block in Blocks(value, 1))
                    {
                        if (block.Key == 2 && record.Template1 == null)
                            record.Template1 = block.Value;
                        else if (block.Key == 2)
                            record.Template2 = block.Value;
                        else if (block.Key == 4)
                            record.UserID = s_text.GetString(block.Value);
                        else
                            record.Fields.Add(s_text.GetString(block.Value));
                    }
                    if (HasUser(db, record.UserID))
                        return Frame(id, new List<byte> { 0x00, 0xF8 });
                    reply.Add(0x00);
                    AddInt(reply, AddRecord(db, record), 4);
                    break;
                }
                case 54: // RemoveDatabaseRecord: by user ID (tag 4) or by index (tag 54)
                {
                    if (!Databases.TryGetValue(value[0], out db))
                        return Status(id, Error);
                    KeyValuePair<byte, byte[]> block = Blocks(value, 1)[0];
                    int index = block.Key == 4
                        ? db.Records.FindIndex(r => r != null && r.UserID == s_text.GetString(block.Value))
                        : GetInt(block.Value, 0, 4);
                    if (index < 0 || index >= db.Records.Count || db.Records[index] == null)
                        return Status(id, Error);
                    db.Records[index] = null;
                    break;
                }
                case 35: // FindUserBase
                {
                    if (!Databases.TryGetValue(value[0], out db))
                        return Status(id, Error);
                    int field = value[5];
                    string data = GetText(value, 6, value.Length - 6);
                    int index = db.Records.FindIndex(GetInt(value, 1, 4), r => r != null && field < r.Fields.Count && r.Fields[field] == data);
                    if (index < 0)
                        return Status(id, Error);
                    AddInt(reply, index, 4);
                    break;
                }
                case 33: // Identify
                {
                    if (!Databases.TryGetValue(value[0], out db))
                        return Status(id, Error);
                    if (Finger == null)
                        return Status(id, Timeout);
                    // Only a template equal to Finger byte for byte is found; the matching
                    // threshold at value[3..4] and the timeout at value[1..2] are not read.
                    int index = db.Records.FindIndex(r => r != null && (SameBytes(r.Template1, Finger) || SameBytes(r.Template2, Finger)));
                    if (index < 0)
                        return Status(id, Error);
                    AddInt(reply, index, 4);
                    reply.AddRange(s_text.GetBytes(db.Records[index].UserID));
                    break;
                }
                case 5: // GetVersion
                    AddText(reply, ProductName);
                    AddText(reply, SoftwareVersion);
                    break;
                case 36: // GetPublicFields
                {
                    int field = value[1];
                    if (!Databases.TryGetValue(value[0], out db) || field >= db.Fields.Count || !db.Fields[field].IsPublic)
                        return Status(id, Parameter);
                    List<byte> contents = new List<byte>();
                    int count = 0;
                    for (int i = 0; i < db.Records.Count; i++)
                    {
                        if (db.Records[i] == null)
                            continue;
                        count++;
                        AddInt(contents, i, 4);
                        AddText(contents, field < db.Records[i].Fields.Count ? db.Records[i].Fields[field] : "");
                    }
                    AddInt(reply, count, 2);
                    reply.AddRange(contents);
                    break;
                }
                case 88: // SetContactlessKeys: mode, sector, 12 key bytes
                {
                    // The mode byte at value[0] is not read; only the 12 key bytes are kept, keyed
                    // by the sector byte.
                    byte[] keys = new byte[12];
                    Array.Copy(value, 2, keys, 0, 12);
                    ContactlessKeys[value[1]] = keys;
                    break;
                }
                case 87: // ContactlessRead: its status is at [4]
                {
                    if (CardSerialNumber == null)
                        return Frame(id, new List<byte> { 0x00, 0x0B });
                    reply.Add(0x00);
                    if (value[0] == 0x1B || value[0] == 0x2B)
                        reply.AddRange(s_text.GetBytes(CardSerialNumber));
                    else
                        for (int i = 0; i < value[2] * 16; i++)
                            reply.Add(CardData[(value[1] - 1) * 16 + i]);
                    break;
                }
                // Apart from the line count, which follows Log, every value here is fixed: the log
                // is reported enabled (1), not corrupted (0) and of version 1.
                case 81: // GetLogStatus
                    reply.Add(1);
                    AddInt(reply, Log.Count, 2);
                    AddInt(reply, MaxLogLines, 2);
                    AddInt(reply, LineSize, 2);
                    reply.Add(0);
                    reply.Add(1);
                    break;
                case 82: // GetLog
                {
                    int start = Math.Max(0, Log.Count - GetInt(value, 0, 2));
                    int count = Math.Min(GetInt(value, 2, 2), Log.Count - start);
                    AddInt(reply, count, 2);
                    for (int i = start; i < start + count; i++)
                        reply.AddRange(Encode(Log[i]));
                    break;
                }
                case 83: // EraseLog
                    Log.Clear();
                    break;
                case 80: // SetDistantSession
                    SessionMode = (DistantSessionMode)value[0];
                    break;
                default:
                    return Status(id, Parameter);
            }
            return Frame(id, reply);
        }

        private static List<string> Texts(byte[] value, int offset)
        {
            List<string> texts = new List<string>();
            while (offset + 2 <= value.Length)
            {
                int length = GetInt(value, offset, 2);
                texts.Add(GetText(value, offset + 2, length));
                offset += 2 + length;
            }
            return texts;
        }

        /// <summary>One log line, in the layout that GetLogRequest decodes.</summary>
        private static byte[] Encode(LogLine line)
        {
            // Bytes 9 to 13, which GetLogRequest reads as the T&A key, duration and time left,
            // stay zero, and so do bytes 38 to 40 of an authentication line; of the four-byte user
            // index at 55, only the two low bytes are written.
            byte[] bytes = new byte[LineSize];
            bytes[0] = (byte)line.ActionType;
            bytes[1] = (byte)(line.Time.Year - 2000);
            bytes[2] = (byte)line.Time.Month;
            bytes[3] = (byte)line.Time.Day;
            bytes[4] = (byte)line.Time.Hour;
            bytes[5] = (byte)line.Time.Minute;
            bytes[6] = (byte)line.Time.Second;
            bytes[7] = (byte)line.Result;
            bytes[8] = (byte)line.FunctionKey;
            s_text.GetBytes(line.UserId ?? "").CopyTo(bytes, 14);
            if (line.ActionType == ActionType.LocalIdentification)
            {
                s_text.GetBytes(line.BaseName).CopyTo(bytes, 39);
                bytes[55] = (byte)line.UserIndex;
                bytes[56] = (byte)(line.UserIndex >> 8);
            }
            return bytes;
        }

        /// <summary>
        /// Options: --port N (default 11010), --clockin "USERID;yyyy-MM-dd HH:mm:ss[;F1..F4]"
        /// (repeatable), --finger TEXT (the template of the finger on the sensor), --keys TEXT
        /// (typed at the next prompt), --card SERIAL (a card on the reader).
        /// </summary>
        public static void Main(string[] args)
        {
            int port = 11010;
            List<LogLine> log = new List<LogLine>();
            byte[] finger = null;
            string keys = null, card = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[i + 1]); break;
                    case "--finger": finger = s_text.GetBytes(args[i + 1]); break;
                    case "--keys": keys = args[i + 1]; break;
                    case "--card": card = args[i + 1]; break;
                    case "--clockin":
                        string[] parts = args[i + 1].Split(';');
                        LogLine line = new LogLine();
                        line.UserId = parts[0];
                        line.Time = DateTime.ParseExact(parts[1], "yyyy-MM-dd HH:mm:ss", null);
                        if (parts.Length > 2)
                            line.FunctionKey = (FunctionKey)Enum.Parse(typeof(FunctionKey), parts[2]);
                        log.Add(line);
                        break;
                    default: throw new ArgumentException("Unknown option " + args[i]);
                }
            }
            TerminalStandIn terminal = new TerminalStandIn(port);
            terminal.Log.AddRange(log);
            terminal.Finger = finger;
            terminal.KeyboardInput = keys;
            terminal.CardSerialNumber = card;
            terminal.Start();
            Console.WriteLine("MorphoAccess stand-in listening on 127.0.0.1:" + terminal.Port + " with " + log.Count + " log lines");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
