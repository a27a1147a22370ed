// Stand-in for SQL Server: a small TDS 7.4 server on 127.0.0.1 for Mono's System.Data.SqlClient
// (Encrypt=false, no TLS). It keeps its tables in memory and runs only the stored procedures that
// the service and WebLex call. Settings come from the command line as name=value:
//   port, PlazaName, CCHPlazaCode, OrgId, destinationHost
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

var settings = args.Select(a => a.Split('=', 2)).ToDictionary(a => a[0], a => a[1], StringComparer.OrdinalIgnoreCase);
var store = new Store(settings);
var listener = new TcpListener(IPAddress.Loopback, int.Parse(settings["port"]));
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{settings["port"]}");
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(() => new TdsSession(client, store).Run()) { IsBackground = true }.Start();
}

/// <summary>A result set: column names and rows of string, int, bool or DateTime values.</summary>
record Result(string[] Columns, List<object[]> Rows);

/// <summary>The in-memory tables and the stored procedures that run on them.</summary>
class Store
{
    readonly Dictionary<string, string> settings;
    readonly Dictionary<string, (string Title, DateTime IndexedAt, List<string> Words)> pages = new();
    readonly Dictionary<string, Dictionary<string, object>> tagVehicles = new();
    readonly Dictionary<string, Dictionary<string, object>> responses = new();
    readonly List<Dictionary<string, object>> outgoing = new();
    readonly List<Dictionary<string, object>> exceptionTags = new();
    readonly List<Dictionary<string, object>> payments = new();

    public Store(Dictionary<string, string> settings) => this.settings = settings;

    string Setting(string name) => settings.TryGetValue(name, out var value) ? value : "";

    public Result Run(string procedure, Dictionary<string, object> p)
    {
        lock (this)
        {
            switch (procedure)
            {
                case "WasIndexed":
                    bool indexed = pages.TryGetValue((string)p["@URL"], out var page) && page.IndexedAt >= (DateTime)p["@ContentDate"];
                    return new Result(new[] { "" }, new List<object[]> { new object[] { indexed } });
                case "Addwords":
                    string url = (string)p["@URL"];
                    var words = ((string)p["@Words"]).Split(' ', StringSplitOptions.RemoveEmptyEntries);
                    if ((bool)p["@ReplaceURL"] || !pages.ContainsKey(url))
                        pages[url] = ((string)p["@Title"], DateTime.Now, new List<string>());
                    pages[url].Words.AddRange(words);
                    return null;
                case "etc_api_Resp_UpdateMsg":
                    responses[(string)p["@msgId"]] = p;
                    return null;
                case "etc_api_UpdateMsgResult":
                    var sent = outgoing.FirstOrDefault(m => (int)m["api_Id"] == Convert.ToInt32(p["@api_Id"]));
                    if (sent != null) sent["api_Result"] = p["@api_Result"];
                    return null;
                case "etc_api_Resp_Exception":
                    exceptionTags.Add(p);
                    return null;
                case "etc_api_Resp_QueryExceptionTable":
                    foreach (var row in (List<object[]>)p["@tblExceptionTags"])
                        exceptionTags.Add(new Dictionary<string, object> { ["@msgId"] = p["@msgId"], ["@transId"] = p["@transId"],
                            ["Ident"] = row[0], ["@tagId"] = row[1], ["opTag"] = row[2], ["updatedTime"] = row[3], ["descTag"] = row[4] });
                    return null;
                case "etc_api_Resp_ResponsePay":
                    payments.Add(p);
                    StoreVehicle(p);
                    return null;
                case "etc_api_Resp_Notification":
                    StoreVehicle(p);
                    var notice = NewMessage();
                    return new Result(new[] { "api_Time", "CCHPlazaCode", "api_MsgId" },
                        new List<object[]> { new[] { notice["api_Time"], Setting("CCHPlazaCode"), notice["api_MsgId"] } });
                case "etc_api_ReqTagDetailsFromLane":
                    string tagId = (string)p["@TagId"];
                    var request = NewMessage();
                    tagVehicles.TryGetValue(tagId, out var vehicle);
                    return new Result(new[] { "api_Id", "api_MsgId", "api_Time", "OrgId", "destinationHost", "TID", "VehicleNo", "tagId" },
                        new List<object[]> { new[] { request["api_Id"], request["api_MsgId"], request["api_Time"], Setting("OrgId"),
                            Setting("destinationHost"), vehicle?["@TID"] ?? "", vehicle?["@REGNUMBER"] ?? "", tagId } });
                case "prc_getPlazaName":
                    return new Result(new[] { "PlazaName" }, new List<object[]> { new object[] { Setting("PlazaName") } });
                default:
                    throw new KeyNotFoundException($"Could not find stored procedure '{procedure}'.");
            }
        }
    }

