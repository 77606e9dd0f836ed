// Stand-in for Microsoft SQL Server (see Program.cs): the server, its sessions, and the TDS
// protocol (MS-TDS) as SqlClient speaks it: PRELOGIN, LOGIN7, SQL batches, sp_executesql RPC
// calls, transaction manager requests and attention.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace SqlServer
{
    /// <summary>
    /// Serves one in-memory catalog to SqlClient over TDS. Each connection thread reads a whole
    /// message, handles it under the server-wide lock so that work from different clients never
    /// interleaves, then sends the buffered reply tokens. Batches and sp_executesql calls go
    /// through Parser against the session's current database. Unlike SQL Server, it accepts a
    /// single SQL login, keeps an open transaction as a snapshot of the whole catalog, and answers
    /// only the message and parameter types it reads.
    /// </summary>
    public class Session
    {
        public Server Server;
        public string LoginDatabase;
        public string Database;
        public Dictionary<string, object> Variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        /// <summary>The catalog as it stood when the open transaction began; null with none open.</summary>
        public Catalog Snapshot;

        public DatabaseDef CurrentDatabase
        {
            get { return Find(Database); }
        }

        private DatabaseDef Find(string name)
        {
            DatabaseDef db = Server.Catalog.Database(name);
            if (db == null)
                throw new SqlError(911, string.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", name));
            return db;
        }

        public Scope RootScope { get { return new Scope { Session = this }; } }

        public void Use(string name)
        {
            Database = Find(name).Name;
        }

        public void Rollback()
        {
            // Rolling back restores the whole catalog as it was at begin, which also drops changes
            // other sessions made since then. SQL Server undoes only this transaction's work.
            if (Snapshot != null)
                Server.Catalog = Snapshot;
            Snapshot = null;
        }
    }

    public class Server
    {
        public Catalog Catalog;
        public readonly object Lock = new object();
        private readonly string login;
        private readonly string password;

        /// <summary>What xp_msver reports as ProductVersion.</summary>
        public string Version;
        private TcpListener listener;
        private int nextSpid = 51;

        public Server(string login, string password, bool sql2000)
        {
            this.login = login;
            this.password = password;
            Version = sql2000 ? "8.00.2039" : "9.00.1399.06";
        }

        /// <summary>A catalog made by running a T-SQL script whose batches are split by GO lines.</summary>
        public void Seed(string script)
        {
            Catalog = new Catalog();
            Session session = new Session { Server = this, Database = "master" };
            foreach (string batch in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                new Parser(session, batch, delegate { }).Run();
        }

        /// <summary>Listens on 127.0.0.1:1433, waiting up to the given time for the port to be free.</summary>
        public void Start(int waitSeconds)
        {
            DateTime until = DateTime.Now.AddSeconds(waitSeconds);
            while (true)
            {
                try
                {
                    listener = new TcpListener(IPAddress.Loopback, 1433);
                    listener.Start();
                    break;
                }
                catch (SocketException)
                {
                    if (DateTime.Now > until)
                        throw;
                    Thread.Sleep(500);
                }
            }
            Thread accept = new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        TcpClient client = listener.AcceptTcpClient();
                        new Thread(() => new Connection(this, client, Interlocked.Increment(ref nextSpid)).Run()) { IsBackground = true }.Start();
                    }
                }
                catch (SocketException) { }
                catch (ObjectDisposedException) { }
            });
            accept.IsBackground = true;
            accept.Start();
        }

        public void Stop()
        {
            listener.Stop();
        }

        public void CreateDatabase(string name)
        {
            if (Catalog.Database(name) != null)
                throw new SqlError(1801, string.Format("Database '{0}' already exists. Choose a different database name.", name));
            Catalog.Databases.Add(new DatabaseDef(Catalog.Databases.Max(d => d.Id) + 1, name));
        }

        /// <summary>EXEC of a stored procedure: only xp_msver is here.</summary>
        public VTable Execute(string procedure, List<string> args)
        {
            if (!string.Equals(procedure, "xp_msver", StringComparison.OrdinalIgnoreCase))
                throw new SqlError(2812, string.Format("Could not find stored procedure '{0}'.", procedure));
            VTable t = new VTable(new[] { "Index", "Name", "Internal_Value", "Character_Value" },
                new[] { SqlType.Int, SqlType.SysName, SqlType.Int, new SqlType("nvarchar", 255) });
            string[] parts = Version.Split('.');
            object[][] rows =
            {
                new object[] { 1, "ProductName", null, "Microsoft SQL Server" },
                new object[] { 2, "ProductVersion", int.Parse(parts[0]) * 65536 + int.Parse(parts[1]), Version },
            };
            // Only two rows exist here, where SQL Server's xp_msver also lists attributes such as
            // language, platform and memory.
            t.Rows.AddRange(rows.Where(r => args.Count == 0 || args.Any(a => string.Equals(a, (string)r[1], StringComparison.OrdinalIgnoreCase))));
            return t;
        }

        public bool CheckLogin(string user, string pass)
        {
            return user == login && pass == password;
        }
    }

    /// <summary>One client connection: reads TDS messages and answers them.</summary>
    public class Connection
    {
        private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        private readonly Server server;
        private readonly TcpClient client;
        private readonly Stream stream;
        private readonly int spid;
        private readonly Session session;
        private int packetSize = 4096;
        private MemoryStream buffer = new MemoryStream();
        private BinaryWriter w;

        public Connection(Server server, TcpClient client, int spid)
        {
            this.server = server;
            this.client = client;
            this.spid = spid;
            stream = client.GetStream();
            session = new Session { Server = server };
            w = new BinaryWriter(buffer, Encoding.Unicode);
        }

        public void Run()
        {
            try
            {
                byte type, status;
                byte[] message;
                while ((message = Read(out type, out status)) != null)
                {
                    if ((status & 0x18) != 0)
                        Reset();
                    lock (server.Lock)
                        Handle(type, message);
                    Send();
                }
            }
            catch (IOException) { }
            finally
            {
                lock (server.Lock)
                    session.Rollback();
                client.Close();
            }
        }

        private void Reset()
        {
            lock (server.Lock)
                session.Rollback();
            session.Database = session.LoginDatabase;
            session.Variables.Clear();
        }

        private byte[] ReadExactly(int count)
        {
            byte[] data = new byte[count];
            for (int done = 0; done < count;)
            {
                int n = stream.Read(data, done, count - done);
                if (n <= 0)
                    return null;
                done += n;
            }
            return data;
        }

        /// <summary>Reads one message, joining its packets; null when the client has gone.</summary>
        private byte[] Read(out byte type, out byte status)
        {
            MemoryStream message = new MemoryStream();
            type = status = 0;
            bool first = true;
            while (true)
            {
                byte[] header = ReadExactly(8);
                if (header == null)
                    return null;
                if (first)
                {
                    type = header[0];
                    status = header[1];
                    first = false;
                }
                byte[] body = ReadExactly(header[2] * 256 + header[3] - 8);
                if (body == null)
                    return null;
                message.Write(body, 0, body.Length);
                if ((header[1] & 1) != 0)
                    return message.ToArray();
            }
        }

        private void Send()
        {
            byte[] data = buffer.ToArray();
            buffer.SetLength(0);
            int max = packetSize - 8;
            byte packetId = 1;
            for (int offset = 0; offset < data.Length || offset == 0; offset += max)
            {
                int length = Math.Min(max, data.Length - offset);
                bool last = offset + length >= data.Length;
                byte[] header = { 4, (byte)(last ? 1 : 0), (byte)((length + 8) >> 8), (byte)(length + 8), (byte)(spid >> 8), (byte)spid, packetId++, 0 };
                stream.Write(header, 0, 8);
                stream.Write(data, offset, length);
                if (last)
                    break;
            }
            stream.Flush();
        }

        private void Handle(byte type, byte[] message)
        {
            switch (type)
            {
                case 0x12:
                    PreLogin();
                    return;
                case 0x10:
                    Login(message);
                    return;
                case 0x06:
                    Done(0xFD, 0x20, 0, 0);
                    return;
            }
            BinaryReader r = new BinaryReader(new MemoryStream(message), Encoding.Unicode);
            r.BaseStream.Position = r.ReadInt32();
            try
            {
                switch (type)
                {
                    case 0x01:
                        Batch(Encoding.Unicode.GetString(r.ReadBytes(message.Length - (int)r.BaseStream.Position)));
                        return;
                    case 0x03:
                        Rpc(r);
                        return;
                    case 0x0E:
                        Transaction(r);
                        return;
                }
                throw new SqlError(50000, string.Format("TDS message type {0} is not supported by this server.", type));
            }
            catch (SqlError e)
            {
                Error(e);
                Done(0xFD, 0x02, 0, 0);
            }
        }

        private void PreLogin()
        {
            // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID and MARS, after a 26-byte option list.
            byte[][] options =
            {
                new byte[] { 9, 0, 0x05, 0x77, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, BitConverter.GetBytes(spid), new byte[] { 0 },
            };
            int offset = options.Length * 5 + 1;
            for (int i = 0; i < options.Length; i++)
            {
                w.Write((byte)i);
                w.Write(new[] { (byte)(offset >> 8), (byte)offset, (byte)0, (byte)options[i].Length });
                offset += options[i].Length;
            }
            w.Write((byte)0xFF);
            foreach (byte[] option in options)
                w.Write(option);
        }

        private static string LoginString(byte[] m, int at)
        {
            int offset = BitConverter.ToUInt16(m, at), length = BitConverter.ToUInt16(m, at + 2);
            return Encoding.Unicode.GetString(m, offset, length * 2);
        }

        private void Login(byte[] m)
        {
            string user = LoginString(m, 40);
            byte[] pass = new byte[BitConverter.ToUInt16(m, 46) * 2];
            Array.Copy(m, BitConverter.ToUInt16(m, 44), pass, 0, pass.Length);
            for (int i = 0; i < pass.Length; i++)
                pass[i] = (byte)(((pass[i] ^ 0xA5) << 4 & 0xF0) | ((pass[i] ^ 0xA5) >> 4));
            string database = LoginString(m, 68);
            // An empty database name falls back to master, not to the login's default database as
            // in SQL Server.
            if (database.Length == 0)
                database = "master";
            // Integrated (Windows) logins are always refused here, whereas SQL Server would
            // authenticate them.
            if ((m[25] & 0x80) != 0)
                Error(new SqlError(18452, "Login failed. The login is from an untrusted domain and cannot be used with Windows authentication.", 14));
            else if (!server.CheckLogin(user, Encoding.Unicode.GetString(pass)))
                Error(new SqlError(18456, string.Format("Login failed for user '{0}'.", user), 14));
            else if (server.Catalog.Database(database) == null)
            {
                Error(new SqlError(4060, string.Format("Cannot open database \"{0}\" requested by the login. The login failed.", database), 11));
                Error(new SqlError(18456, string.Format("Login failed for user '{0}'.", user), 14));
            }
            else
            {
                session.LoginDatabase = session.Database = server.Catalog.Database(database).Name;
                packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
                EnvChange(1, session.Database, "master");
                EnvChange(7, Collation, new byte[0]);
                byte[] name = Encoding.Unicode.GetBytes("Microsoft SQL Server");
                w.Write((byte)0xAD);
                w.Write((ushort)(1 + 4 + 1 + name.Length + 4));
                w.Write((byte)1);
                w.Write(new byte[] { 0x72, 0x09, 0x00, 0x02 });
                w.Write((byte)(name.Length / 2));
                w.Write(name);
                w.Write(new byte[] { 9, 0, 0x05, 0x77 });
                EnvChange(4, packetSize.ToString(), "4096");
                Done(0xFD, 0, 0, 0);
                return;
            }
            Done(0xFD, 0x02, 0, 0);
        }

        private void EnvChange(byte type, string newValue, string oldValue)
        {
            byte[] n = Encoding.Unicode.GetBytes(newValue), o = Encoding.Unicode.GetBytes(oldValue);
            w.Write((byte)0xE3);
            w.Write((ushort)(3 + n.Length + o.Length));
            w.Write(type);
            w.Write((byte)(n.Length / 2));
            w.Write(n);
            w.Write((byte)(o.Length / 2));
            w.Write(o);
        }

        private void EnvChange(byte type, byte[] newValue, byte[] oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((ushort)(3 + newValue.Length + oldValue.Length));
            w.Write(type);
            w.Write((byte)newValue.Length);
            w.Write(newValue);
            w.Write((byte)oldValue.Length);
            w.Write(oldValue);
        }

        private void Done(byte token, ushort status, ushort command, long rows)
        {
            w.Write(token);
            w.Write(status);
            w.Write(command);
            w.Write(rows);
        }

        private void Error(SqlError e)
        {
            byte[] text = Encoding.Unicode.GetBytes(e.Message), name = Encoding.Unicode.GetBytes(Environment.MachineName);
            w.Write((byte)0xAA);
            w.Write((ushort)(4 + 1 + 1 + 2 + text.Length + 1 + name.Length + 1 + 4));
            w.Write(e.Number);
            w.Write((byte)1);
            w.Write(e.Class);
            w.Write((ushort)(text.Length / 2));
            w.Write(text);
            w.Write((byte)(name.Length / 2));
            w.Write(name);
            // The procedure name is always empty and the line number always 1, where SQL Server
            // reports the line of the failing statement.
            w.Write((byte)0);
            w.Write(1);
        }

        /// <summary>Runs a batch; each result set is followed by a DONE token with the given token type.</summary>
        private bool Run(string sql, byte doneToken)
        {
            string database = session.Database;
            try
            {
                new Parser(session, sql, Result(doneToken)).Run();
                return true;
            }
            catch (SqlError e)
            {
                Error(e);
                return false;
            }
            catch (Exception e)
            {
                // Exceptions other than SqlError, such as an int.Parse overflow, surface as error
                // 50000 carrying the .NET message, which SQL Server would not send.
                Error(new SqlError(50000, e.Message));
                return false;
            }
            finally
            {
                if (session.Database != database)
                    EnvChange(1, session.Database, database);
            }
        }

        private void Batch(string sql)
        {
            Done(0xFD, (ushort)(Run(sql, 0xFD) ? 0 : 2), 0, 0);
        }

        private Action<VTable> Result(byte doneToken)
        {
            return table =>
            {
                w.Write((byte)0x81);
                w.Write((ushort)table.Columns.Length);
                for (int i = 0; i < table.Columns.Length; i++)
                {
                    // Every column goes out with user type 0 and flags 1, marking it nullable
                    // whatever its definition, unlike SQL Server, which reports NOT NULL columns
                    // as such. Types other than character and bit are sent as INTN of the type's
                    // size.
                    w.Write(0);
                    w.Write((ushort)1);
                    WriteType(table.Types[i]);
                    byte[] name = Encoding.Unicode.GetBytes(table.Columns[i]);
                    w.Write((byte)(name.Length / 2));
                    w.Write(name);
                }
                foreach (object[] row in table.Rows)
                {
                    w.Write((byte)0xD1);
                    for (int i = 0; i < row.Length; i++)
                        WriteValue(table.Types[i], row[i]);
                }
                Done(doneToken, 0x11, 0xC1, table.Rows.Count);
            };
        }

        private void WriteType(SqlType type)
        {
            switch (type.Name)
            {
                case "nvarchar":
                    w.Write((byte)0xE7);
                    w.Write((ushort)Math.Min(8000, type.Size * 2));
                    w.Write(Collation);
                    return;
                case "varchar":
                case "char":
                    w.Write((byte)(type.Name == "char" ? 0xAF : 0xA7));
                    w.Write((ushort)Math.Min(8000, type.Size));
                    w.Write(Collation);
                    return;
                case "bit":
                    w.Write((byte)0x68);
                    w.Write((byte)1);
                    return;
            }
            w.Write((byte)0x26);
            w.Write((byte)type.Size);
        }

        private void WriteValue(SqlType type, object value)
        {
            if (type.IsString)
            {
                byte[] data = value == null ? null : type.Name == "nvarchar"
                    ? Encoding.Unicode.GetBytes(Convert.ToString(value))
                    : Encoding.GetEncoding(1252).GetBytes(Convert.ToString(value));
                w.Write((ushort)(data == null ? 0xFFFF : data.Length));
                if (data != null)
                    w.Write(data);
                return;
            }
            if (value == null)
            {
                w.Write((byte)0);
                return;
            }
            long number = Convert.ToInt64(value);
            w.Write((byte)type.Size);
            w.Write(BitConverter.GetBytes(number), 0, type.Size);
        }

        /// <summary>An RPC call: sp_executesql with its statement, its declarations and its parameters.</summary>
        private void Rpc(BinaryReader r)
        {
            ushort nameLength = r.ReadUInt16();
            string procedure = nameLength == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2));
            if (!string.Equals(procedure, "sp_executesql", StringComparison.OrdinalIgnoreCase))
                throw new SqlError(2812, string.Format("Could not find stored procedure '{0}'.", procedure));
            r.ReadUInt16();
            List<object> values = new List<object>();
            session.Variables.Clear();
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                string name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                r.ReadByte();
                object value = ReadParameter(r);
                values.Add(value);
                if (values.Count > 2)
                    session.Variables[name] = value;
            }
            bool ok = Run((string)values[0], 0xFF);
            w.Write((byte)0x79);
            w.Write(0);
            // The return status is always 0 and no output parameter values are sent back, unlike
            // sp_executesql in SQL Server.
            Done(0xFE, (ushort)(ok ? 0 : 2), 0xE0, 0);
        }

        private static object ReadParameter(BinaryReader r)
        {
            byte type = r.ReadByte();
            switch (type)
            {
                case 0xE7:
                case 0xA7:
                case 0xAF:
                case 0xEF:
                    ushort max = r.ReadUInt16();
                    r.ReadBytes(5);
                    byte[] data;
                    if (max == 0xFFFF)
                    {
                        if (r.ReadUInt64() == ulong.MaxValue)
                            return null;
                        MemoryStream chunks = new MemoryStream();
                        for (int n = r.ReadInt32(); n > 0; n = r.ReadInt32())
                            chunks.Write(r.ReadBytes(n), 0, n);
                        data = chunks.ToArray();
                    }
                    else
                    {
                        ushort length = r.ReadUInt16();
                        if (length == 0xFFFF)
                            return null;
                        data = r.ReadBytes(length);
                    }
                    return type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(data) : Encoding.GetEncoding(1252).GetString(data);
                case 0x26:
                case 0x68:
                    r.ReadByte();
                    byte size = r.ReadByte();
                    byte[] bytes = r.ReadBytes(size);
                    Array.Resize(ref bytes, 8);
                    // Integer parameters of any size are cut down to int, so a bigint outside
                    // int's range wraps. Types other than character, INTN and BITN are refused
                    // with error 8016, where SQL Server reads them.
                    return size == 0 ? null : type == 0x68 ? (object)(bytes[0] != 0) : (object)(int)BitConverter.ToInt64(bytes, 0);
            }
            throw new SqlError(8016, string.Format("The incoming RPC request has a parameter of type 0x{0:X2}, which this server does not read.", type));
        }

        /// <summary>A transaction manager request: begin, commit or roll back.</summary>
        private void Transaction(BinaryReader r)
        {
            byte[] descriptor = BitConverter.GetBytes((long)spid);
            switch (r.ReadUInt16())
            {
                case 5:
                    session.Rollback();
                    session.Snapshot = server.Catalog.Clone();
                    EnvChange(8, descriptor, new byte[0]);
                    break;
                case 7:
                    session.Snapshot = null;
                    EnvChange(9, new byte[0], descriptor);
                    break;
                case 8:
                    session.Rollback();
                    EnvChange(10, new byte[0], descriptor);
                    break;
                default:
                    // Only begin, commit and roll back are handled. Save points and
                    // distributed-transaction requests get error 50000 here.
                    throw new SqlError(50000, "This transaction manager request is not supported by this server.");
            }
            Done(0xFD, 0, 0, 0);
        }
    }
}
