// A stand-in for SQL Server, not a database engine. It speaks as much TDS 7.4 (MS-TDS) as
// System.Data.SqlClient needs to log in and send commands, runs none of them, answers each with DONE and
// no rows (a query reads as an empty result, a scalar as nothing), and writes every batch, RPC call and
// transaction request it receives, with the database it ran in, to a journal file.
// Usage: mono SqlServerStandIn.exe PORT JOURNAL VERSION   (e.g. 14330 /tmp/journal.txt 13.0.5026)
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace SqlServerStandIn
{
    internal static class Program
    {
        internal static StreamWriter Journal;
        internal static Version ServerVersion;

        private static int Main(string[] args)
        {
            if (args.Length != 3)
            {
                Console.Error.WriteLine("usage: SqlServerStandIn.exe PORT JOURNAL VERSION");
                return 2;
            }
            ServerVersion = Version.Parse(args[2]);
            Journal = new StreamWriter(new FileStream(args[1], FileMode.Append, FileAccess.Write, FileShare.ReadWrite), new UTF8Encoding(false)) { AutoFlush = true };
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
            listener.Start();
            Console.WriteLine("SqlServerStandIn listening on 127.0.0.1," + args[0]);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
            }
        }
    }

    internal class Session
    {
        /// <summary>
        /// Every session reports this one collation. A real SQL Server reports the collation of the
        /// database it switches to.
        /// </summary>
        private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        private static readonly Regex Use = new Regex(@"^\s*use\s+(?:\[((?:[^\]]|\]\])*)\]|([^\s;]+))", RegexOptions.IgnoreCase);
        private static readonly string[] ProcNames = { null, "sp_cursor", "sp_cursoropen", "sp_cursorprepare", "sp_cursorexecute", "sp_cursorprepexec", "sp_cursorunprepare", "sp_cursorfetch", "sp_cursoroption", "sp_cursorclose", "sp_executesql", "sp_prepare", "sp_execute", "sp_prepexec", "sp_prepexecrpc", "sp_unprepare" };
        private static long lastTransaction;

        private readonly TcpClient client;
        private readonly NetworkStream stream;
        private readonly MemoryStream reply = new MemoryStream();
        private string database = "master";
        private int packetSize = 4096;
        private byte[] transaction = new byte[8];
        private byte[] msg;
        private int pos;

        public Session(TcpClient client)
        {
            this.client = client;
            stream = client.GetStream();
        }

        public void Run()
        {
            try
            {
                int type;
                while ((type = ReadMessage()) >= 0)
                {
                    switch (type)
                    {
                        case 0x12: PreLogin(); break;
                        case 0x10: Login(); break;
                        case 0x01: Batch(); break;
                        case 0x03: Rpc(); break;
                        case 0x0E: TransactionRequest(); break;
                        // Attention is answered with DONE_ATTN at once, since no command is
                        // running to cancel.
                        case 0x06: Done(0xFD, 0x20); break; // attention: DONE with DONE_ATTN
                        default: Done(0xFD, 0); break;
                    }
                    Send();
                }
            }
            catch (IOException) { }
            catch (Exception e) { Console.Error.WriteLine(e); }
            finally { client.Close(); }
        }

        // A message is one or more packets; the last has status bit 0x01 (EOM). Returns its type, -1 at end.
        private int ReadMessage()
        {
            var body = new MemoryStream();
            var header = new byte[8];
            int type;
            do
            {
                if (!ReadFully(header, 8)) return -1;
                type = header[0];
                var data = new byte[((header[2] << 8) | header[3]) - 8];
                if (!ReadFully(data, data.Length)) return -1;
                body.Write(data, 0, data.Length);
            } while ((header[1] & 0x01) == 0);
            msg = body.ToArray();
            pos = 0;
            return type;
        }

        private bool ReadFully(byte[] buffer, int count)
        {
            for (int done = 0, n; done < count; done += n)
                if ((n = stream.Read(buffer, done, count - done)) == 0) return false;
            return true;
        }

        private void Send()
        {
            var data = reply.ToArray();
            reply.SetLength(0);
            byte id = 1;
            for (int at = 0; at < data.Length || at == 0; at += packetSize - 8)
            {
                int len = Math.Min(packetSize - 8, data.Length - at);
                bool last = at + len >= data.Length;
                var packet = new byte[len + 8];
                packet[0] = 0x04; packet[1] = (byte)(last ? 1 : 0);
                packet[2] = (byte)((len + 8) >> 8); packet[3] = (byte)(len + 8);
                packet[6] = id++;
                Buffer.BlockCopy(data, at, packet, 8, len);
                stream.Write(packet, 0, packet.Length);
                if (last) break;
            }
        }

        private void PreLogin()
        {
            var v = Program.ServerVersion;
            // Options VERSION, ENCRYPTION (ENCRYPT_NOT_SUP), INSTOPT, MARS (off), then 0xFF; their data follows.
            Put(0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF);
            // Encryption is always refused, so the client sends its login unencrypted. A real SQL
            // Server normally offers at least to encrypt the login.
            Put((byte)v.Major, (byte)v.Minor, (byte)(v.Build >> 8), (byte)v.Build, 0, 0, 0x02, 0, 0);
        }

        /// <summary>
        /// No login name or password is checked, so any credentials succeed. A real server answers
        /// a bad login with an error and no LOGINACK.
        /// </summary>
        private void Login()
        {
            packetSize = BitConverter.ToInt32(msg, 8);
            string name = Text(BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70));
            // An empty database name falls back to master. A real server uses the login's default
            // database instead.
            EnvChange(1, name.Length > 0 ? name : "master");
            EnvChangeBytes(7, Collation, new byte[0]);
            var v = Program.ServerVersion;
            var ack = new MemoryStream();
            ack.Write(new byte[] { 0x01, 0x74, 0x00, 0x00, 0x04 }, 0, 5); // interface SQL, TDS 7.4
            var prog = Encoding.Unicode.GetBytes("SqlServerStandIn");
            ack.WriteByte((byte)(prog.Length / 2));
            ack.Write(prog, 0, prog.Length);
            ack.Write(new byte[] { (byte)v.Major, (byte)v.Minor, (byte)(v.Build >> 8), (byte)v.Build }, 0, 4);
            Token(0xAD, ack.ToArray());
            EnvChange(4, packetSize.ToString(), "4096");
            Done(0xFD, 0);
        }

        private void Batch()
        {
            SkipHeaders();
            string sql = Encoding.Unicode.GetString(msg, pos, msg.Length - pos);
            Record("batch", sql);
            var use = Use.Match(sql);
            // Only a USE at the very start of a batch changes the current database, and any name
            // is accepted. A real server follows a USE anywhere in the batch and raises an error
            // for a database that does not exist.
            if (use.Success) EnvChange(1, use.Groups[1].Success ? use.Groups[1].Value.Replace("]]", "]") : use.Groups[2].Value);
            Done(0xFD, 0);
        }

        private void Rpc()
        {
            SkipHeaders();
            while (pos < msg.Length)
            {
                int nameLength = U16();
                string proc = nameLength == 0xFFFF ? ProcNames[U16()] : Text(pos, nameLength, true);
                U16(); // option flags
                var call = new StringBuilder();
                while (pos < msg.Length && msg[pos] != 0xFF && msg[pos] != 0xFE && msg[pos] != 0x80)
                {
                    string param = Text(pos + 1, msg[pos], true);
                    pos++; // status flags
                    call.AppendLine((param.Length > 0 ? param + " = " : "") + Value());
                }
                Record("rpc " + proc, call.ToString().TrimEnd());
                pos++; // batch separator
                Done(0xFE, pos < msg.Length ? 0x01 : 0); // DONEPROC, DONE_MORE until the last call
            }
        }

        private void TransactionRequest()
        {
            SkipHeaders();
            int request = U16();
            if (request == 5) // TM_BEGIN_XACT: isolation level, name
            {
                pos++;
                Record("transaction", ("begin transaction " + XactName()).TrimEnd());
                transaction = BitConverter.GetBytes(Interlocked.Increment(ref lastTransaction));
                EnvChangeBytes(8, transaction, new byte[0]);
            }
            else if (request == 7 || request == 8) // TM_COMMIT_XACT, TM_ROLLBACK_XACT: name, flags
            {
                string name = XactName();
                Record("transaction", ((request == 7 ? "commit" : "rollback") + " transaction " + name).TrimEnd());
                if (request == 7 || name.Length == 0) EnvChangeBytes((byte)(request == 7 ? 9 : 10), new byte[0], transaction);
            }
            else if (request == 9) // TM_SAVE_XACT: name
            {
                Record("transaction", "save transaction " + XactName());
            }
            Done(0xFD, 0);
        }

        // One parameter value of an RPC call (TYPE_INFO then the value), as text for the journal.
        private string Value()
        {
            byte type = msg[pos++];
            int length;
            switch (type)
            {
                case 0x1F: return "NULL";
                case 0x30: case 0x32: length = 1; break;
                case 0x34: length = 2; break;
                case 0x38: case 0x3A: case 0x3B: case 0x7A: length = 4; break;
                case 0x7F: case 0x3C: case 0x3D: case 0x3E: length = 8; break;
                case 0x28: length = msg[pos++]; break;
                case 0x29: case 0x2A: case 0x2B: pos++; length = msg[pos++]; break;
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: pos++; length = msg[pos++]; break;
                case 0x6A: case 0x6C: pos += 3; length = msg[pos++]; break;
                case 0xA5: case 0xA7: case 0xAD: case 0xAF: case 0xE7: case 0xEF:
                    int max = U16();
                    if (type != 0xA5 && type != 0xAD) pos += 5; // collation
                    if (max == 0xFFFF) return Show(type, Plp());
                    length = U16();
                    if (length == 0xFFFF) return "NULL";
                    break;
                case 0xF1:
                    if (msg[pos++] == 1) { pos += msg[pos] * 2 + 1; pos += msg[pos] * 2 + 1; pos += U16() * 2; }
                    return Show(type, Plp());
                case 0x22: case 0x23: case 0x63: case 0x62:
                    pos += 4;
                    if (type == 0x23 || type == 0x63) pos += 5;
                    length = BitConverter.ToInt32(msg, pos);
                    pos += 4;
                    if (length == -1) return "NULL";
                    break;
                // A type not listed here throws, and Run's catch then closes the connection. A
                // real server accepts every TDS type.
                default: throw new NotSupportedException("TDS type 0x" + type.ToString("X2"));
            }
            if (length == 0 && type != 0xA5 && type != 0xA7 && type != 0xAD && type != 0xAF && type != 0xE7 && type != 0xEF) return "NULL";
            var data = new byte[length];
            Buffer.BlockCopy(msg, pos, data, 0, length);
            pos += length;
            return Show(type, data);
        }

        private static string Show(byte type, byte[] data)
        {
            if (data == null) return "NULL";
            switch (type)
            {
                case 0xE7: case 0xEF: case 0x63: case 0xF1: return "N'" + Encoding.Unicode.GetString(data) + "'";
                case 0xA7: case 0xAF: case 0x23: return "'" + Encoding.GetEncoding(1252).GetString(data) + "'";
                case 0x26: case 0x30: case 0x34: case 0x38: case 0x7F: case 0x32: case 0x68:
                    long n = 0;
                    for (int i = data.Length - 1; i >= 0; i--) n = (n << 8) | data[i];
                    return (data.Length == 1 ? n : data.Length == 2 ? (short)n : data.Length == 4 ? (int)n : n).ToString();
                case 0x6D: case 0x3B: case 0x3E:
                    return (data.Length == 4 ? BitConverter.ToSingle(data, 0) : BitConverter.ToDouble(data, 0)).ToString(System.Globalization.CultureInfo.InvariantCulture);
                default: return "0x" + BitConverter.ToString(data).Replace("-", "");
            }
        }

        // A PLP value: total length (all ones for NULL), then chunks each with its length, ending with 0.
        private byte[] Plp()
        {
            if (BitConverter.ToInt64(msg, pos) == -1) { pos += 8; return null; }
            pos += 8;
            var data = new MemoryStream();
            for (int chunk; (chunk = BitConverter.ToInt32(msg, pos)) != 0; pos += chunk)
            {
                pos += 4;
                data.Write(msg, pos, chunk);
            }
            pos += 4;
            return data.ToArray();
        }

        private void SkipHeaders()
        {
            pos = BitConverter.ToInt32(msg, 0); // ALL_HEADERS total length
        }

        // A transaction name as SqlClient sends it: its length in bytes, then UTF-16.
        private string XactName()
        {
            return Text(pos + 1, msg[pos] / 2, true);
        }

        private int U16()
        {
            pos += 2;
            return BitConverter.ToUInt16(msg, pos - 2);
        }

        private string Text(int at, int chars, bool advance = false)
        {
            if (advance) pos = at + chars * 2;
            return Encoding.Unicode.GetString(msg, at, chars * 2);
        }

        private void Record(string kind, string text)
        {
            lock (Program.Journal)
                Program.Journal.Write("-- " + database + ": " + kind + Environment.NewLine + text + Environment.NewLine);
        }

        private void EnvChange(byte type, string value, string old = null)
        {
            if (type == 1) { old = database; database = value; }
            var body = new MemoryStream();
            body.WriteByte(type);
            foreach (var s in new[] { value, old ?? "" })
            {
                var b = Encoding.Unicode.GetBytes(s);
                body.WriteByte((byte)s.Length);
                body.Write(b, 0, b.Length);
            }
            Token(0xE3, body.ToArray());
        }

        private void EnvChangeBytes(byte type, byte[] value, byte[] old)
        {
            var body = new MemoryStream();
            body.WriteByte(type);
            body.WriteByte((byte)value.Length);
            body.Write(value, 0, value.Length);
            body.WriteByte((byte)old.Length);
            body.Write(old, 0, old.Length);
            Token(0xE3, body.ToArray());
        }

        private void Token(byte token, byte[] body)
        {
            reply.WriteByte(token);
            reply.Write(BitConverter.GetBytes((ushort)body.Length), 0, 2);
            reply.Write(body, 0, body.Length);
        }

        // DONE (0xFD) or DONEPROC (0xFE): status, current command, row count (none).
        private void Done(byte token, int status)
        {
            reply.WriteByte(token);
            reply.Write(BitConverter.GetBytes((ushort)status), 0, 2);
            reply.Write(new byte[10], 0, 10);
        }

        private void Put(params byte[] bytes)
        {
            reply.Write(bytes, 0, bytes.Length);
        }
    }
}