    void StoreVehicle(Dictionary<string, object> p) => tagVehicles[(string)p["@tagId"]] = p;

    Dictionary<string, object> NewMessage()
    {
        int id = outgoing.Count + 1;
        var message = new Dictionary<string, object> { ["api_Id"] = id, ["api_MsgId"] = Setting("OrgId") + id.ToString("D8"), ["api_Time"] = DateTime.Now };
        outgoing.Add(message);
        return message;
    }
}

/// <summary>One client connection: PRELOGIN, LOGIN7, then RPC requests.</summary>
class TdsSession
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly Store store;
    int packetSize = 4096;

    public TdsSession(TcpClient client, Store store)
    {
        this.client = client;
        stream = client.GetStream();
        this.store = store;
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, message) = ReadMessage();
                // Any other request type, such as a plain SQL batch, is answered with an error,
                // whereas SQL Server would run the batch's text.
                if (type == 0x12) SendPreLogin();
                else if (type == 0x10) SendLogin(message);
                else if (type == 0x03) SendRpc(message);
                else if (type == 0x06) Send(Done(0xFD, 0x0020, 0, 0));
                else Send(Error($"Request type {type} is not supported by this stand-in.", ""), Done(0xFD, 0x0002, 0, 0));
            }
        }
        catch (EndOfStreamException) { }
        catch (Exception ex) { Console.WriteLine($"  connection closed: {ex.Message}"); }
        finally { client.Close(); }
    }

    (byte, byte[]) ReadMessage()
    {
        var message = new MemoryStream();
        byte type, status;
        do
        {
            var header = ReadExactly(8);
            type = header[0];
            status = header[1];
            message.Write(ReadExactly(((header[2] << 8) | header[3]) - 8));
        } while ((status & 0x01) == 0);
        return (type, message.ToArray());
    }

    byte[] ReadExactly(int count)
    {
        var buffer = new byte[count];
        stream.ReadExactly(buffer);
        return buffer;
    }

    void Send(params byte[][] tokens)
    {
        var data = tokens.SelectMany(t => t).ToArray();
        int offset = 0, packetId = 1;
        do
        {
            int length = Math.Min(packetSize - 8, data.Length - offset);
            bool last = offset + length == data.Length;
            // Every packet header carries the same session id for every connection, whereas SQL
            // Server gives each connection its own.
            stream.Write(new byte[] { 0x04, (byte)(last ? 1 : 0), (byte)((length + 8) >> 8), (byte)(length + 8), 0, 0x35, (byte)packetId++, 0 });
            stream.Write(data, offset, length);
            offset += length;
        } while (offset < data.Length);
    }

    void SendPreLogin()
    {
        // Options: VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS, then the terminator.
        var options = new (byte Id, byte[] Data)[] { (0, new byte[] { 15, 0, 0, 0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, new byte[0]), (4, new byte[] { 0 }) };
        var w = new Tds();
        int offset = options.Length * 5 + 1;
        foreach (var (id, data) in options)
        {
            w.Byte(id).UShortBE(offset).UShortBE(data.Length);
            offset += data.Length;
        }
        w.Byte(0xFF);
        foreach (var (_, data) in options) w.Bytes(data);
        Send(w.ToArray());
    }

    /// <summary>
    /// The login is acknowledged whatever user name and password it carries, whereas SQL Server
    /// refuses a login with wrong credentials.
    /// </summary>
    void SendLogin(byte[] login)
    {
        packetSize = BitConverter.ToInt32(login, 8);
        var ack = new Tds().Byte(1).Bytes(new byte[] { 0x74, 0, 0, 4 }).BVarChar("SQL Server stand-in").Bytes(new byte[] { 15, 0, 0, 0 });
        Send(new Tds().Byte(0xAD).UShort(ack.Length).Bytes(ack.ToArray()).ToArray(),
             EnvChange(1, Tds.Unicode("master"), Tds.Unicode("master")),
             EnvChange(7, Collation, new byte[0]),
             EnvChange(4, Tds.Unicode(packetSize.ToString()), Tds.Unicode(packetSize.ToString())),
             Done(0xFD, 0, 0, 0));
    }

    static byte[] EnvChange(byte type, byte[] newValue, byte[] oldValue)
    {
        // String values are B_VARCHAR (length in characters), collation is B_VARBYTE.
        int divisor = type == 7 ? 1 : 2;
        var body = new Tds().Byte(type).Byte(newValue.Length / divisor).Bytes(newValue).Byte(oldValue.Length / divisor).Bytes(oldValue);
        return new Tds().Byte(0xE3).UShort(body.Length).Bytes(body.ToArray()).ToArray();
    }

    static byte[] Done(byte token, int status, int command, long rows) =>
        new Tds().Byte(token).UShort(status).UShort(command).Long(rows).ToArray();

    /// <summary>
    /// Every failure carries the same error number, class and state, whatever its cause, whereas
    /// SQL Server reports a number that depends on the error.
    /// </summary>
    static byte[] Error(string text, string procedure)
    {
        var body = new Tds().Int(2812).Byte(1).Byte(16).UsVarChar(text).BVarChar("stand-in").BVarChar(procedure).Int(1);
        return new Tds().Byte(0xAA).UShort(body.Length).Bytes(body.ToArray()).ToArray();
    }

    void SendRpc(byte[] message)
    {
        var r = new TdsReader(message);
        r.Skip(r.Int() - 4); // ALL_HEADERS, whose length counts itself
        string procedure = r.Unicode(r.UShort() * 2);
        r.UShort(); // option flags
        var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        // Reading stops at the first batch separator, so further RPCs in the same request are
        // ignored, whereas SQL Server runs each of them. Status flags are dropped too, so output
        // parameters get no values back.
        while (!r.End)
        {
            string name = r.Unicode(r.Byte() * 2);
            r.Byte(); // status flags
            parameters[name] = r.TypedValue();
        }
        Console.WriteLine($"{procedure} {string.Join(", ", parameters.Select(p => $"{p.Key}={Show(p.Value)}"))}");
        Result result;
        try { result = store.Run(procedure, parameters); }
        catch (Exception ex)
        {
            Console.WriteLine($"  error: {ex.Message}");
            Send(Error(ex.Message, procedure), Done(0xFE, 0x0002, 0xE0, 0));
            return;
        }
        var tokens = new List<byte[]>();
        if (result != null)
        {
            tokens.Add(ColumnMetadata(result));
            foreach (var row in result.Rows) tokens.Add(Row(row));
            tokens.Add(Done(0xFF, 0x0011, 0xC1, result.Rows.Count));
        }
        // The return status is always 0, whereas SQL Server sends the value the procedure
        // returned.
        tokens.Add(new Tds().Byte(0x79).Int(0).ToArray());
        tokens.Add(Done(0xFE, 0, 0xE0, 0));
        Send(tokens.ToArray());
    }

    static string Show(object value) => value switch
    {
        List<object[]> rows => "[" + string.Join("; ", rows.Select(row => string.Join("|", row))) + "]",
        string text when text.Length > 60 => text.Substring(0, 60) + "...",
        null => "NULL",
        _ => value.ToString()
    };

    /// <summary>
    /// Each column's type is taken from its value in the first row, and every column of an empty
    /// result is described as Unicode text, whereas SQL Server takes column types from the
    /// procedure's query.
    /// </summary>
    static byte[] ColumnMetadata(Result result)
    {
        var w = new Tds().Byte(0x81).UShort(result.Columns.Length);
        for (int i = 0; i < result.Columns.Length; i++)
        {
            w.Int(0).UShort(1); // user type, nullable
            switch (result.Rows.Count > 0 ? result.Rows[0][i] : "")
            {
                case int: w.Byte(0x26).Byte(4); break;
                case bool: w.Byte(0x68).Byte(1); break;
                case DateTime: w.Byte(0x6F).Byte(8); break;
                default: w.Byte(0xE7).UShort(8000).Bytes(Collation); break;
            }
            w.BVarChar(result.Columns[i]);
        }
        return w.ToArray();
    }

    static byte[] Row(object[] values)
    {
        var w = new Tds().Byte(0xD1);
        foreach (var value in values)
        {
            switch (value)
            {
                case int number: w.Byte(4).Int(number); break;
                case bool flag: w.Byte(1).Byte(flag ? 1 : 0); break;
                case DateTime time:
                    w.Byte(8).Int((time.Date - new DateTime(1900, 1, 1)).Days).Int((int)Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3));
                    break;
                default:
                    var text = Tds.Unicode(value?.ToString() ?? "");
                    w.UShort(text.Length).Bytes(text);
                    break;
            }
        }
        return w.ToArray();
    }
}

