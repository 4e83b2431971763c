// A stand-in for SQL Server, which can't be had here: it speaks TDS 7.4 on 127.0.0.1 to the
// project's SqlClient code and hands the SQL to SQLite, one SQLite file a database in the data
// folder. It knows only the T-SQL that the project sends. No encryption; the one login is sa, with
// the password in the environment variable MSSQL_SA_PASSWORD.
// Usage: SqlServer <port> <data folder> [script.sql ...]; the scripts run at start.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Data.Sqlite;

class SqlError : Exception
{
    public int Number;
    public SqlError(int number, string message) : base(message) { Number = number; }
}

class Session
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    public static string DataDir;
    static readonly string SaPassword = Environment.GetEnvironmentVariable("MSSQL_SA_PASSWORD");
    Stream stream;
    int packetSize = 4096;
    string db = "master", loginDb = "master";
    public string Error;
    readonly MemoryStream buffer = new MemoryStream();
    BinaryWriter w;
    byte done = 0xFD;

    public Session(Stream s) { stream = s; w = new BinaryWriter(buffer); }

    static void Main(string[] args)
    {
        DataDir = args[1];
        Directory.CreateDirectory(DataDir);
        if (!Exists("master")) File.WriteAllBytes(Path("master"), new byte[0]);
        foreach (string script in args.Skip(2))
        {
            var s = new Session(null);
            s.Run(File.ReadAllText(script), new Dictionary<string, object>());
            if (s.Error != null) { Console.Error.WriteLine(script + ": " + s.Error); Environment.Exit(1); }
        }
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," + args[0]);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => { try { new Session(client.GetStream()).Serve(); } catch (Exception) { } client.Close(); }).Start();
        }
    }

    static string Path(string name) => System.IO.Path.Combine(DataDir, name + ".db");
    static bool Exists(string name) => File.Exists(Path(name));
    static string[] Databases() => Directory.GetFiles(DataDir, "*.db").Select(System.IO.Path.GetFileNameWithoutExtension).OrderBy(n => n).ToArray();

    // Messages: packets of an 8-byte header, the last one flagged end-of-message (status bit 0).
    byte[] ReadMessage(out byte type, out byte status)
    {
        var data = new MemoryStream();
        byte[] header = new byte[8];
        type = status = 0;
        bool first = true;
        while (true)
        {
            if (!ReadFully(header)) return null;
            if (first) { type = header[0]; status = header[1]; first = false; }
            byte[] body = new byte[(header[2] << 8 | header[3]) - 8];
            if (!ReadFully(body)) return null;
            data.Write(body);
            if ((header[1] & 1) != 0) return data.ToArray();
        }
    }

    bool ReadFully(byte[] b)
    {
        for (int n = 0, r; n < b.Length; n += r)
            if ((r = stream.Read(b, n, b.Length - n)) == 0) return false;
        return true;
    }

    void Flush()
    {
        byte[] all = buffer.ToArray();
        buffer.SetLength(0);
        int id = 1, size = packetSize - 8;
        for (int off = 0; off < all.Length || off == 0; off += size)
        {
            int len = Math.Min(size, all.Length - off);
            bool last = off + len >= all.Length;
            stream.Write(new byte[] { 4, (byte)(last ? 1 : 0), (byte)((len + 8) >> 8), (byte)(len + 8), 0, 0, (byte)id++, 0 });
            stream.Write(all, off, len);
            if (last) break;
        }
    }

    void Serve()
    {
        while (true)
        {
            byte[] d = ReadMessage(out byte type, out byte status);
            if (d == null) return;
            // Only the database is put back on a reset in this stub, whereas SQL Server's
            // connection reset also clears other session state such as SET options and temporary
            // tables.
            if ((status & 0x18) != 0) db = loginDb; // a pooled connection reset
            switch (type)
            {
                case 0x12: // PRELOGIN: version, and encryption not supported
                    w.Write(new byte[] { 0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 0xFF, 12, 0, 0x07, 0xD0, 0, 0, 2 });
                    break;
                case 0x10:
                    if (!Login(d)) { Flush(); return; }
                    break;
                case 0x01: // SQL batch, after its ALL_HEADERS
                    int skip = BitConverter.ToInt32(d, 0);
                    done = 0xFD;
                    Run(Encoding.Unicode.GetString(d, skip, d.Length - skip), new Dictionary<string, object>());
                    break;
                case 0x03:
                    Rpc(d);
                    break;
                case 0x06: // attention
                    // Nothing is cancelled in this stub: each batch has already run to its end
                    // before the next message is read, whereas SQL Server stops the running
                    // request on attention.
                    Done(0xFD, 0x20, 0);
                    break;
            }
            Flush();
        }
    }

    static string Text(byte[] d, int at) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2);

    // LOGIN7 sends the password with each byte's nibbles swapped and then XORed with 0xA5.
    static string Password(byte[] d)
    {
        byte[] b = new byte[BitConverter.ToUInt16(d, 46) * 2];
        Array.Copy(d, BitConverter.ToUInt16(d, 44), b, 0, b.Length);
        for (int i = 0; i < b.Length; i++) { int x = b[i] ^ 0xA5; b[i] = (byte)((x << 4) | (x >> 4)); }
        return Encoding.Unicode.GetString(b);
    }

    bool Login(byte[] d)
    {
        packetSize = BitConverter.ToInt32(d, 8);
        if (Text(d, 40) != "sa" || Password(d) != SaPassword)
        {
            ErrorToken(18456, 14, "Login failed for user '" + Text(d, 40) + "'.");
            Done(0xFD, 2, 0);
            return false;
        }
        string name = Text(d, 68);
        if (name == "") name = "master";
        if (!Exists(name))
        {
            ErrorToken(4060, 11, "Cannot open database \"" + name + "\" requested by the login. The login failed.");
            Done(0xFD, 2, 0);
            return false;
        }
        db = loginDb = name;
        EnvChange(1, name, "master");
        Token(0xE3, t => { t.Write((byte)7); t.Write((byte)5); t.Write(Collation); t.Write((byte)0); });
        EnvChange(4, packetSize.ToString(), packetSize.ToString());
        Token(0xAD, t => { t.Write((byte)1); t.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(t, "SQL Server stand-in"); t.Write(new byte[] { 12, 0, 7, 0xD0 }); });
        Done(0xFD, 0, 0);
        return true;
    }

    // RPC: sp_executesql with the statement, its parameter declarations and the parameters.
    void Rpc(byte[] d)
    {
        int p = BitConverter.ToInt32(d, 0);
        int nameLength = BitConverter.ToUInt16(d, p);
        p += 2 + (nameLength == 0xFFFF ? 2 : nameLength * 2) + 2;
        var values = new List<KeyValuePair<string, object>>();
        while (p < d.Length)
        {
            string name = Encoding.Unicode.GetString(d, p + 1, d[p] * 2);
            p += 1 + d[p] * 2 + 1;
            values.Add(new KeyValuePair<string, object>(name, ReadValue(d, ref p)));
        }
        done = 0xFF;
        // The procedure name is skipped, so every RPC runs as sp_executesql would: the first
        // parameter is the statement, the second (the declarations) is dropped and the rest are
        // bound by name; SQL Server runs whichever procedure is named.
        Run((string)values[0].Value, values.Skip(2).ToDictionary(v => v.Key, v => v.Value));
        Done(0xFE, (ushort)(Error != null ? 2 : 0), 0);
    }

    static object ReadValue(byte[] d, ref int p)
    {
        byte type = d[p++];
        if (type == 0xE7) // nvarchar, nvarchar(max) in chunks
        {
            bool plp = BitConverter.ToUInt16(d, p) == 0xFFFF;
            p += 7;
            if (!plp)
            {
                int length = BitConverter.ToUInt16(d, p);
                p += 2;
                if (length == 0xFFFF) return null;
                p += length;
                return Encoding.Unicode.GetString(d, p - length, length);
            }
            if (BitConverter.ToUInt64(d, p) == ulong.MaxValue) { p += 8; return null; }
            var chunks = new MemoryStream();
            for (p += 8; ; )
            {
                int chunk = BitConverter.ToInt32(d, p);
                p += 4;
                if (chunk == 0) return Encoding.Unicode.GetString(chunks.ToArray());
                chunks.Write(d, p, chunk);
                p += chunk;
            }
        }
        p++; // the fixed types' maximum length
        int scale = 0;
        if (type == 0x6C) { scale = d[p + 1]; p += 2; }
        int len = d[p++];
        p += len;
        if (len == 0) return null;
        int at = p - len;
        switch (type)
        {
            case 0x26: return len == 4 ? BitConverter.ToInt32(d, at) : BitConverter.ToInt64(d, at);
            case 0x6F: // datetime: days since 1900 and 1/300 seconds
                // A datetime parameter is handed to SQLite as text in this format, not as a date
                // value as SQL Server keeps it.
                return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, at)).AddMilliseconds(BitConverter.ToUInt32(d, at + 4) * 10 / 3.0).ToString("yyyy-MM-dd HH:mm:ss.fff");
            case 0x6C: // decimal: sign and magnitude
                var magnitude = new BigInteger(new ReadOnlySpan<byte>(d, at + 1, len - 1), true);
                // Decimal parameters become doubles in this stub and can lose digits that SQL
                // Server keeps exact.
                return (double)magnitude / Math.Pow(10, scale) * (d[at] == 1 ? 1 : -1);
        }
        // Other parameter types are refused in this stub, though SQL Server accepts them.
        throw new SqlError(8016, "Unsupported parameter type 0x" + type.ToString("X2") + ".");
    }

    // A batch: GO-separated blocks of statements, or IF EXISTS(...) ... ELSE BEGIN ... END.
    public void Run(string sql, Dictionary<string, object> values)
    {
        Error = null;
        try
        {
            sql = Regex.Replace(sql, @"^\s*--.*$", "", RegexOptions.Multiline);
            foreach (string block in Regex.Split(sql, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                RunBlock(block, values);
        }
        catch (Exception e) when (e is SqlError || e is SqliteException)
        {
            Error = e.Message;
            // Every SQLite error is reported as number 50000 with severity 16, not with the
            // specific error number SQL Server would raise.
            ErrorToken(e is SqlError s ? s.Number : 50000, 16, e.Message);
            Done(done, 3, 0);
        }
        if (done == 0xFD) Done(0xFD, (ushort)(Error != null ? 2 : 0), 0);
    }

    void RunBlock(string block, Dictionary<string, object> values)
    {
        Match m = Regex.Match(block, @"^\s*IF\s+EXISTS\s*\(", RegexOptions.IgnoreCase);
        if (m.Success)
        {
            int end = m.Length, depth = 1;
            for (; depth > 0; end++) depth += block[end] == '(' ? 1 : block[end] == ')' ? -1 : 0;
            string condition = block.Substring(m.Length, end - 1 - m.Length);
            string[] branches = Regex.Split(block.Substring(end), @"\bELSE\b", RegexOptions.IgnoreCase);
            bool exists;
            using (var connection = Open())
            using (var command = Command(connection, "SELECT EXISTS(" + condition + ")", values))
                exists = (long)command.ExecuteScalar() != 0;
            string branch = exists ? branches[0] : branches.Length > 1 ? branches[1] : "";
            RunBlock(Regex.Replace(branch, @"^\s*BEGIN\b([\s\S]*)\bEND\s*$", "$1", RegexOptions.IgnoreCase), values);
            return;
        }
        foreach (string statement in Statements(block))
            Execute(statement, values);
    }

    // Statements end at ';' or where a line starts with a statement's keyword, outside quotes and parentheses.
    static IEnumerable<string> Statements(string block)
    {
        int start = 0, depth = 0;
        bool quoted = false;
        for (int i = 0; i <= block.Length; i++)
        {
            char c = i < block.Length ? block[i] : ';';
            if (c == '\'') quoted = !quoted;
            if (quoted) continue;
            depth += c == '(' ? 1 : c == ')' ? -1 : 0;
            bool cut = depth == 0 && (c == ';' || c == '\n' && Regex.IsMatch(block.Substring(i), @"^\s*(SELECT|INSERT|UPDATE|DELETE|CREATE|DROP|USE)\b", RegexOptions.IgnoreCase));
            if (!cut) continue;
            if (block.Substring(start, i - start).Trim() != "") yield return block.Substring(start, i - start).Trim();
            start = i + 1;
        }
    }

    void Execute(string statement, Dictionary<string, object> values)
    {
        Match m = Regex.Match(statement, @"^(CREATE\s+DATABASE|USE)\s+\[?(\w+)\]?$", RegexOptions.IgnoreCase);
        if (m.Success)
        {
            string name = m.Groups[2].Value;
            if (m.Groups[1].Value.ToUpper() == "USE")
            {
                if (!Exists(name)) throw new SqlError(911, "Database '" + name + "' does not exist.");
                EnvChange(1, name, db);
                db = name;
            }
            else
            {
                if (Exists(name)) throw new SqlError(1801, "Database '" + name + "' already exists.");
                File.WriteAllBytes(Path(name), new byte[0]);
            }
            Done(done, 1, 0);
            return;
        }
        using var connection = Open();
        using var command = Command(connection, Translate(statement), values);
        using var reader = command.ExecuteReader();
        if (reader.FieldCount == 0) { Done(done, (ushort)(reader.RecordsAffected >= 0 ? 0x11 : 1), Math.Max(0, reader.RecordsAffected)); return; }
        var rows = new List<object[]>();
        while (reader.Read())
        {
            var row = new object[reader.FieldCount];
            reader.GetValues(row);
            rows.Add(row);
        }
        Results(reader, rows);
        Done(done, 0x11, rows.Count);
    }

    // T-SQL to SQLite: <db>.dbo.<table> names an attached database; master.sys.databases lists the files.
    string Translate(string sql)
    {
        sql = Regex.Replace(sql, @"\bmaster\.sys\.databases\b", "(" + string.Join(" UNION ALL ", Databases().Select(n => "SELECT '" + n + "' AS name")) + ")", RegexOptions.IgnoreCase);
        sql = Regex.Replace(sql, @"\b(\w+)\.dbo\.", "\"$1\".", RegexOptions.IgnoreCase);
        sql = Regex.Replace(sql, @"\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase);
        // Only a + beside a quoted literal becomes concatenation in this stub; SQL Server also
        // concatenates + between two text columns or parameters, which SQLite would add as
        // numbers.
        sql = Regex.Replace(sql, @"(?<='[^']*'\s*)\+|\+(?=\s*')", "||");
        return Regex.Replace(sql, @"^CREATE\s+(TABLE|VIEW)\s+(?=\w+[\s(])", "$0\"" + db + "\".", RegexOptions.IgnoreCase);
    }

    // An empty main database with the current database attached first, so that unqualified
    // tables are found there first, then the others.
    SqliteConnection Open()
    {
        var connection = new SqliteConnection("Data Source=:memory:;Pooling=False");
        connection.Open();
        foreach (string name in Databases().OrderBy(n => n != db))
            using (var attach = Command(connection, "ATTACH DATABASE @file AS \"" + name + "\"", new Dictionary<string, object> { ["@file"] = Path(name) }))
                attach.ExecuteNonQuery();
        return connection;
    }

    static SqliteCommand Command(SqliteConnection connection, string sql, Dictionary<string, object> values)
    {
        var command = new SqliteCommand(sql, connection);
        foreach (var v in values)
            if (Regex.IsMatch(sql, Regex.Escape(v.Key) + @"\b", RegexOptions.IgnoreCase))
                command.Parameters.AddWithValue(v.Key, v.Value ?? DBNull.Value);
        return command;
    }

    // Column types from the values: integers, reals, else text.
    void Results(SqliteDataReader reader, List<object[]> rows)
    {
        int count = reader.FieldCount;
        var types = new byte[count];
        for (int i = 0; i < count; i++)
        {
            var column = rows.Select(r => r[i]).Where(v => !(v is DBNull)).ToList();
            // Column types come only from the returned values, so an empty or all-null column is
            // sent as text, and integers that fit in 32 bits are sent as int, whatever the table
            // declares, unlike SQL Server.
            types[i] = column.Count == 0 || !column.All(v => v is long || v is double) ? (byte)0xE7
                : column.All(v => v is long) ? (byte)(column.All(v => (long)v == (int)(long)v) ? 4 : 8) : (byte)0x6D;
        }
        w.Write((byte)0x81);
        w.Write((ushort)count);
        for (int i = 0; i < count; i++)
        {
            w.Write(0);
            w.Write((ushort)1); // nullable
            if (types[i] == 0xE7) { w.Write((byte)0xE7); w.Write((ushort)8000); w.Write(Collation); }
            else if (types[i] == 0x6D) { w.Write((byte)0x6D); w.Write((byte)8); }
            else { w.Write((byte)0x26); w.Write(types[i]); }
            BVarChar(w, reader.GetName(i));
        }
        foreach (object[] row in rows)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < count; i++)
            {
                object v = row[i];
                if (types[i] == 0xE7)
                {
                    if (v is DBNull) { w.Write((ushort)0xFFFF); continue; }
                    byte[] text = Encoding.Unicode.GetBytes(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                    // Text longer than 8000 bytes (4000 UTF-16 characters) is cut off silently in
                    // this stub; SQL Server sends long values whole.
                    w.Write((ushort)Math.Min(text.Length, 8000));
                    w.Write(text, 0, Math.Min(text.Length, 8000));
                }
                else if (v is DBNull) w.Write((byte)0);
                else if (types[i] == 0x6D) { w.Write((byte)8); w.Write(Convert.ToDouble(v)); }
                else if (types[i] == 4) { w.Write((byte)4); w.Write((int)(long)v); }
                else { w.Write((byte)8); w.Write((long)v); }
            }
        }
    }

    void Token(byte token, Action<BinaryWriter> body)
    {
        var b = new MemoryStream();
        body(new BinaryWriter(b));
        w.Write(token);
        w.Write((ushort)b.Length);
        w.Write(b.ToArray());
    }

    static void BVarChar(BinaryWriter t, string s) { t.Write((byte)s.Length); t.Write(Encoding.Unicode.GetBytes(s)); }

    void EnvChange(byte type, string now, string before) => Token(0xE3, t => { t.Write(type); BVarChar(t, now); BVarChar(t, before); });

    void ErrorToken(int number, byte severity, string message) => Token(0xAA, t =>
    {
        t.Write(number);
        t.Write((byte)1);
        t.Write(severity);
        t.Write((ushort)message.Length);
        t.Write(Encoding.Unicode.GetBytes(message));
        BVarChar(t, "stand-in");
        BVarChar(t, "");
        t.Write(1);
    });

    // DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF): status 1 more, 2 error, 0x10 count, 0x20 attention.
    void Done(byte token, ushort status, long rows)
    {
        w.Write(token);
        w.Write(status);
        w.Write((ushort)0xC1);
        w.Write(rows);
    }
}
