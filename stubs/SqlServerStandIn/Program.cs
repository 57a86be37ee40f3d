// Stand-in for SQL Server, for this project's tests and example only. It answers the part of TDS 7.4
// that SqlClient uses on 127.0.0.1 and runs each T-SQL statement, translated, on PostgreSQL
// (one PostgreSQL connection for each client connection).
// Usage: SqlServerStandIn [port] [Npgsql connection string]
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;

int port = args.Length > 0 ? int.Parse(args[0]) : 1433;
string postgres = args.Length > 1 ? args[1] : "Host=/tmp;Username=postgres;Database=bd";
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(new Session(client, postgres).Serve) { IsBackground = true }.Start();
}

sealed class Session(TcpClient client, string postgres)
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    readonly NetworkStream net = client.GetStream();
    readonly NpgsqlConnection pg = new(postgres);
    int packetSize = 4096;
    long transaction, lastTransaction;

    public void Serve()
    {
        try
        {
            pg.Open();
            while (true)
            {
                var (type, status, m) = Receive();
                // A pooled connection that is handed out again starts with no transaction.
                if ((status & 0x18) != 0 && transaction != 0) { Pg("ROLLBACK"); transaction = 0; }
                switch (type)
                {
                    case 0x12: PreLogin(); break;
                    case 0x10: Login(m); break;
                    case 0x01: Run(() => (Encoding.Unicode.GetString(m, BitConverter.ToInt32(m), m.Length - BitConverter.ToInt32(m)), new(StringComparer.OrdinalIgnoreCase)), false); break;
                    case 0x03: Run(() => Rpc(m), true); break;
                    case 0x0E: Transaction(m); break;
                    // An attention is acknowledged at once and nothing is cancelled. Requests run
                    // one at a time on this thread, so none is still running when the attention is
                    // read. SQL Server cancels the request in progress.
                    case 0x06: var w = Writer(); Done(w, 0xFD, 0x20, 0); Send(w); break;
                }
            }
        }
        catch (Exception e) when (e is EndOfStreamException or IOException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { client.Close(); pg.Dispose(); }
    }

    (byte, byte, byte[]) Receive()
    {
        var data = new MemoryStream();
        var header = new byte[8];
        byte first = 0;
        do
        {
            net.ReadExactly(header);
            if (data.Length == 0) first = header[1];
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            net.ReadExactly(body);
            data.Write(body);
        } while ((header[1] & 1) == 0);
        return (header[0], first, data.ToArray());
    }

    void Send(BinaryWriter w)
    {
        var msg = ((MemoryStream)w.BaseStream).ToArray();
        int off = 0;
        do
        {
            int n = Math.Min(packetSize - 8, msg.Length - off);
            var packet = new byte[n + 8];
            packet[0] = 4;
            packet[1] = (byte)(off + n == msg.Length ? 1 : 0);
            packet[2] = (byte)((n + 8) >> 8);
            packet[3] = (byte)(n + 8);
            packet[6] = 1;
            Array.Copy(msg, off, packet, 8, n);
            net.Write(packet);
            off += n;
        } while (off < msg.Length);
    }

    static BinaryWriter Writer() => new(new MemoryStream());

    static byte[] Bytes(Action<BinaryWriter> write)
    {
        var w = Writer();
        write(w);
        return ((MemoryStream)w.BaseStream).ToArray();
    }

    static void BVarChar(BinaryWriter w, string s)
    {
        w.Write((byte)s.Length);
        w.Write(Encoding.Unicode.GetBytes(s));
    }

    static void Token(BinaryWriter w, byte token, byte[] body)
    {
        w.Write(token);
        w.Write((ushort)body.Length);
        w.Write(body);
    }

    static void Done(BinaryWriter w, byte token, ushort status, long count, ushort command = 0)
    {
        w.Write(token);
        w.Write(status);
        w.Write(command);
        w.Write(count);
    }

    void PreLogin()
    {
        // VERSION, ENCRYPTION (not supported: no TLS), INSTOPT, THREADID, MARS
        byte[][] options = { new byte[] { 16, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
        var w = Writer();
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            w.Write(new byte[] { (byte)i, (byte)(offset >> 8), (byte)offset, 0, (byte)options[i].Length });
            offset += options[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (var o in options) w.Write(o);
        Send(w);
    }

    void Login(byte[] m)
    {
        // Only the packet size is read from the login record. User name, password and database are
        // never checked, so every login succeeds, whereas SQL Server authenticates the login and
        // can refuse it.
        packetSize = BitConverter.ToInt32(m, 8);
        var w = Writer();
        Token(w, 0xE3, Bytes(x => { x.Write((byte)1); BVarChar(x, pg.Database); BVarChar(x, ""); }));
        Token(w, 0xE3, Bytes(x => { x.Write((byte)7); x.Write((byte)5); x.Write(Collation); x.Write((byte)0); }));
        Token(w, 0xE3, Bytes(x => { x.Write((byte)4); BVarChar(x, packetSize.ToString()); BVarChar(x, packetSize.ToString()); }));
        // The login acknowledgement carries a fixed server name and version, not those of a real
        // server instance.
        Token(w, 0xAD, Bytes(x => { x.Write((byte)1); x.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(x, "SQL Server stand-in"); x.Write(new byte[] { 16, 0, 0, 0 }); }));
        Done(w, 0xFD, 0, 0);
        Send(w);
    }

    void Transaction(byte[] m)
    {
        var r = new BinaryReader(new MemoryStream(m));
        r.ReadBytes(r.ReadInt32() - 4);
        int request = r.ReadUInt16();
        var w = Writer();
        try
        {
            if (request == 5)
            {
                // Snapshot maps to PostgreSQL REPEATABLE READ. Read uncommitted, read committed
                // and no change all map to plain BEGIN. The transaction name that follows in the
                // request is never read.
                Pg(r.ReadByte() switch { 3 or 5 => "BEGIN ISOLATION LEVEL REPEATABLE READ", 4 => "BEGIN ISOLATION LEVEL SERIALIZABLE", _ => "BEGIN" });
                transaction = ++lastTransaction;
                Token(w, 0xE3, Bytes(x => { x.Write((byte)8); x.Write((byte)8); x.Write(transaction); x.Write((byte)0); }));
            }
            else if (request is 7 or 8)
            {
                // A rollback always ends the whole transaction and the name sent with it is
                // ignored. SQL Server can instead roll back to a named savepoint.
                Pg(request == 7 ? "COMMIT" : "ROLLBACK");
                Token(w, 0xE3, Bytes(x => { x.Write((byte)(request == 7 ? 9 : 10)); x.Write((byte)0); x.Write((byte)8); x.Write(transaction); }));
                transaction = 0;
            }
            else throw new NotSupportedException($"transaction request {request}");
            Done(w, 0xFD, 0, 0);
        }
        catch (Exception e)
        {
            Error(w, e);
            Done(w, 0xFD, 2, 0);
        }
        Send(w);
    }

    void Pg(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, pg);
        cmd.ExecuteNonQuery();
    }

    // sp_executesql: the statement, the parameter declarations, then the named values.
    static (string, Dictionary<string, string>) Rpc(byte[] m)
    {
        var r = new BinaryReader(new MemoryStream(m));
        r.ReadBytes(r.ReadInt32() - 4);
        int nameLength = r.ReadUInt16();
        r.ReadBytes(nameLength == 0xFFFF ? 2 : nameLength * 2);
        r.ReadUInt16();
        var values = new List<(string Name, object Value)>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            string name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
            r.ReadByte();
            values.Add((name, ReadValue(r)));
        }
        var parameters = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var (name, value) in values.Skip(2)) parameters[name] = Literal(value);
        return ((string)values[0].Value, parameters);
    }

    static object ReadValue(BinaryReader r)
    {
        byte type = r.ReadByte();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6F: // INTN, BITN, FLTN, DATETIMEN
                r.ReadByte();
                var b = r.ReadBytes(r.ReadByte());
                return (type, b.Length) switch
                {
                    (_, 0) => null,
                    (0x26, 1) => b[0],
                    (0x26, 2) => BitConverter.ToInt16(b),
                    (0x26, 4) => BitConverter.ToInt32(b),
                    (0x26, _) => BitConverter.ToInt64(b),
                    (0x68, _) => b[0] != 0,
                    (0x6D, 4) => BitConverter.ToSingle(b),
                    (0x6D, _) => BitConverter.ToDouble(b),
                    _ => new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3)),
                };
            case 0x6A: case 0x6C: // DECIMALN, NUMERICN
            {
                r.ReadBytes(2);
                byte scale = r.ReadByte();
                int length = r.ReadByte();
                if (length == 0) return null;
                bool negative = r.ReadByte() == 0;
                var magnitude = r.ReadBytes(length - 1);
                Array.Resize(ref magnitude, 16);
                return new decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), negative, scale);
            }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: // NVARCHAR, NCHAR, VARCHAR, CHAR
            {
                int max = r.ReadUInt16();
                r.ReadBytes(5);
                var encoding = type is 0xE7 or 0xEF ? Encoding.Unicode : Encoding.Latin1;
                if (max != 0xFFFF)
                {
                    int length = r.ReadUInt16();
                    return length == 0xFFFF ? null : encoding.GetString(r.ReadBytes(length));
                }
                if (r.ReadUInt64() == ulong.MaxValue) return null;
                var text = new MemoryStream();
                for (int n; (n = r.ReadInt32()) != 0;) text.Write(r.ReadBytes(n));
                return encoding.GetString(text.ToArray());
            }
            case 0x63: // NTEXT, for a statement of more than 4000 characters
            {
                r.ReadBytes(9);
                int length = r.ReadInt32();
                return length == -1 ? null : Encoding.Unicode.GetString(r.ReadBytes(length));
            }
        }
        throw new NotSupportedException($"TDS type 0x{type:X2}");
    }

    static string Literal(object value) => value switch
    {
        null or DBNull => "NULL",
        string s => "'" + s.Replace("'", "''") + "'",
        DateTime d => d.ToString("\\'yyyy-MM-dd HH:mm:ss.fff\\'", Inv),
        bool b => b ? "1" : "0",
        double d => d.ToString("R", Inv),
        IFormattable f => f.ToString(null, Inv),
        _ => "'" + value.ToString().Replace("'", "''") + "'",
    };

    void Run(Func<(string, Dictionary<string, string>)> request, bool rpc)
    {
        var w = Writer();
        byte done = rpc ? (byte)0xFF : (byte)0xFD;
        ushort status = 0;
        try
        {
            var (sql, variables) = request();
            var script = (TSqlScript)new TSql160Parser(true).Parse(new StringReader(sql), out var errors);
            if (errors.Count > 0) throw new Exception($"Incorrect syntax near line {errors[0].Line}: {errors[0].Message}");
            foreach (var statement in script.Batches.SelectMany(b => b.Statements))
            {
                var tokens = statement.ScriptTokenStream;
                switch (statement)
                {
                    case DeclareVariableStatement declare:
                        foreach (var v in declare.Declarations)
                            variables[v.VariableName.Value] = v.Value is null ? "NULL" : Scalar(v.Value, variables);
                        break;
                    case SetVariableStatement set:
                        variables[set.Variable.Name] = Scalar(set.Expression, variables);
                        break;
                    default:
                        Execute(w, done, Translate(tokens, statement.FirstTokenIndex, statement.LastTokenIndex, variables),
                            name => tokens.Skip(statement.FirstTokenIndex).Take(statement.LastTokenIndex - statement.FirstTokenIndex + 1)
                                .FirstOrDefault(t => t.Text.Equals(name, StringComparison.OrdinalIgnoreCase))?.Text ?? name);
                        break;
                }
            }
        }
        catch (Exception e)
        {
            Error(w, e);
            status = 2;
        }
        if (rpc)
        {
            w.Write((byte)0x79);
            w.Write(0);
            Done(w, 0xFE, status, 0);
        }
        else Done(w, 0xFD, status, 0);
        Send(w);
    }

    static void Error(BinaryWriter w, Exception e)
    {
        string message = e is PostgresException p ? p.MessageText : e.Message;
        Token(w, 0xAA, Bytes(x =>
        {
            // Every error is sent with number 50000, state 1 and class 16, so SqlException.Number
            // is always 50000 here. SQL Server reports the number of the actual error, and the
            // message text here comes from PostgreSQL or from this program.
            x.Write(50000);
            x.Write((byte)1);
            x.Write((byte)16);
            x.Write((ushort)message.Length);
            x.Write(Encoding.Unicode.GetBytes(message));
            BVarChar(x, "stand-in");
            BVarChar(x, "");
            x.Write(1);
        }));
    }

    string Scalar(TSqlFragment expression, Dictionary<string, string> variables)
    {
        using var cmd = new NpgsqlCommand("SELECT " + Translate(expression.ScriptTokenStream, expression.FirstTokenIndex, expression.LastTokenIndex, variables), pg);
        return Literal(cmd.ExecuteScalar());
    }

    // T-SQL to PostgreSQL: variables and parameters become literals, ISNULL becomes COALESCE and
    // CONVERT becomes to_char (style 103, dd/mm/yyyy) or CAST. GETDATE, RTRIM of numbers and the
    // DATETIME type are functions and a domain of the database itself (stubs/start).
    static string Translate(IList<TSqlParserToken> t, int from, int to, Dictionary<string, string> variables)
    {
        var sql = new StringBuilder();
        for (int i = from; i <= to; i++)
        {
            string text = t[i].Text;
            if (t[i].TokenType == TSqlTokenType.Variable)
                sql.Append(variables.TryGetValue(text, out var value) ? value : throw new Exception($"Must declare the scalar variable \"{text}\"."));
            else if (text.Equals("ISNULL", StringComparison.OrdinalIgnoreCase))
                sql.Append("COALESCE");
            else if (text.Equals("CONVERT", StringComparison.OrdinalIgnoreCase))
            {
                var args = Arguments(t, ref i);
                string type = string.Concat(t.Skip(args[0].Item1).Take(args[0].Item2 - args[0].Item1 + 1).Select(x => x.Text)).Trim();
                string value = Translate(t, args[1].Item1, args[1].Item2, variables);
                bool style103 = args.Count > 2 && Translate(t, args[2].Item1, args[2].Item2, variables).Trim() == "103";
                sql.Append(style103 ? $"to_char({value}, 'DD/MM/YYYY')" : $"CAST({value} AS {type})");
            }
            else sql.Append(text);
        }
        return sql.ToString();
    }

    // The token ranges of a call's arguments; i moves to its closing parenthesis.
    static List<(int, int)> Arguments(IList<TSqlParserToken> t, ref int i)
    {
        while (t[++i].TokenType != TSqlTokenType.LeftParenthesis) { }
        var args = new List<(int, int)>();
        int start = i + 1, depth = 0;
        for (i++; ; i++)
        {
            var type = t[i].TokenType;
            if (type == TSqlTokenType.LeftParenthesis) depth++;
            else if (depth > 0 && type == TSqlTokenType.RightParenthesis) depth--;
            else if (depth == 0 && type is TSqlTokenType.Comma or TSqlTokenType.RightParenthesis)
            {
                args.Add((start, i - 1));
                start = i + 1;
                if (type == TSqlTokenType.RightParenthesis) return args;
            }
        }
    }

    void Execute(BinaryWriter w, byte done, string sql, Func<string, string> columnName)
    {
        using var cmd = new NpgsqlCommand(sql, pg);
        using var reader = cmd.ExecuteReader();
        int n = reader.FieldCount;
        if (n == 0)
        {
            reader.Close();
            Done(w, done, 0x11, Math.Max(reader.RecordsAffected, 0));
            return;
        }
        var rows = new List<object[]>();
        while (reader.Read())
        {
            var row = new object[n];
            reader.GetValues(row);
            rows.Add(row);
        }
        var types = new byte[n];
        var scales = new byte[n];
        w.Write((byte)0x81);
        w.Write((ushort)n);
        for (int c = 0; c < n; c++)
        {
            var type = reader.GetFieldType(c);
            w.Write(0u);
            w.Write((ushort)1);
            // Smallint and int columns are both reported as a 4-byte INT. Any type not matched
            // below is sent as NVARCHAR with a fixed 8000-byte maximum. SQL Server reports the
            // declared type of each column.
            if (type == typeof(int) || type == typeof(short)) w.Write(new byte[] { types[c] = 0x26, 4 });
            else if (type == typeof(long)) w.Write(new byte[] { 0x26, types[c] = 8 });
            else if (type == typeof(decimal))
            {
                scales[c] = (byte)rows.Select(r => r[c] is decimal d ? decimal.GetBits(d)[3] >> 16 & 0xFF : 0).DefaultIfEmpty(0).Max();
                w.Write(new byte[] { types[c] = 0x6A, 17, 38, scales[c] });
            }
            else if (type == typeof(double) || type == typeof(float)) w.Write(new byte[] { types[c] = 0x6D, 8 });
            else if (type == typeof(bool)) w.Write(new byte[] { types[c] = 0x68, 1 });
            else if (type == typeof(DateTime)) w.Write(new byte[] { types[c] = 0x6F, 8 });
            else
            {
                w.Write(types[c] = 0xE7);
                w.Write((ushort)8000);
                w.Write(Collation);
            }
            BVarChar(w, columnName(reader.GetName(c)));
        }
        foreach (var row in rows)
        {
            w.Write((byte)0xD1);
            for (int c = 0; c < n; c++) WriteValue(w, types[c], scales[c], row[c]);
        }
        Done(w, done, 0x11, rows.Count, 0xC1);
    }

    static void WriteValue(BinaryWriter w, byte type, byte scale, object value)
    {
        if (value is DBNull)
        {
            if (type == 0xE7) w.Write((ushort)0xFFFF);
            else w.Write((byte)0);
            return;
        }
        switch (type)
        {
            case 0x26: w.Write((byte)4); w.Write(Convert.ToInt32(value)); break;
            case 8: w.Write((byte)8); w.Write((long)value); break;
            case 0x6D: w.Write((byte)8); w.Write(Convert.ToDouble(value)); break;
            case 0x68: w.Write((byte)1); w.Write((bool)value); break;
            case 0x6F:
                var date = (DateTime)value;
                w.Write((byte)8);
                w.Write((date.Date - new DateTime(1900, 1, 1)).Days);
                w.Write((uint)Math.Round(date.TimeOfDay.Ticks / (TimeSpan.TicksPerSecond / 300.0)));
                break;
            case 0x6A:
                var bits = decimal.GetBits((decimal)value);
                var mantissa = ((BigInteger)(uint)bits[2] << 64 | (BigInteger)(uint)bits[1] << 32 | (uint)bits[0])
                    * BigInteger.Pow(10, scale - (bits[3] >> 16 & 0xFF));
                var bytes = mantissa.ToByteArray(true);
                Array.Resize(ref bytes, 16);
                w.Write((byte)17);
                w.Write((byte)(bits[3] < 0 ? 0 : 1));
                w.Write(bytes);
                break;
            default:
                var text = Encoding.Unicode.GetBytes(Convert.ToString(value, Inv));
                w.Write((ushort)text.Length);
                w.Write(text);
                break;
        }
    }
}