/// <summary>Writes TDS values: little-endian numbers, UCS-2 text.</summary>
class Tds
{
    readonly MemoryStream data = new();
    public int Length => (int)data.Length;
    public static byte[] Unicode(string text) => Encoding.Unicode.GetBytes(text);
    public Tds Byte(int value) { data.WriteByte((byte)value); return this; }
    public Tds Bytes(byte[] value) { data.Write(value); return this; }
    public Tds UShort(int value) => Bytes(BitConverter.GetBytes((ushort)value));
    public Tds UShortBE(int value) => Byte(value >> 8).Byte(value);
    public Tds Int(int value) => Bytes(BitConverter.GetBytes(value));
    public Tds Long(long value) => Bytes(BitConverter.GetBytes(value));
    public Tds BVarChar(string text) => Byte(text.Length).Bytes(Unicode(text));
    public Tds UsVarChar(string text) => UShort(text.Length).Bytes(Unicode(text));
    public byte[] ToArray() => data.ToArray();
}

/// <summary>Reads the parameters of an RPC request.</summary>
class TdsReader
{
    readonly byte[] data;
    int position;
    public TdsReader(byte[] data) => this.data = data;
    public bool End => position >= data.Length || data[position] == 0xFF || data[position] == 0x80;
    public void Skip(int count) => position += count;
    public byte Byte() => data[position++];
    public ushort UShort() { position += 2; return BitConverter.ToUInt16(data, position - 2); }
    public int Int() { position += 4; return BitConverter.ToInt32(data, position - 4); }
    public long Long() { position += 8; return BitConverter.ToInt64(data, position - 8); }
    public byte[] Bytes(int count) { position += count; return data[(position - count)..position]; }
    public string Unicode(int byteCount) => Encoding.Unicode.GetString(Bytes(byteCount));

