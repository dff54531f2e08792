// Stand-in for Microsoft SQL Server and its SQL Server Browser, which can't be had on this
// machine. It speaks TDS on 127.0.0.1 as far as Mono's System.Data.SqlClient needs (pre-login
// without encryption, Login7 with a SQL login or the integrated-security token, SQL batches, RPC
// sp_executesql, result sets, row counts, errors with SQL Server's numbers) and answers the
// browser's instance requests on UDP 1434. Each database is one SQLite file (Engine.cs).
//
//   mono SqlServerStandIn.exe [--port 1433] [--data DIR] [--root DIR] [--instance SQLEXPRESS]...
//                             [--browser-port 1434 (0: no browser)]
//
// --root is the folder that Windows paths in BACKUP and RESTORE are taken relative to, as Mono
// with MONO_IOMAP=all takes them relative to the client's current folder ("c:\x" is
// ROOT/c:/x). With --instance the browser answers for that name.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    static class Program
    {
        static void Main(string[] args)
        {
            int port = 1433, browserPort = 1434;
            string data = "data", root = ".";
            List<string> instances = new List<string>();
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--port") port = int.Parse(args[i + 1]);
                else if (args[i] == "--data") data = args[i + 1];
                else if (args[i] == "--root") root = args[i + 1];
                else if (args[i] == "--instance") instances.Add(args[i + 1]);
                else if (args[i] == "--browser-port") browserPort = int.Parse(args[i + 1]);
            }
            Engine.DataDir = Path.GetFullPath(data);
            Engine.Root = Path.GetFullPath(root);
            Directory.CreateDirectory(Engine.DataDir);
            foreach (string db in new[] { "master", "msdb" })
                if (Engine.DatabaseFile(db) == null) Engine.CreateDatabase(db);
            foreach (string instance in instances)
                Directory.CreateDirectory(Engine.MapPath(@"c:\Program Files\Microsoft SQL Server\MSSQL10." + instance + @"\MSSQL\backup"));

            TcpListener listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            if (instances.Count > 0 && browserPort > 0)
                new Thread(() => Browser(browserPort, port, instances)) { IsBackground = true }.Start();
            Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + port + ", data in " + Engine.DataDir);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
            }
        }

        /// <summary>SQL Server Browser: answers CLNT_UCAST_INST (4) for the served instances, and the
        /// list requests (2, 3) with all of them.</summary>
        static void Browser(int browserPort, int port, List<string> instances)
        {
            // The browser binds only the loopback address, unlike SQL Server Browser, which
            // answers on the machine's network interfaces.
            UdpClient udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, browserPort));
            while (true)
            {
                IPEndPoint from = null;
                byte[] request = udp.Receive(ref from);
                string asked = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd('\0');
                string text = "";
                foreach (string instance in instances)
                    if (request[0] == 2 || request[0] == 3 || (request[0] == 4 && asked.Equals(instance, StringComparison.OrdinalIgnoreCase)))
                        text += "ServerName;" + Environment.MachineName + ";InstanceName;" + instance + ";IsClustered;No;Version;" + Session.Version + ";tcp;" + port + ";;";
                if (text == "") continue;
                byte[] body = Encoding.ASCII.GetBytes(text);
                byte[] reply = new byte[3 + body.Length];
                reply[0] = 5;
                reply[1] = (byte)body.Length;
                reply[2] = (byte)(body.Length >> 8);
                body.CopyTo(reply, 3);
                udp.Send(reply, reply.Length, from);
            }
        }
    }

    /// <summary>One client connection: reads TDS messages and answers them.</summary>
    class Session
    {
        public const string Version = "10.50.1600.1";
        readonly TcpClient client;
        readonly Stream stream;
        readonly Engine engine = new Engine();
        int packetSize = 4096;
        string loginDatabase = "master";
        MemoryStream output = new MemoryStream();
        long lastDoneStatus = -1;

        public Session(TcpClient client)
        {
            this.client = client;
            stream = client.GetStream();
        }

        public void Run()
        {
            try
            {
                byte type, status;
                byte[] message;
                while ((message = ReadMessage(out type, out status)) != null)
                {
                    // On a reset this stub only switches back to the login database, while SQL
                    // Server also clears the session's settings, temporary objects and open
                    // transactions.
                    if ((status & 0x08) != 0) engine.Use(loginDatabase);   // RESETCONNECTION
                    if (type == 0x12) PreLogin();
                    else if (type == 0x10) Login(message);
                    else if (type == 0x01) Batch(Encoding.Unicode.GetString(message, I32(message, 0), message.Length - I32(message, 0)), null);
                    else if (type == 0x03) Rpc(message);
                    else if (type == 0x06) Done(0xFD, 0x20, 0, 0);
                    else Error(new SqlError(8009, 16, "The request type " + type + " is not supported."), 0xFD);
                    Flush();
                }
            }
            catch (IOException) { }
            catch (Exception ex) { Console.Error.WriteLine(ex); }
            finally
            {
                engine.Dispose();
                client.Close();
            }
        }

        byte[] ReadMessage(out byte type, out byte status)
        {
            MemoryStream message = new MemoryStream();
            byte[] header = new byte[8];
            type = status = 0;
            do
            {
                if (!ReadFull(header, 8)) return null;
                type = header[0];
                status |= header[1];
                byte[] body = new byte[(header[2] << 8 | header[3]) - 8];
                if (!ReadFull(body, body.Length)) return null;
                message.Write(body, 0, body.Length);
            } while ((header[1] & 1) == 0);
            return message.ToArray();
        }

        bool ReadFull(byte[] buffer, int count)
        {
            for (int got = 0, n; got < count; got += n)
                if ((n = stream.Read(buffer, got, count - got)) <= 0) return false;
            return true;
        }

        /// <summary>Sends the buffered tokens as packets of the agreed size, the last marked EOM.</summary>
        void Flush()
        {
            byte[] all = output.ToArray();
            if (lastDoneStatus >= 0) all[lastDoneStatus] &= 0xFE;   // the last DONE ends the reply
            int offset = 0, packetId = 1;
            do
            {
                int size = Math.Min(packetSize - 8, all.Length - offset);
                byte[] packet = new byte[size + 8];
                packet[0] = 4;
                packet[1] = (byte)(offset + size == all.Length ? 1 : 0);
                packet[2] = (byte)((size + 8) >> 8);
                packet[3] = (byte)(size + 8);
                // Bytes 4 and 5 of the header carry the SPID, so every reply here names session
                // 51, whereas SQL Server gives each connection its own number.
                packet[5] = 51;
                packet[6] = (byte)packetId++;
                Array.Copy(all, offset, packet, 8, size);
                stream.Write(packet, 0, packet.Length);
                offset += size;
            } while (offset < all.Length);
            output = new MemoryStream();
            lastDoneStatus = -1;
        }

        void PreLogin()
        {
            // VERSION, ENCRYPTION (2: not supported), INSTOPT (0: instance matches), THREADID, MARS (0)
            byte[][] options = { new byte[] { 10, 50, 0x06, 0x40, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
            int offset = options.Length * 5 + 1;
            for (int i = 0; i < options.Length; i++)
            {
                output.WriteByte((byte)i);
                U16BE(offset);
                U16BE(options[i].Length);
                offset += options[i].Length;
            }
            output.WriteByte(0xFF);
            foreach (byte[] option in options) output.Write(option, 0, option.Length);
        }

        void Login(byte[] m)
        {
            // The password is never read, so any login name is accepted once the database opens;
            // SQL Server checks the credentials and fails a wrong one with error 18456.
            string database = LoginString(m, 68), user = LoginString(m, 40);
            // With integrated security flagged, no SSPI exchange follows as it would with SQL
            // Server; here the flag only blanks the user name in the login failure message.
            bool integrated = (m[25] & 0x80) != 0;
            packetSize = Math.Max(512, Math.Min(32767, I32(m, 8)));
            if (database == "") database = "master";
            if (!engine.Use(database))
            {
                Error(new SqlError(4060, 11, "Cannot open database \"" + database + "\" requested by the login. The login failed."), -1);
                Error(new SqlError(18456, 14, "Login failed for user '" + (integrated ? "" : user) + "'."), 0xFD);
                return;
            }
            loginDatabase = database;
            EnvChange(1, engine.Database, "master");
            output.WriteByte(0xE3);   // collation SQL_Latin1_General_CP1_CI_AS
            U16(8);
            output.Write(new byte[] { 7, 5, 0x09, 0x04, 0xD0, 0x00, 0x34, 0 }, 0, 8);
            EnvChange(4, packetSize.ToString(), "4096");
            MemoryStream ack = new MemoryStream();
            ack.WriteByte(1);
            ack.Write(new[] { m[7], m[6], m[5], m[4] }, 0, 4);   // the client's TDS version
            BVarChar(ack, "Microsoft SQL Server");
            ack.Write(new byte[] { 10, 50, 0x06, 0x40 }, 0, 4);
            output.WriteByte(0xAD);
            U16((int)ack.Length);
            ack.WriteTo(output);
            Done(0xFD, 0, 0, 0);
        }

        static string LoginString(byte[] m, int at)
        {
            return Encoding.Unicode.GetString(m, m[at] | m[at + 1] << 8, (m[at + 2] | m[at + 3] << 8) * 2);
        }

        /// <summary>RPC: sp_executesql (procedure id 10) with its statement and typed parameters.</summary>
        void Rpc(byte[] m)
        {
            int pos = I32(m, 0);
            string name;
            int nameLength = m[pos] | m[pos + 1] << 8;
            if (nameLength == 0xFFFF)
            {
                name = (m[pos + 2] | m[pos + 3] << 8) == 10 ? "sp_executesql" : "#" + (m[pos + 2] | m[pos + 3] << 8);
                pos += 4;
            }
            else
            {
                name = Encoding.Unicode.GetString(m, pos + 2, nameLength * 2);
                pos += 2 + nameLength * 2;
            }
            pos += 2;
            List<KeyValuePair<string, object>> parameters = new List<KeyValuePair<string, object>>();
            while (pos < m.Length)
            {
                string parameterName = Encoding.Unicode.GetString(m, pos + 1, m[pos] * 2);
                pos += 1 + m[pos] * 2 + 1;
                parameters.Add(new KeyValuePair<string, object>(parameterName, TypedValue.Read(m, ref pos)));
            }
            // Only sp_executesql runs here, whether named or given by id; any other procedure gets
            // error 2812, though SQL Server would run it if it exists.
            if (!name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || parameters.Count < 1)
            {
                Error(new SqlError(2812, 16, "Could not find stored procedure '" + name + "'."), 0xFE);
                return;
            }
            // The second parameter, the declaration list, is skipped, so each value keeps the TDS
            // type it arrived with instead of being checked against the declarations as SQL Server
            // does.
            Batch((string)parameters[0].Value, parameters.GetRange(Math.Min(2, parameters.Count), parameters.Count - Math.Min(2, parameters.Count)));
        }

        /// <summary>Runs the statements, each answered by its result set or count and a DONE
        /// (DONEINPROC within an RPC). The first error ends the batch.</summary>
        void Batch(string sql, List<KeyValuePair<string, object>> parameters)
        {
            byte done = parameters == null ? (byte)0xFD : (byte)0xFF;
            try
            {
                foreach (string statement in Engine.Split(sql))
                {
                    string database = engine.Database;
                    Result result = engine.Execute(statement, parameters);
                    if (engine.Database != database) EnvChange(1, engine.Database, database);
                    if (result.Columns != null) WriteResult(result);
                    Done(done, (byte)(1 | (result.CurCmd != 0 ? 0x10 : 0)), result.CurCmd, result.Count);
                }
                if (done == 0xFD && lastDoneStatus < 0) Done(0xFD, 0, 0, 0);
            }
            catch (SqlError error)
            {
                // The first error ends the whole batch in this stub, while SQL Server goes on to
                // the next statement after many statement-level errors.
                Error(error, done);
            }
            if (done == 0xFF)
            {
                output.WriteByte(0x79);
                output.Write(new byte[4], 0, 4);
                Done(0xFE, 0, 0xE0, 0);
            }
        }

        void WriteResult(Result r)
        {
            output.WriteByte(0x81);
            U16(r.Columns.Count);
            foreach (Column c in r.Columns)
            {
                output.Write(new byte[4], 0, 4);
                U16((c.Nullable ? 1 : 0) | (c.Identity ? 0x10 : c.Table != null ? 0x08 : 0));   // updatable "unknown" for table columns
                TypedValue.WriteType(output, c);
                BVarChar(output, c.Name);
            }
            if (r.Browse)
            {
                MemoryStream tables = new MemoryStream();
                tables.WriteByte(1);   // one part: the table's name
                U16(tables, r.TableName.Length);
                byte[] name = Encoding.Unicode.GetBytes(r.TableName);
                tables.Write(name, 0, name.Length);
                output.WriteByte(0xA4);
                U16((int)tables.Length);
                tables.WriteTo(output);
                output.WriteByte(0xA5);
                U16(r.Columns.Count * 3);
                for (int i = 0; i < r.Columns.Count; i++)
                {
                    Column c = r.Columns[i];
                    output.WriteByte((byte)(i + 1));
                    output.WriteByte((byte)(c.Table != null ? 1 : 0));
                    output.WriteByte((byte)((c.Key ? 0x08 : 0) | (c.Table == null ? 0x04 : 0)));
                }
            }
            foreach (object[] row in r.Rows)
            {
                output.WriteByte(0xD1);
                for (int i = 0; i < row.Length; i++) TypedValue.WriteValue(output, r.Columns[i], row[i]);
            }
        }

        void Error(SqlError e, int doneToken)
        {
            MemoryStream body = new MemoryStream();
            body.Write(BitConverter.GetBytes(e.Number), 0, 4);
            body.WriteByte(1);
            body.WriteByte(e.Class);
            U16(body, e.Message.Length);
            byte[] text = Encoding.Unicode.GetBytes(e.Message);
            body.Write(text, 0, text.Length);
            BVarChar(body, Environment.MachineName);
            // The procedure name is always empty and the line number always 1, where SQL Server
            // reports the procedure and the line the error came from.
            BVarChar(body, "");
            body.Write(BitConverter.GetBytes(1), 0, 4);
            output.WriteByte(0xAA);
            U16((int)body.Length);
            body.WriteTo(output);
            if (doneToken > 0) Done((byte)doneToken, 0x02, 0, 0);
        }

        void Done(byte token, byte status, int curCmd, long count)
        {
            output.WriteByte(token);
            if (token != 0xFF) lastDoneStatus = output.Position;
            output.WriteByte(status);
            output.WriteByte(0);
            U16(curCmd);
            output.Write(BitConverter.GetBytes(count), 0, 8);
        }

        void EnvChange(byte type, string newValue, string oldValue)
        {
            MemoryStream body = new MemoryStream();
            body.WriteByte(type);
            BVarChar(body, newValue);
            BVarChar(body, oldValue);
            output.WriteByte(0xE3);
            U16((int)body.Length);
            body.WriteTo(output);
        }

        static void BVarChar(Stream s, string text)
        {
            s.WriteByte((byte)text.Length);
            byte[] bytes = Encoding.Unicode.GetBytes(text);
            s.Write(bytes, 0, bytes.Length);
        }

        void U16(int value) { U16(output, value); }
        static void U16(Stream s, int value) { s.WriteByte((byte)value); s.WriteByte((byte)(value >> 8)); }
        void U16BE(int value) { output.WriteByte((byte)(value >> 8)); output.WriteByte((byte)value); }
        static int I32(byte[] m, int at) { return BitConverter.ToInt32(m, at); }
    }

    /// <summary>An error with SQL Server's number and severity, sent as an ERROR token.</summary>
    class SqlError : Exception
    {
        public readonly int Number;
        public readonly byte Class;
        public SqlError(int number, byte severity, string message) : base(message)
        {
            Number = number;
            Class = severity;
        }
    }
}