    /// <summary>A TYPE_INFO and its value: int, bit, datetime, (n)varchar with MAX, and table-valued.</summary>
    public object TypedValue()
    {
        byte type = Byte();
        if (type == 0xF3) return Table();
        var info = TypeInfo(type);
        return Value(type, info);
    }

    int TypeInfo(byte type)
    {
        if (type == 0xE7 || type == 0xA7)
        {
            int maxLength = UShort();
            Skip(5); // collation
            return maxLength;
        }
        return Byte(); // INTN, BITN, DATETIMN length
    }

    object Value(byte type, int maxLength)
    {
        if (type == 0xE7 || type == 0xA7)
        {
            byte[] bytes;
            if (maxLength == 0xFFFF)
            {
                if (Long() == -1) return null;
                var chunks = new MemoryStream();
                for (int chunk = Int(); chunk != 0; chunk = Int()) chunks.Write(Bytes(chunk));
                bytes = chunks.ToArray();
            }
            else
            {
                int length = UShort();
                if (length == 0xFFFF) return null;
                bytes = Bytes(length);
            }
            return type == 0xE7 ? Encoding.Unicode.GetString(bytes) : Encoding.Latin1.GetString(bytes);
        }
        int size = Byte();
        if (size == 0) return null;
        var value = Bytes(size);
        switch (type)
        {
            case 0x26: return size == 8 ? BitConverter.ToInt64(value) : BitConverter.ToInt32(value);
            case 0x68: return value[0] != 0;
            case 0x6F:
                return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(value))
                    .AddMilliseconds(Math.Round(BitConverter.ToUInt32(value, 4) / 0.3));
            default: throw new NotSupportedException($"TDS type 0x{type:X2} is not supported by this stand-in.");
        }
    }

    List<object[]> Table()
    {
        for (int i = 0; i < 3; i++) Skip(Byte() * 2); // database, schema and type names
        var columns = new List<(byte Type, int MaxLength)>();
        int count = UShort();
        if (count == 0xFFFF) count = 0;
        for (int i = 0; i < count; i++)
        {
            Skip(6); // user type, flags
            byte type = Byte();
            columns.Add((type, TypeInfo(type)));
            Skip(Byte() * 2); // column name
        }
        while (true) // optional ORDER_UNIQUE and COLUMN_ORDERING, then TVP_END
        {
            byte token = Byte();
            if (token == 0x10) Skip(UShort() * 3);
            else if (token == 0x11) Skip(UShort() * 2);
            else break;
        }
        var rows = new List<object[]>();
        while (Byte() == 0x01)
            rows.Add(columns.Select(c => Value(c.Type, c.MaxLength)).ToArray());
        return rows;
    }
}
